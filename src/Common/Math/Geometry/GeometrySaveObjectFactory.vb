' Converts Point2 and PathF values to their save classes and back through paired CreateSaveObject
' and OpenSaveObject overloads, picked by argument type. Every overload returns Nothing for a
' Nothing argument rather than throwing, so a missing value round-trips as Nothing.
Namespace Common.Math.Geometry
    Public Module GeometrySaveObjectFactory
        Public Function CreateSaveObject(point As Point2) As Point2SaveClass
            Dim bad As Boolean
            bad = point Is Nothing
            If bad Then
                Return Nothing
            Else
                Dim path_save_object As New Point2SaveClass

                With path_save_object
                    ' Only x and y are stored, and OpenSaveObject rebuilds a new Point2 from
                    ' exactly these two values.
                    .x = point.x
                    .y = point.y
                End With
                Return path_save_object
            End If


        End Function
        Public Function OpenSaveObject(ps As Point2SaveClass) As Point2
            Dim def As Boolean
            def = ps Is Nothing
            If def Then
                Return Nothing
            Else
                Return New Point2(ps.x, ps.y)
            End If


        End Function

        Public Function CreateSaveObject(path As PathF) As PathFSaveClass
            Dim bad As Boolean
            bad = path Is Nothing
            If bad Then
                Return Nothing
            Else
                Dim path_save_object As New PathFSaveClass

                With path_save_object
                    ' Building a new list means later edits to the path's own point list do not
                    ' change the save object.
                    .Points = New List(Of PointF)(path.Points)
                End With
                Return path_save_object
            End If


        End Function
        Public Function OpenSaveObject(ps As PathFSaveClass) As PathF
            Dim def As Boolean
            def = ps Is Nothing
            If def Then
                Return Nothing
            Else
                Return New PathF(ps.Points)
            End If


        End Function
    End Module
End Namespace
