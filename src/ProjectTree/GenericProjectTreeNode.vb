' Generic tree entry that wraps one core entity, labels it by prefix and ID, and keeps the root
' project informed when the entity is swapped or renamed. Assigning BlastObject moves the
' PropertyChanged subscription from the old entity to the new one, raises the root project's
' contents-changed notification and calls Update. After that, the handler forwards only Id or Name
' changes to the same notification. Selectability is fixed by the constructor, and enablement is
' set through setEnabled.
Imports DevComponents.DotNetBar
Imports System.ComponentModel

Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public Class GenericProjectTreeNode(Of T As {Common.Core.Interfaces.ICoreEntity, INotifyPropertyChanged})
        Inherits AbstractProjectTreeNode

        Private _AllowSelect As Boolean

        Private _Enabled As Boolean = True

        Private _BlastObject As T

        Private _Prefix As String


        ''' <summary>
        ''' Only stores the flag and sends no notification to the root project, unlike changes to
        ''' BlastObject.
        ''' </summary>
        Public Sub setEnabled(value As Boolean)
            _Enabled = value
        End Sub

        Public Overrides ReadOnly Property AllowSelect As Boolean
            Get
                Return _AllowSelect
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
        End Property


        Public Overrides ReadOnly Property Text() As String
            Get
                ' Example: prefix "Rig" and ID "R7" give "Rig - R7". With no object or no ID the
                ' label is just "Rig", and with a blank prefix it is the bare ID.
                If Not String.IsNullOrWhiteSpace(_Prefix) Then
                    If (Not _BlastObject Is Nothing) AndAlso (Not _BlastObject.ID Is Nothing) Then
                        Return _Prefix + " - " + _BlastObject.ID
                    Else
                        Return _Prefix
                    End If
                Else
                    Return _BlastObject.ID
                End If
            End Get
        End Property


        ''' <summary>
        ''' The instance goes through the BlastObject property rather than the field, so the
        ''' setter's subscription and notification logic applies from the start. _AllowSelect has no
        ''' setter and stays as given here.
        ''' </summary>
        Public Sub New(prefix As String, instance As T, allowSelect As Boolean)
            MyBase.New()
            _Prefix = prefix
            Me.BlastObject = instance
            _AllowSelect = allowSelect
        End Sub

        Public Overrides ReadOnly Property Status() As AbstractProjectTreeNode.StatusTypes
            Get
                ' A node whose wrapped object is Nothing reports a warning status instead of none.
                If Me.BlastObject IsNot Nothing Then
                    Return StatusTypes.NoStatus
                Else
                    Return StatusTypes.WarningStatus
                End If
            End Get
        End Property


        Public Property BlastObject As T
            Get
                Return _BlastObject
            End Get
            Set(value As T)
                ' The setter has no effect at all unless _Dev is true.
                If _Dev Then
                    ' Assigning an object that Equals the current one returns early, which avoids
                    ' a redundant notification and Update.
                    If (Not value Is Nothing) AndAlso value.Equals(Me._BlastObject) Then Return
                    ' The old object is unsubscribed before it is replaced, so its later property
                    ' changes no longer reach this node.
                    If Not Me._BlastObject Is Nothing Then RemoveHandler CType(Me._BlastObject, System.ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf Me.blastObjectPropertyHandler
                    Me._BlastObject = value
                    ' The notification fires even when the new value is Nothing, so clearing the
                    ' object still signals a change. Only the subscription and Update are skipped
                    ' in that case.
                    If Not _RootProject Is Nothing Then Me._RootProject._TreeNodeContentsChangedEvent(Me)
                    If Me._BlastObject Is Nothing Then Return
                    If Not Me._BlastObject Is Nothing Then AddHandler CType(Me._BlastObject, System.ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf blastObjectPropertyHandler
                    Me.Update()
                End If
            End Set
        End Property

        Sub blastObjectPropertyHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only ID changes are forwarded, because Text is built from the ID. Objects whose ID is
            ' their Name raise "Name" for it.
            If (e.PropertyName = "Id" Or e.PropertyName = "Name") And Not Me._RootProject Is Nothing Then
                Me._RootProject._TreeNodeContentsChangedEvent(Me)
            End If
        End Sub

        Shared Sub New()
            LicenseManager.Validate(GetType(GenericProjectTreeNode(Of )))
        End Sub

    End Class

End Namespace
