' Selectable collection entry for meshes that records, for its whole lifetime, which kind of mesh
' collection it is. Its label is the base collection's text, and it never reports a status.
Imports DevComponents.DotNetBar
Imports System.ComponentModel

Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public Class MeshCollectionTreeNode
        Inherits CollectionTreeNode

        ''' <summary>
        ''' Numbering starts at 1, so the default value 0 of an uninitialised field matches no named
        ''' member.
        ''' </summary>
        Public Enum MeshCollectionType
            UserCreated = 1
            ImportedFile
            Void
            Contact
            StopeBoundary
        End Enum

        ''' <summary>
        ''' Set once in the constructor and never changed afterwards, since Type has no setter.
        ''' </summary>
        Private _Type As MeshCollectionType

        Public Sub New(ByVal name As String, ByVal type As MeshCollectionType)
            MyBase.New(name)
            _Type = type
        End Sub

        Public Overrides ReadOnly Property AllowSelect As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Text() As String
            Get
                Return MyBase.Text
            End Get
        End Property

        Public Overrides ReadOnly Property Status() As AbstractProjectTreeNode.StatusTypes
            Get
                Return StatusTypes.NoStatus
            End Get
        End Property

        Public ReadOnly Property Type As MeshCollectionType
            Get
                Return _Type
            End Get
        End Property

        Shared Sub New()
            LicenseManager.Validate(GetType(MeshCollectionTreeNode))
        End Sub

    End Class
End Namespace
