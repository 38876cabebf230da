' Copies the three integer indices P1, P2 and P3 between a TrianglePointIndexSet and its data
' package.
Imports ZaltaLor.Common.Math.Geometry
Namespace Serialization
	''' <summary>
	''' TrianglePointIndexSet的数据包
	''' </summary>
	Public Class TrianglePointIndexSetDP
		Public Property P1 As Integer
		Public Property P2 As Integer
		Public Property P3 As Integer

		''' <summary>
		''' 获取TrianglePointIndexSet的数据包
		''' </summary>
		''' <param name="tp"></param>
		''' <returns></returns>
		Public Shared Function GetDataPackage(ByVal tp As TrianglePointIndexSet) As TrianglePointIndexSetDP
			Dim tpDp As TrianglePointIndexSetDP = New TrianglePointIndexSetDP
			' For a Nothing input the package is still returned, holding the default values 0, 0
			' and 0.
			If tp IsNot Nothing Then
				tpDp.P1 = tp.P1
				tpDp.P2 = tp.P2
				tpDp.P3 = tp.P3
			End If
			Return tpDp
		End Function

		''' <summary>
		''' 通过TrianglePointIndexSet的数据包获取TrianglePointIndexSet
		''' </summary>
		''' <param name="dataPackage"></param>
		''' <returns></returns>
		Public Shared Function LoadFromDataPackage(ByVal dataPackage As TrianglePointIndexSetDP) As TrianglePointIndexSet
			Dim tm As TrianglePointIndexSet = Nothing
			' Unlike packing, Nothing loads as Nothing. So a Nothing set packs to (0, 0, 0) and
			' loads back as a set of 0, 0, 0, not as Nothing.
			If dataPackage IsNot Nothing Then
				tm = New TrianglePointIndexSet(dataPackage.P1, dataPackage.P2, dataPackage.P3)
			End If
			Return tm
		End Function

		Public Shared Function GetAcceptableTypeNames() As String()
			Return {
				 KeyNames.TrianglePointIndexSet
			}
		End Function
	End Class
End Namespace
