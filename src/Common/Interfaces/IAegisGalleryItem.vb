' Presents a wrapped item for a gallery view, with name, description, properties text, and
' thumbnail and preview images whose sizes callers can set; it raises property-change
' notifications itself.
Imports System.Drawing
Imports System.ComponentModel


Namespace Common.Interfaces

    Public Interface IAegisGalleryItem
        Inherits INotifyPropertyChanged

        ReadOnly Property Item() As INotifyPropertyChanged

        ReadOnly Property ThumbNail() As Image

        ReadOnly Property Preview() As Image

        ReadOnly Property Name() As String

        ReadOnly Property Description() As String

        ReadOnly Property Properties() As String

        Property ThumbnailSize() As Size

        Property PreviewSize() As Size

    End Interface

End Namespace
