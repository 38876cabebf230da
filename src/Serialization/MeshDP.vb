' Flattens a Mesh into lists of point and triangle-index packages and rebuilds it from them,
' passing each element to Point3DP or TrianglePointIndexSetDP. Both directions walk the lists in
' order, so positions in Points and TriangleIndices are kept, and ImportedColor and Tag pass
' through unchanged.
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Serialization
Imports System.Drawing

Namespace Serialization
	''' <summary>
	''' Mesh的数据包
	''' </summary>
	Public Class MeshDP
		Public Property Points As List(Of Point3DP)
		Public Property TriangleIndices As List(Of TrianglePointIndexSetDP)
		Public Property ImportedColor As Color
		Public Property Tag As String

		''' <summary>
		''' 获取Mesh的数据包
		''' </summary>
		''' <param name="m"></param>
		''' <returns></returns>
		Public Shared Function GetDataPackage(ByVal m As Mesh) As MeshDP
			Dim pl As List(Of Point3DP) = New List(Of Point3DP)
			' m, its points and its triangleIndices are iterated directly, so none of them may be
			' Nothing.
			For Each point As Point3 In m.points
				pl.Add(Point3DP.GetDataPackage(point))
			Next

			Dim til As List(Of TrianglePointIndexSetDP) = New List(Of TrianglePointIndexSetDP)
			For Each tp As TrianglePointIndexSet In m.triangleIndices
				til.Add(TrianglePointIndexSetDP.GetDataPackage(tp))
			Next

			Return New MeshDP With {
					.Points = pl, .TriangleIndices = til, .ImportedColor = m.ImportedColor, .Tag = m.Tag
					}
		End Function

		''' <summary>
		''' 通过Mesh的数据包获取Mesh
		''' </summary>
		''' <param name="dataPackage"></param>
		''' <returns></returns>
		Public Shared Function LoadFromDataPackage(ByVal dataPackage As MeshDP) As Mesh
			If dataPackage Is Nothing Then
				Return Nothing
			End If

			Dim points As List(Of Point3) = New List(Of Point3)
			For Each point As Point3DP In dataPackage.Points
				Dim p = Point3DP.LoadFromDataPackage(point)
				points.Add(p)
			Next

			Dim indexList As List(Of TrianglePointIndexSet) = New List(Of TrianglePointIndexSet)
			' A Nothing entry here adds a Nothing TrianglePointIndexSet to indexList, because that
			' loader returns Nothing for Nothing input.
			For Each item As TrianglePointIndexSetDP In dataPackage.TriangleIndices
				Dim ts = TrianglePointIndexSetDP.LoadFromDataPackage(item)
				indexList.Add(ts)
			Next

			' The rebuilt lists go to the Mesh constructor, while color and tag are set afterwards
			' by the object initializer.
			Return New Mesh(points, indexList) With {.ImportedColor = dataPackage.ImportedColor, .Tag = dataPackage.Tag}
		End Function

		Public Shared Function GetAcceptableTypeNames() As String()
			Return {
				 KeyNames.Mesh
			}
		End Function
	End Class
End Namespace
