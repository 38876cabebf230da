' Checks the type's license on first use and provides a shared helper that auto-sizes the columns
' of any ListView.
Imports System.ComponentModel
Namespace Common.Components
<LicenseProvider(GetType(ComponentLicenseProvider))>
Public Class OptimizedListView

    Shared Sub New()
        LicenseManager.Validate(GetType(OptimizedListView))
    End Sub

    Public Shared Sub ResizeColumns(ByVal lv As ListView)
        For Each col As ColumnHeader In lv.Columns
            ' In WinForms, a width of -2 sizes the column to fit its header and its contents.
            col.Width = -2
        Next
    End Sub
End Class


End Namespace
