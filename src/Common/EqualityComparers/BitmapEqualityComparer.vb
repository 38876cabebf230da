' Decides whether two bitmaps hold the same image. Two Nothing values count as equal, while one
' Nothing, a size mismatch or any differing pixel counts as unequal.
Imports System.Drawing

Namespace Common.EqualityComparers
Public NotInheritable Class BitmapEqualityComparer

    Private Sub New()
    End Sub

    Public Shared Function Equals(ByVal bm1 As Bitmap, ByVal bm2 As Bitmap) As Boolean
        If bm1 Is Nothing AndAlso bm2 Is Nothing Then Return True
        Dim isnull = bm1 Is Nothing Or bm2 Is Nothing
        If isnull Then Return False

        If bm1.Size <> bm2.Size Then Return False

        ' Reads every pixel through GetPixel, column by column, and stops at the first position
        ' whose colours differ.
        For i = 0 To bm1.Width - 1
            For j As Integer = 0 To bm1.Height - 1
                Dim c1, c2 As Color
                c1 = bm1.GetPixel(i, j)
                c2 = bm2.GetPixel(i, j)
                If c1 <> c2 Then
                    Return False
                End If
            Next
        Next

        Return True
    End Function

End Class
End Namespace
