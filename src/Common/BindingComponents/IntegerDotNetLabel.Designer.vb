Namespace Common.BindingComponents
    Partial Class IntegerDotNetLabel
        Inherits DevComponents.DotNetBar.LabelX

        ''' <summary>
        ''' Clean up any resources being used.
        ''' </summary>
        ''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then components.Dispose()
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        ''' <summary>
        ''' Needed by Windows Designer
        ''' </summary>
        Private components As System.ComponentModel.IContainer

        ''' <summary>
        '''     Required method for Designer support - do not modify
        '''     the contents of this method with the code editor.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            components = New System.ComponentModel.Container
        End Sub

    End Class
End Namespace
