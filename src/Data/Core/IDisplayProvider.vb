' Exposes entities by identifier: ItemIDs lists the available keys and GetItem fetches the entity
' for one.
Imports ZaltaLor.Common.Core.Interfaces


Namespace Data.Core
    Public Interface IDisplayProvider(Of T As ICoreEntity)

        Function GetItem(ByVal index As DisplayProviderIdentification) As T

        Function ItemIDs() As IEnumerable(Of DisplayProviderIdentification)

    End Interface
End Namespace
