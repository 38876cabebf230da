''' <summary>
''' Tests that touch licence-gated types join this collection; its fixture opens the gate before any of them runs.
''' </summary>
<CollectionDefinition("Licensed")>
Public Class LicensedCollection
  Implements ICollectionFixture(Of LicenceFixture)
End Class

Public Class LicenceFixture
End Class
