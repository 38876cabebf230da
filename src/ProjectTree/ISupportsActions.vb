' Contract for tree entries that offer a list of actions. Each Action holds a description, a
' command string, an optional image, checked and enabled flags, an AllowMultiple flag and a group
' name.
Imports System.ComponentModel
Imports System.Drawing

Namespace ProjectTree
    Public Interface ISupportsActions

        ReadOnly Property Actions As IEnumerable(Of ISupportsActions.Action)

        Structure Action
            Public Property Checked As Boolean
            Public Property Description As String
            Public Property Image As Image
            Public Property Command As String
            Public Property Enabled As Boolean
            Public Property AllowMultiple As Boolean
            Public Property GroupName As String

            ''' <summary>
            ''' The short form sets Enabled to True. Checked and AllowMultiple keep the structure
            ''' default of False, and Image and GroupName stay Nothing.
            ''' </summary>
            Public Sub New(Description As String, Command As String)
                Me.Description = Description
                Me.Command = Command
                Me.Enabled = True
            End Sub

            ''' <summary>
            ''' Neither constructor sets GroupName, so it must be assigned afterwards if needed.
            ''' </summary>
            Public Sub New(Description As String, Command As String, checked As Boolean, Image As Image, enabled As Boolean, allowMultiple As Boolean)
                Me.Description = Description
                Me.Command = Command
                Me.Checked = checked
                Me.Image = Image
                Me.Enabled = enabled
                Me.AllowMultiple = allowMultiple
            End Sub

            ''' <summary>
            ''' Validates the structure type once, before its first use.
            ''' </summary>
            Shared Sub New()
                LicenseManager.Validate(GetType(Action))
            End Sub
        End Structure


    End Interface
End Namespace
