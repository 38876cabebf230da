' Stands in for the Clipper 6 polygon library (namespace ClipperLib) that
' Common/Math/Geometry/BooleanGeometry.vb calls: its names, with the work handed on to
' Clipper2 2.0.0 (NuGet Clipper2, namespace Clipper2Lib).
Namespace Global.ClipperLib

    Public Structure IntPoint
        Public X As Long
        Public Y As Long

        ''' <summary>
        ''' Like Clipper 6, the coordinates are truncated to whole numbers.
        ''' </summary>
        Public Sub New(x As Double, y As Double)
            Me.X = CLng(System.Math.Truncate(x))
            Me.Y = CLng(System.Math.Truncate(y))
        End Sub
    End Structure

    Public Enum PolyType
        ptSubject
        ptClip
    End Enum

    Public Enum ClipType
        ctIntersection
        ctUnion
        ctDifference
        ctXor
    End Enum

    Public Enum PolyFillType
        pftEvenOdd
        pftNonZero
    End Enum

    Public Enum JoinType
        ''' <summary>
        ''' Only jtRound exists here, with the value 0, whereas Clipper 6's JoinType starts with
        ''' jtSquare and gives jtRound the value 1.
        ''' </summary>
        jtRound
    End Enum

    Public Enum EndType
        etClosedPolygon
    End Enum

    ''' <summary>
    ''' An outer polygon (its Childs are its holes), a hole (its Childs are the polygons inside it)
    ''' or, directly below the tree, an open path.
    ''' </summary>
    Public Class PolyNode
        ''' <summary>
        ''' Nodes here have no Parent link and no IsHole property, unlike Clipper 6.
        ''' </summary>
        Public ReadOnly Property Childs As New List(Of PolyNode)
        Public Property Contour As New List(Of IntPoint)
        Public Property IsOpen As Boolean

        Friend Sub AddChildren(parent As Clipper2Lib.PolyPath64)
            For i As Integer = 0 To parent.Count - 1
                Dim path As Clipper2Lib.PolyPath64 = parent.Child(i)
                Dim node As New PolyNode With {.Contour = Clipper2Paths.ToIntPoints(path.Polygon)}
                node.AddChildren(path)
                Childs.Add(node)
            Next
        End Sub
    End Class

    Public Class PolyTree
        Inherits PolyNode

        Friend Sub Load(tree As Clipper2Lib.PolyTree64, openPaths As Clipper2Lib.Paths64)
            Childs.Clear()
            AddChildren(tree)
            For Each path As Clipper2Lib.Path64 In openPaths
                Childs.Add(New PolyNode With {.Contour = Clipper2Paths.ToIntPoints(path), .IsOpen = True})
            Next
        End Sub
    End Class

    Friend Module Clipper2Paths
        Friend Function ToPath64(path As List(Of IntPoint)) As Clipper2Lib.Path64
            Return New Clipper2Lib.Path64(path.Select(Function(p) New Clipper2Lib.Point64(p.X, p.Y)))
        End Function

        Friend Function ToPaths64(paths As List(Of List(Of IntPoint))) As Clipper2Lib.Paths64
            Return New Clipper2Lib.Paths64(paths.Select(AddressOf ToPath64))
        End Function

        Friend Function ToIntPoints(path As Clipper2Lib.Path64) As List(Of IntPoint)
            Return path.Select(Function(p) New IntPoint With {.X = p.X, .Y = p.Y}).ToList()
        End Function

        Friend Function ToFillRule(fillType As PolyFillType) As Clipper2Lib.FillRule
            Return CType(fillType, Clipper2Lib.FillRule)
        End Function
    End Module

    Public Class Clipper
        Private ReadOnly engine As New Clipper2Lib.Clipper64()

        Public Sub AddPath(path As List(Of IntPoint), polyType As PolyType, closed As Boolean)
            AddPaths(New List(Of List(Of IntPoint)) From {path}, polyType, closed)
        End Sub

        Public Sub AddPaths(paths As List(Of List(Of IntPoint)), polyType As PolyType, closed As Boolean)
            ' Unlike Clipper 6, which throws when an open path is added as clip, an open path of
            ' either type becomes an open subject here, and no Boolean is returned.
            If Not closed Then
                engine.AddOpenSubject(ToPaths64(paths))
            ElseIf polyType = PolyType.ptSubject Then
                engine.AddSubject(ToPaths64(paths))
            Else
                engine.AddClip(ToPaths64(paths))
            End If
        End Sub

        ''' <summary>
        ''' Clipper2 takes one fill rule for subject and clip; the subject's is used.
        ''' </summary>
        Public Function Execute(clipType As ClipType, solution As PolyTree, subjFillType As PolyFillType, clipFillType As PolyFillType) As Boolean
            Dim tree As New Clipper2Lib.PolyTree64()
            Dim openPaths As New Clipper2Lib.Paths64()
            Dim done As Boolean = engine.Execute(CType(clipType + 1, Clipper2Lib.ClipType), ToFillRule(subjFillType), tree, openPaths)
            solution.Load(tree, openPaths)
            Return done
        End Function

        Public Function Execute(clipType As ClipType, solution As List(Of List(Of IntPoint)), subjFillType As PolyFillType, clipFillType As PolyFillType) As Boolean
            Dim closedPaths As New Clipper2Lib.Paths64()
            ' Clipper 6 throws when open paths were added and the solution is not a PolyTree, but
            ' here the open results are dropped without error.
            Dim done As Boolean = engine.Execute(CType(clipType + 1, Clipper2Lib.ClipType), ToFillRule(subjFillType), closedPaths)
            solution.Clear()
            solution.AddRange(closedPaths.Select(AddressOf ToIntPoints))
            Return done
        End Function

        ''' <summary>
        ''' 1 inside, 0 outside, -1 on the boundary.
        ''' </summary>
        Public Shared Function PointInPolygon(pt As IntPoint, path As List(Of IntPoint)) As Integer
            Select Case Clipper2Lib.Clipper.PointInPolygon(New Clipper2Lib.Point64(pt.X, pt.Y), ToPath64(path))
                Case Clipper2Lib.PointInPolygonResult.IsInside
                    Return 1
                Case Clipper2Lib.PointInPolygonResult.IsOn
                    Return -1
                Case Else
                    Return 0
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Like Clipper 6, all paths added are offset together, so a hole among them is told by its
    ''' orientation (Clipper2 would judge the paths of each AddPath call on their own). Round joins
    ''' of closed polygons are the only kind the project asks for.
    ''' </summary>
    Public Class ClipperOffset
        Private ReadOnly miterLimit, arcTolerance As Double
        Private ReadOnly paths As New Clipper2Lib.Paths64()

        Public Sub New(miterLimit As Double, arcTolerance As Double)
            Me.miterLimit = miterLimit
            Me.arcTolerance = arcTolerance
        End Sub

        Public Sub AddPath(path As List(Of IntPoint), joinType As JoinType, endType As EndType)
            AddPaths(New List(Of List(Of IntPoint)) From {path}, joinType, endType)
        End Sub

        ''' <summary>
        ''' joinType and endType are ignored, where Clipper 6 honours both.
        ''' </summary>
        Public Sub AddPaths(paths As List(Of List(Of IntPoint)), joinType As JoinType, endType As EndType)
            Me.paths.AddRange(ToPaths64(paths))
        End Sub

        Private Function Engine() As Clipper2Lib.ClipperOffset
            Dim result As New Clipper2Lib.ClipperOffset(miterLimit, arcTolerance)
            result.AddPaths(paths, Clipper2Lib.JoinType.Round, Clipper2Lib.EndType.Polygon)
            Return result
        End Function

        Public Sub Execute(ByRef solution As List(Of List(Of IntPoint)), delta As Double)
            Dim paths As New Clipper2Lib.Paths64()
            Engine().Execute(delta, paths)
            solution = paths.Select(AddressOf ToIntPoints).ToList()
        End Sub

        Public Sub Execute(ByRef solution As PolyTree, delta As Double)
            Dim tree As New Clipper2Lib.PolyTree64()
            Engine().Execute(delta, tree)
            solution.Load(tree, New Clipper2Lib.Paths64())
        End Sub
    End Class

End Namespace
