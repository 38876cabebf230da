Namespace Common.Core.Interfaces
    ''' <summary>
    ''' An entity the repositories and the project tree keep and find by its string ID.
    ''' </summary>
    Public Interface ICoreEntity
        Inherits Common.Interfaces.IDentifiable

    End Interface
End Namespace
