' Converts a FillStyle to and from a flat data package for serialization. Colors are copied as
' they are, and the hatch pattern image is carried as a string through JSONHelper. GetDataPackage
' and LoadFromDataPackage are inverse steps, and GetAcceptableTypeNames reports the one key name
' this package handles.
Imports ZaltaLor.Common.ObjectStyles
Imports System.Drawing
Imports ZaltaLor.Common.Serialization

Namespace Serialization
	''' <summary>
	''' FillStyle的数据包
	''' </summary>
	Public Class FillStyleDP
		Public Property BackgroundColor As Color
		Public Property HatchColor As Color
		Public Property HatchPattern As String

		''' <summary>
		''' 获取FillStyle的数据包
		''' </summary>
		''' <param name="fs"></param>
		''' <returns></returns>
		Public Shared Function GetDataPackage(ByVal fs As FillStyle) As FillStyleDP
			Dim fsValue As FillStyleDP = Nothing
			If fsValue Is Nothing Then
				fsValue = New FillStyleDP
			End If

			' fs is read without a Nothing check, so callers must pass a live FillStyle.
			fsValue.BackgroundColor = fs.BackgroundColor
			fsValue.HatchColor = fs.HatchColor
			fsValue.HatchPattern = JSONHelper.ImageToString(fs.HatchPattern)
			Return fsValue
		End Function


		''' <summary>
		''' 通过FillStyle的数据包获取FillStyle
		''' </summary>
		''' <param name="dataPackage"></param>
		''' <returns></returns>
		Public Shared Function LoadFromDataPackage(ByVal dataPackage As FillStyleDP) As FillStyle
			If dataPackage Is Nothing Then
				Return Nothing
			End If

			Dim fs As FillStyle = New FillStyle
			fs.BackgroundColor = dataPackage.BackgroundColor
			fs.HatchColor = dataPackage.HatchColor
			' A Nothing string leaves the new style's HatchPattern at its default. Otherwise the
			' decoded image is copied into a new Bitmap, so the decoded image can be disposed here
			' while the style keeps its own bitmap.
			If dataPackage.HatchPattern IsNot Nothing Then
				Using decodedImage As Image = JSONHelper.StringToImage(dataPackage.HatchPattern)
					fs.HatchPattern = New Bitmap(decodedImage)
				End Using
			End If
			Return fs
		End Function

		Public Shared Function GetAcceptableTypeNames() As String()
			Return {
				 KeyNames.FillStyle
			}
		End Function
	End Class
End Namespace
