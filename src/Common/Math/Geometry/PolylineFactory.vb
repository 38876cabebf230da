' Builds new polylines from existing ones: it cuts out the stretch between two distances along a
' source, optionally wrapping past the source's end, and it copies a polyline through a binary
' stream or through its data package. CreateLoopSection calls CreateSection for each half of a
' wrapped stretch, and JSONClone calls FromDataPackage.
Imports iRing.Aegis.Base
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Serialization


Namespace Common.Math.Geometry

    Public Module PolylineFactory


        '''<summary>
        ''' Creates new Polyline using polylins parts from start to ending
        ''' </summary>
        ''' <remarks>If the source has less than two points or no valid length returns an empty polyline.
        '''</remarks>
        Public Function CreateSection(ByRef source As Polyline, start As Double, ending As Double) As Polyline

            Dim result As Polyline = Nothing
            Dim points As New List(Of Point3)

            ' A degenerate source (no points, one point, or NaN or zero length) yields an empty
            ' polyline here, whereas CreateLoopSection returns Nothing for the same cases.
            If source.Points Is Nothing OrElse source.Points.Count < 2 OrElse
               Double.IsNaN(source.Length) OrElse source.Length = 0 Then

                Return New Polyline(New List(Of Point3))

            End If

            points.Add(GetPointOnPolyline(source, start))

            Dim SummLength As Double = 0.0
            Dim EndingLessThenStartPoint As Boolean = False

            ' Walks the segments while summing their lengths. A segment's end vertex is kept only
            ' once the running total has exceeded start, and only while ending lies more than
            ' 0.001 beyond that total. With segments 3, 4 and 5 long, start 2 and ending 9, totals
            ' 3 and 7 add their vertices and total 12 stops the loop, giving points at 2, 3, 7 and
            ' 9.
            For Each ls As LineSegment In source.Segments

                SummLength += ls.Length

                If start < SummLength And Not EndingLessThenStartPoint Then
                    EndingLessThenStartPoint = True
                End If

                If Not EndingLessThenStartPoint Then
                    Continue For
                End If

                If ending - SummLength <= 0.001 Then
                    Exit For
                End If

                points.Add(ls.SecondPoint)

            Next


            ' The end point is skipped if List.Contains finds an equal Point3 already kept, but it
            ' is always added when ending equals start, so the result still has two points.
            If Not points.Contains(GetPointOnPolyline(source, ending)) OrElse ending = start Then
                points.Add(GetPointOnPolyline(source, ending))
            End If

            result = New Polyline(points)

            Return result

        End Function

        Public Function CreateLoopSection(ByRef source As Polyline, start As Double, ending As Double) As Polyline

            Dim result As Polyline = Nothing

            If source.Points Is Nothing OrElse source.Points.Count < 2 OrElse
               Double.IsNaN(source.Length) OrElse source.Length = 0 Then

                Return Nothing

            End If


            ' When ending precedes start the stretch wraps. With length 12, start 10 and ending 2,
            ' it joins the part from 10 to 12 with the part from 0 to 2.
            If ending < start Then
                Dim firstPL = New List(Of Point3)(CreateSection(source, start, source.Length).Points)
                Dim secondPL = New List(Of Point3)(CreateSection(source, 0, ending).Points)

                ' Drops the second part's point at distance 0, which would repeat the first part's
                ' last point whenever the source ends where it starts.
                secondPL.Remove(secondPL.First)

                Dim allPL As New List(Of Point3)
                allPL.AddRange(firstPL)
                allPL.AddRange(secondPL)

                result = New Polyline(allPL)
                Return result

            End If

            result = CreateSection(source, start, ending)

            Return result

        End Function


        Public Function FromDataPackage(ByRef dp As PolylineDP) As Polyline

            Return PolylineDP.LoadFromDataPackage(dp)

        End Function

        Public Function BinaryStreamClone(p As Polyline) As Polyline

            Dim stream = New System.IO.MemoryStream()

            PolylineBinarySerialization.Write(p, stream, CType(1000, iRing.Aegis.Base.Version))

            ' Rewinds the stream so Read starts at the bytes just written instead of at the end of
            ' the stream.
            stream.Seek(0, System.IO.SeekOrigin.Begin)

            Dim clone As Polyline = PolylineBinarySerialization.Read(stream)

            Return clone

        End Function

        Public Function JSONClone(p As Polyline) As Polyline

            Dim isNull As Boolean = p Is Nothing

            Dim dp As PolylineDP

            If isNull Then

                Return Nothing

            Else

                dp = p.GetDataPackage()

            End If

            Dim clone As Polyline = FromDataPackage(dp)

            Return clone

        End Function

    End Module

End Namespace
