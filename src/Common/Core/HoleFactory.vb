' Builds Hole objects from two end points or from a point list, putting the one HoleLine in either
' the planned or the surveyed slot according to the surveyed flag. The shorter NewStraightHole
' overloads supply an empty ID, no breakthrough and empty comments, then pass everything on to the
' full overload. FromBinaryStream reads a Hole through HoleSerialization. BinaryStreamClone copies
' a Hole by writing it into an in-memory stream and reading it back, so it relies on Write and
' Read using the same format.
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math.Number

Imports iRing.Aegis.Base

Imports System.IO

Namespace Common.Core

    Public Module HoleFactory

        Public Function NewStraightHole(collar As Point3, toe As Point3, radius As Double, surveyed As Boolean) As Hole
            Dim ID As String = String.Empty
            Return NewStraightHole(ID, collar, toe, radius, surveyed)
        End Function

        Public Function NewStraightHole(ID As String, collar As Point3, toe As Point3, radius As Double, surveyed As Boolean) As Hole
            Dim Breakthrough As Boolean = False
            Dim Comments As String = String.Empty
            Return NewStraightHole(ID, collar, toe, radius, Breakthrough, Comments, surveyed)
        End Function

        Public Function NewStraightHole(ID As String, collar As Point3, toe As Point3, radius As Double,
                                        breakthrough As Boolean, comments As String, surveyed As Boolean) As Hole
            ' Exactly one of surveyedHole and planHole gets a HoleLine, and the other stays
            ' Nothing when passed to the Hole constructor.
            Dim surveyedHole As HoleLine = Nothing
            If surveyed Then
                surveyedHole = New HoleLine(ID, collar, toe, radius, breakthrough, comments)
            End If

            Dim planHole As HoleLine = Nothing
            If Not surveyed Then
                planHole = New HoleLine(ID, collar, toe, radius, breakthrough, comments)
            End If

            Return New Hole(planHole, surveyedHole, False)
        End Function

        Public Function NewHoleFromPolyline(ID As String, points As List(Of Point3),
                                            radius As Double, breakthrough As Boolean, comments As String,
                                            surveyed As Boolean) As Hole
            ' Both branches build a new Polyline from the same point list, and only the slot that
            ' receives it differs.
            Dim plannedHole As HoleLine = Nothing
            If Not surveyed Then
                plannedHole = New HoleLine(ID, New Polyline(points), radius, breakthrough, comments)
            End If
            Dim surveyedHole As HoleLine = Nothing
            If surveyed Then
                surveyedHole = New HoleLine(ID, New Polyline(points), radius, breakthrough, comments)
            End If

            Return New Hole(plannedHole, surveyedHole, False)
        End Function

        Public Function FromBinaryStream(inputStream As Stream) As Hole
            Return HoleSerialization.Read(inputStream)
        End Function

        Public Function BinaryStreamClone(h As Hole) As Hole
            Dim hStream As New MemoryStream()
            ' Writes the whole Hole using a fixed format version constant, so the copy holds only
            ' what that format records.
            HoleSerialization.Write(h, hStream, iRing.Aegis.Base.Version.VersionControlV24)
            ' Rewinds to the start, because after writing, the stream position is at the end and
            ' Read would find no bytes.
            hStream.Seek(0, SeekOrigin.Begin)
            Return HoleSerialization.Read(hStream)
        End Function

    End Module

End Namespace
