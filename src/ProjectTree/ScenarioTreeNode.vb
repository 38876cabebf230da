' Concrete scenario node whose label is its id and whose enabled state is a stored flag. Renaming
' and deletion are reported as not allowed, and both Delete overloads have empty bodies. Each of
' these members is Overridable, so a derived scenario can change them. SetEnabled stores the new
' flag and calls Update only when the value actually changes.
Imports System.ComponentModel

Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public Class ScenarioTreeNode
        Inherits AbstractProjectTreeNode
        Implements IRenameable
        Implements IDeleteable

        ''' <summary>
        ''' Backs both Id and Text, so setting Id changes the label on its next read; the Id setter
        ''' itself does not call Update.
        ''' </summary>
        Private m_id As String
        ''' <summary>
        ''' Starts False, so a new scenario reports disabled until SetEnabled(True) is called.
        ''' </summary>
        Private m_enabled As Boolean

        Shared Sub New()

            LicenseManager.Validate(GetType(ScenarioTreeNode))

        End Sub

        Public Overrides ReadOnly Property Status() As AbstractProjectTreeNode.StatusTypes
            Get
                Return AbstractProjectTreeNode.StatusTypes.NoStatus
            End Get
        End Property

        Public Overridable Property Id() As String Implements IRenameable.Id
            Get
                Return m_id
            End Get
            Set(ByVal value As String)
                m_id = value
            End Set
        End Property
        Public Overridable ReadOnly Property AllowRename() As Boolean Implements IRenameable.AllowRename
            Get
                Return False
            End Get
        End Property
        Public Overridable ReadOnly Property AllowDelete() As Boolean Implements IDeleteable.AllowDelete
            Get
                Return False
            End Get
        End Property
        Public Overridable Sub Delete() Implements IDeleteable.Delete

        End Sub
        Public Overridable Sub Delete(ByVal confirm_delete As Boolean) Implements IDeleteable.Delete

        End Sub

        Public Overrides ReadOnly Property [Text]() As String
            Get
                Return m_id
            End Get
        End Property
        Public Overrides ReadOnly Property [Enabled]() As Boolean
            Get
                Return m_enabled
            End Get
        End Property
        Public Sub SetEnabled(ByVal value As Boolean)

            ' Returning early on an equal value avoids a needless Update; for example,
            ' SetEnabled(True) called twice in a row refreshes only once.
            If (m_enabled = value) Then
                Return
            End If

            m_enabled = value

            Me.Update()

        End Sub

    End Class

End Namespace
