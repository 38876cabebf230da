Imports System.ComponentModel
Imports IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG
Imports Protection
Imports ZaltaLor.Licensing.Entities.Dongle
Imports ZaltaLor.Licensing.Entities.Synelin

''' <summary>
''' Joining runs LicenceFixture first, and xUnit runs this collection's tests one at a time, so
''' clearing the shared flags cannot disturb a neighbour.
''' </summary>
<Collection("Licensed")>
Public Class LicenceTests

  ''' <summary>Runs a check with the licence flag cleared, then reopens the gate.</summary>
  Private Shared Sub Unlicensed(check As Action)
    AppLicense.IsLicenseValid = False
    Try
      check()
    Finally
      ' Finally reopens the gate even after a failed assertion; IsLicenseRead too, since a check
      ' may clear it.
      AppLicense.IsLicenseValid = True
      AppLicense.IsLicenseRead = True
    End Try
  End Sub

  <Fact>
  Public Sub GatedTypeIsRefusedWithoutLicence()
    Unlicensed(Sub()
                 ' The assertion after IsValid requires that call to set the cleared read flag
                 ' back.
                 AppLicense.IsLicenseRead = False
                 Assert.False(LicenseManager.IsValid(GetType(ZaltaLor.testing)))
                 Assert.True(AppLicense.IsLicenseRead)
                 ' Validate refuses by throwing, where IsValid returns False.
                 Assert.Throws(Of LicenseException)(Sub() LicenseManager.Validate(GetType(ZaltaLor.testing)))
               End Sub)
  End Sub

  <Fact>
  Public Sub LicenseGateRefusesStringsAndKeysWithoutLicence()
    Unlicensed(Sub()
                 ' Refusal shows as empty results or False, not exceptions.
                 Assert.Equal("", LicenseGate.GetLicenseString())
                 Assert.Equal("", LicenseGate.GetLicenseString(True, False, True, False, True, False))
                 Assert.False(LicenseGate.ApplyKeyString(Convert.ToBase64String(New Byte() {1, 2, 3})))
                 Assert.False(LicenseCrypto.TryUpdateState(New Byte() {1, 2, 3}))
                 Assert.Empty(LicenseCrypto.UpdateState(New Byte() {1, 2, 3}))
               End Sub)
  End Sub

  <Fact>
  Public Sub LicenseCryptoRoundTrip()
    Dim data As Byte() = Text.Encoding.UTF8.GetBytes("ring 12, hole 7")
    Dim secret As Byte() = LicenseCrypto.Encrypt(data)
    Assert.NotEqual(data, secret)
    ' The 15-byte text must come out as whole 16-byte blocks, and differ from the input.
    Assert.Equal(0, secret.Length Mod 16)
    Assert.Equal(data, LicenseCrypto.Decrypt(secret))
    ' Three bytes, short of a block, make Decrypt return Nothing instead of throwing.
    Assert.Null(LicenseCrypto.Decrypt(New Byte() {1, 2, 3}))
  End Sub

  <Fact>
  Public Sub NoDongleIsFoundAndTheCheckersReportIt()
    ' Passes only when no key is attached; reading registers 0 and 3 then leaves the type
    ' Undefined and RegisterBlocks Nothing.
    Assert.False(KeyLok.IsKeyPresent())
    Dim state As KeyState = KeyLok.ReadKey(New List(Of Integer) From {0, 3})
    Assert.False(state.IsDonglePresent)
    Assert.Equal(KeyState.DongleType.Undefined, state.CurrentDongleType)
    Assert.Null(state.RegisterBlocks)

    ' Seeded with a dongle at serial 7, both check types must still report none, so the worker
    ' reports what it finds.
    Dim found As New KeyState With {.IsDonglePresent = True, .SerialNumber = 7}
    For Each check In {KeyCheckerWorker.KeyCheckType.FullCheck, KeyCheckerWorker.KeyCheckType.PeriodicCheck}
      Dim worker As New KeyCheckerWorker(check, found)
      Dim done As New Threading.ManualResetEventSlim()
      Dim reported As KeyState = Nothing
      AddHandler worker.WorkerCompleted, Sub(sender, e)
                                           reported = CType(e.Result, KeyState)
                                           done.Set()
                                         End Sub
      worker.BeginRunningAsyncWorker(200)
      ' Bounds the wait at 5 s, so a stuck worker fails rather than hangs.
      Assert.True(done.Wait(5000))
      Assert.False(reported.IsDonglePresent)
    Next
  End Sub

  <Fact>
  Public Sub KeyStatesAreEqualOnExpirySerialTypeAndRegisters()
    ' b differs only in SerialNumber yet equals a, so serial number is outside equality.
    Dim a As New KeyState With {.CustomSerialNumber = 5, .ExpiryDate = #2030-01-31#, .RegisterBlocks = New Dictionary(Of Integer, UShort) From {{3, 30}}}
    Dim b As New KeyState With {.CustomSerialNumber = 5, .ExpiryDate = #2030-01-31#, .RegisterBlocks = New Dictionary(Of Integer, UShort) From {{3, 30}}, .SerialNumber = 9}
    Assert.True(a.Equals(b))
    b.RegisterBlocks(3) = 29
    Assert.False(a.Equals(b))
    b.RegisterBlocks = Nothing
    Assert.False(a.Equals(b))
    ' Same serial and registers but no ExpiryDate: the expiry date takes part too.
    Assert.False(a.Equals(New KeyState With {.CustomSerialNumber = 5, .RegisterBlocks = a.RegisterBlocks}))
  End Sub

  <Fact>
  Public Sub ThirdPartyLicenceServiceRefusesFindAndLock()
    Dim service As New DmLicense()
    ' Qualified because System.ComponentModel also has a LicenseException; Find and Lock throw
    ' this one.
    Assert.Throws(Of ZaltaLor.Licensing.Exceptions.LicenseException)(Function() service.Find(IntPtr.Zero, DmLicense.AegisFeature.Designer))
    Assert.Throws(Of ZaltaLor.Licensing.Exceptions.LicenseException)(Function() service.Find(IntPtr.Zero, DmLicense.AegisFeature.None))
    Assert.Throws(Of ZaltaLor.Licensing.Exceptions.LicenseException)(Sub() service.Lock(IntPtr.Zero, DmLicense.AegisFeature.Analyzer))
    Assert.False(service.Locked)
    Assert.Equal("None ", service.LockType)
  End Sub

  <Fact>
  Public Sub AegisKeyStateKeepsFeaturesTypeAndTrialDaysInRegisters()
    Dim state As New AegisKeyState()
    Assert.Equal(0, state.TrialDaysLeft)
    ' Features share register 35 as bits: Break on, FitField on, Break off leaves 2, so clearing
    ' one bit keeps the other.
    state.SetBreak(True)
    state.SetFieldFit(True)
    state.SetBreak(False)
    Assert.True(state.HasFitFields)
    Assert.False(state.HasBreak)
    Assert.Equal(CUShort(2), state.RegisterBlocks(35))
    ' Trial days clamp to the UShort range: 70000 gives 65535, -5 gives 0.
    state.SetTrialDaysLeft(70000)
    Assert.Equal(65535, state.TrialDaysLeft)
    state.SetTrialDaysLeft(-5)
    Assert.Equal(0, state.TrialDaysLeft)
    ' A raw 3 in register 0 reads back as None.
    state.RegisterBlocks(0) = 3
    Assert.Equal(AegisKeyState.LicenseTypeOptions.None, state.LicenseType)
    state.SetLicenseType(AegisKeyState.LicenseTypeOptions.Subscription)
    Assert.Equal(AegisKeyState.LicenseTypeOptions.Subscription, state.LicenseType)
  End Sub

End Class
