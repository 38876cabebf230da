' Converts a pivot between its core object and a data package that holds its local point, optional
' region coordinate system, maximum hole count and name. Geometry values go through their own save
' objects: GetDataSaveObject on the way out and LoadFromSaveObject on the way in, so both
' directions must stay in step. The coordinate system may be absent and is carried as Nothing in
' both directions.
Imports iRing.Library.Helper
Imports iRing.Library.Helper.Serialization
Imports iRing.Library.Common

Namespace Serialization
    Public Class PivotDP
        Public Property LocalPoint As ZaltaLor.Common.Math.Geometry.Point2.DataSaveClass
        Public Property PivotRegionCoordinateSystem As ZaltaLor.Common.Math.Geometry.CoordinatePlane3.DataSaveClass
        Public Property MaximumHoleCount As Integer
        Public Property Name As String

        Public Shared Function GetDataPackage(ByVal item As ZaltaLor.Common.Core.Pivot) As PivotDP

            Dim dp As PivotDP = Nothing

#If 1 Then
            dp = New PivotDP
            dp.LocalPoint = item.LocalPoint.GetDataSaveObject
            ' Only the coordinate system has a null guard, so LocalPoint is read directly and must
            ' be present.
            dp.PivotRegionCoordinateSystem = If(item.PivotRegionCoordinateSystem Is Nothing, Nothing, item.PivotRegionCoordinateSystem.GetDataSaveObject)
            dp.MaximumHoleCount = item.MaximumHoleCount
            dp.Name = item.Name
#End If

            Return dp

        End Function

        Public Shared Function LoadFromDataPackage(ByVal dp As PivotDP) As ZaltaLor.Common.Core.Pivot
            Dim data As ZaltaLor.Common.Core.Pivot = Nothing

#If 1 Then
            If (dp Is Nothing) Then
                data = Nothing
            Else
                ' The pivot is constructed from its local point, so the point is restored before
                ' the other values are assigned.
                data = New ZaltaLor.Common.Core.Pivot(ZaltaLor.Common.Math.Geometry.Point2.LoadFromSaveObject(dp.LocalPoint))
                data.PivotRegionCoordinateSystem = If(dp.PivotRegionCoordinateSystem Is Nothing, Nothing, ZaltaLor.Common.Math.Geometry.CoordinatePlane3.LoadFromSaveObject(dp.PivotRegionCoordinateSystem))
                data.MaximumHoleCount = dp.MaximumHoleCount
                data.Name = dp.Name
            End If
#End If

            Return data
        End Function

        ''' <summary>
        ''' 將可接受的型別傳出.
        ''' </summary>
        Public Shared Function GetAcceptableTypeNames() As String()
            Return {"UUMBase.PivotDP", "ZaltaLor.PivotDP"}
        End Function

    End Class
End Namespace
