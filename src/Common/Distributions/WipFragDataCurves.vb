' Holds a list of WipFragCurve objects that can be loaded from comma-separated text or from a
' versioned binary stream, and written back out. The binary layout is an Int32 version, an Int32
' curve count, then each curve's own serialized form, so Write and Read must stay in step. Clone
' makes its copy by writing to memory and reading that back. Read adds to whatever the list
' already holds.
Imports System.IO

Imports iRing.Aegis.Base
Imports iRing.Utilities.Serialization.Binary

Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Core.Interfaces

Namespace Common.Distributions

Partial Public Class WipFragDataCurves
    Inherits List(Of WipFragCurve)
    Implements IStreamable
    Implements ICloneable

#Region "Constants"

    ''' <summary>
    ''' Written at the head of every binary stream; Read checks the stream's value against it before
    ''' reading anything else.
    ''' </summary>
    Private Const CurrentVersion As Integer = 1

#End Region

#Region "Constructor"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The stream must be positioned at the version integer that Write put at the head of its
    ''' output.
    ''' </summary>
    Public Sub New(inputStream As Stream)
        Read(inputStream)
    End Sub

#End Region

#Region "Serialization & Loading"

    ''' <summary>
    ''' The first line is taken as a header and every later line becomes one curve. An empty stream
    ''' or a header-only stream gives an empty list. Disposing the StreamReader also closes
    ''' inputStream.
    ''' </summary>
    Public Shared Function FromCSVStream(inputStream As Stream) As WipFragDataCurves
        Dim ReturnCurves As New WipFragDataCurves

        ' The False flag only stops a byte order mark being emitted; the reader still detects one
        ' when reading.
        Dim enc As New System.Text.UTF8Encoding(False)

        Using sr = New StreamReader(inputStream, enc)

            If sr.EndOfStream Then
                Return ReturnCurves
            End If

            ' Read header line
            Dim line = sr.ReadLine
            ' The same header array is handed to every row's curve constructor.
            Dim data = line.Split(","c)

            Do Until sr.EndOfStream

                ReturnCurves.Add(New WipFragCurve(data, sr.ReadLine))

            Loop
        End Using

        Return ReturnCurves

    End Function

    ''' <summary>
    ''' ICloneable needs an Object result, so this delegates to the typed Clone.
    ''' </summary>
    Public Function CloneImplementation() As Object Implements ICloneable.Clone

        Return Clone()

    End Function

    ''' <summary>
    ''' The copy's curves are new objects rebuilt from bytes, not shared references. Version.Final
    ''' is passed down to each curve's Write.
    ''' </summary>
    Public Shadows Function Clone() As WipFragDataCurves

        ' Serialization

        Dim memStream As New MemoryStream

        ' write into stream
        Write(memStream, iRing.Aegis.Base.Version.Final)

        ' Position back to beginning
        memStream.Seek(0, SeekOrigin.Begin)

        ' Clone from stream
        Return New WipFragDataCurves(memStream)

    End Function
    ''' <summary>
    ''' The list is not cleared first, so reading into a non-empty list appends. The BinaryReader is
    ''' never disposed, which leaves inputStream open for the caller.
    ''' </summary>
    Public Sub Read(inputStream As Stream) Implements IStreamable.Read
        Dim binaryReader As BinaryReader
        Dim aVersion As Integer
        Dim countDataFrags As Integer

        binaryReader = New BinaryReader(inputStream)

        aVersion = binaryReader.ReadInt32
        VersionHelpers.CheckVersion(CurrentVersion, aVersion, Me.GetType.Name)
        With binaryReader

            If aVersion >= 1 Then

                countDataFrags = binaryReader.ReadInt32
                ' A zero or negative count reads no curves.
                If countDataFrags > 0 Then

                    For i = 0 To countDataFrags - 1

                        ' Each curve reads itself straight from inputStream, continuing just after
                        ' the count.
                        Dim dataFrag As New WipFragCurve(inputStream)

                        If dataFrag IsNot Nothing Then
                            Me.Add(dataFrag)
                        End If

                    Next
                End If

            End If
        End With
    End Sub

    ''' <summary>
    ''' Mirrors Read's layout. The header always carries CurrentVersion, and saveAsReleaseVersion
    ''' only reaches the curves.
    ''' </summary>
    Public Overloads Sub Write(outputStream As Stream, saveAsReleaseVersion As Version) Implements IStreamable.Write

        Dim binaryWriter = New BinaryWriter(outputStream)
        With binaryWriter

            .Write(CurrentVersion)

            With binaryWriter

                .Write(Count)

                If Count > 0 Then

                    For Each ft In Me

                        ' Curves write directly to outputStream, following the count written
                        ' through binaryWriter.
                        ft.Write(outputStream, saveAsReleaseVersion)

                    Next

                End If
            End With

        End With
    End Sub

#End Region

End Class

End Namespace
