''' <summary>
''' Tests that touch licence-gated types join this collection; its fixture opens the gate before any of them runs.
''' </summary>
<CollectionDefinition("Licensed")>
Public Class LicensedCollection
  Implements ICollectionFixture(Of LicenceFixture)
End Class

''' <summary>
''' Opens the licence gate for the tests: the only place outside the engine that sets the licence flags.
''' </summary>
Public Class LicenceFixture
  Public Sub New()
    IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.AppLicense.IsLicenseRead = True
    IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.AppLicense.IsLicenseValid = True
  End Sub
End Class
