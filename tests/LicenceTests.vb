Imports System.ComponentModel
Imports IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG
Imports Protection

<Collection("Licensed")>
Public Class LicenceTests

  ''' <summary>Runs a check with the licence flag cleared, then restores it.</summary>
  Private Shared Sub Unlicensed(check As Action)
    AppLicense.IsLicenseValid = False
    Try
      check()
    Finally
      AppLicense.IsLicenseValid = True
    End Try
  End Sub

  <Fact>
  Public Sub GatedTypeIsRefusedWithoutLicence()
    Unlicensed(Sub()
                 Assert.False(LicenseManager.IsValid(GetType(ZaltaLor.testing)))
                 Assert.Throws(Of LicenseException)(Sub() LicenseManager.Validate(GetType(ZaltaLor.testing)))
               End Sub)
  End Sub

  <Fact>
  Public Sub LicenseGateRefusesStringsAndKeysWithoutLicence()
    Unlicensed(Sub()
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
    Assert.Equal(0, secret.Length Mod 16)
    Assert.Equal(data, LicenseCrypto.Decrypt(secret))
    Assert.Null(LicenseCrypto.Decrypt(New Byte() {1, 2, 3}))
  End Sub

End Class
