' Converts a point marker between its core object and a data package that holds its point, name
' and series name. When saving, the point is wrapped in a Point2.DataSaveClass, and when loading
' it is turned back with LoadToPoint2.
Imports iRing.Library.Helper.Serialization
Imports ZaltaLor.Common.Math.Geometry

Namespace Serialization
    Public Class PointMarkerDP
        Public Property Point As Point2.DataSaveClass
        Public Property Name As String
        Public Property SeriesName As String

        Public Shared Function GetDataPackage(item As ZaltaLor.Common.Core.PointMarker) As PointMarkerDP
            Dim dp As PointMarkerDP = Nothing

#If 1 Then
            dp = New PointMarkerDP
            dp.Point = New Point2.DataSaveClass(item.Point)
            dp.Name = item.Name
            dp.SeriesName = item.SeriesName
#End If

            Return dp

        End Function

        Public Shared Function LoadFromDataPackage(dp As PointMarkerDP) As ZaltaLor.Common.Core.PointMarker
            Dim data As ZaltaLor.Common.Core.PointMarker = Nothing

#If 1 Then
            If (dp Is Nothing) Then
                data = Nothing
            Else
                Dim aPoint As ZaltaLor.Common.Math.Geometry.Point2 = ZaltaLor.Common.Math.Geometry.Point2.DataSaveClass.LoadToPoint2(dp.Point)
                ' The name and series name are passed to the PointMarker constructor together with
                ' the point, rather than being set afterwards.
                data = New ZaltaLor.Common.Core.PointMarker(aPoint, dp.Name, dp.SeriesName)
            End If
#End If

            Return data
        End Function

        ''' <summary>
        ''' 將可接受的型別傳出.
        ''' </summary>
        Public Shared Function GetAcceptableTypeNames() As String()
            ' Accepted names are listed under both the UUMBase and ZaltaLor prefixes.
            Return {"UUMBase.PointMarker", "ZaltaLor.PointMarker"}
        End Function
    End Class
End Namespace
