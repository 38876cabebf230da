Imports iRing.Aegis.Base


Namespace Common.Core.Interfaces

    ''' <summary>
    ''' Holds a name and authorship details; CreatedDate is nullable, so an unknown creation date
    ''' must be handled.
    ''' </summary>
    Public Interface IRestorableDataTransferObject

        ''' <summary>
        ''' The name of the object
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Name() As String

        ''' <summary>
        ''' Get or Set the Creator of this item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Creator() As String

        ''' <summary>
        ''' Get or Set the Created date of this item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property CreatedDate() As Date?

    End Interface

End Namespace
