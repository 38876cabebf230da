Namespace Common.BlastObjects
    ''' <summary>
    ''' Interface to denote a blast model object that will be visible in the Data Model Manager for quick information retrieval
    ''' Only returns relevant information from the Blast Model.
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IGalleryObject
        Inherits ZaltaLor.Common.Core.Interfaces.ICoreEntity, ComponentModel.INotifyPropertyChanged, ZaltaLor.Common.Core.Interfaces.IStreamable

        ''' <summary>
        ''' The image is read-only and Description is settable; both come on top of the inherited
        ''' entity, change-notification and stream members.
        ''' </summary>
        ReadOnly Property ThumbNail() As Drawing.Image

        Property Description() As String

    End Interface

End Namespace
