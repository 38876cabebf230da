' Stands in for DevComponents.DotNetBar.LabelX (a commercial WinForms suite's label, base of
' Common.BindingComponents.IntegerDotNetLabel): a plain Label.
Namespace Global.DevComponents.DotNetBar
    Public Class LabelX
        Inherits System.Windows.Forms.Label
    End Class
End Namespace
