' Extends BinaryReader with readers for drawing, layout and geometry values, each consuming
' primitives in a fixed order that the stream must hold. Line style, font and image start with a
' Boolean presence flag: false returns Nothing and consumes nothing more. CheckVersion lets
' callers reject unusable version markers by throwing NotSupportedVersionException.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Common.Serialization
<System.ComponentModel.LicenseProvider(GetType(CustomLicenseContext2))>
Public Class ExtendedBinaryReader
    Inherits IO.BinaryReader

    Shared Sub New()
        System.ComponentModel.LicenseManager.Validate(GetType(ExtendedBinaryReader))
    End Sub

    Public Sub New(ByVal stream As IO.Stream)
        MyBase.New(stream)
    End Sub

    Public Function ReadColor() As System.Drawing.Color
        ' Arguments are evaluated left to right, so the bytes are taken as alpha, red, green,
        ' blue; bytes 255, 0, 0, 255 give opaque blue.
        Return Color.FromArgb(ReadByte(), ReadByte(), ReadByte(), ReadByte())
    End Function

    Public Function ReadPoint() As Point
        Dim p As New Point(ReadInt32(), ReadInt32())
        Return p
    End Function
    Public Function ReadPointF() As PointF
        Dim p As New PointF(ReadSingle(), ReadSingle())
        Return p
    End Function

    Public Function ReadLineStyle() As Common.ObjectStyles.LineStyle2
        Dim bool As Boolean = ReadBoolean()
        If bool = False Then
            Return Nothing
        End If
        Dim col As Color = ReadColor()
        ' Stream order is color, dash, width, while the LineStyle2 constructor takes color, width,
        ' dash; the Int32 is converted to DashStyle implicitly.
        Dim dash As Drawing2D.DashStyle = ReadInt32()
        Dim width As Single = ReadSingle()
        Dim style As New Common.ObjectStyles.LineStyle2(col, width, dash)
        Return style
    End Function

    Public Function ReadSize() As Size
        Dim s As New Size(ReadInt32(), ReadInt32())
        Return s
    End Function

    Public Function ReadFont() As Font
        Dim bool As Boolean = ReadBoolean()
        If bool = False Then
            Return Nothing
        End If

        Dim Name As String = ReadString()
        Dim Size As Single = ReadSingle()
        ' The Int32 is a FontStyle bit combination; for example, 3 means Bold plus Italic.
        Dim Style As FontStyle = ReadInt32()

        Dim myFont As New Font(Name, Size, Style)

        Return myFont
    End Function

    Public Function ReadPadding() As Padding
        ' Values are read in the order of the Padding constructor: left, top, right, bottom.
        Dim padding As New Padding(ReadInt32(), ReadInt32(), ReadInt32(), ReadInt32())
        Return padding
    End Function

    Public Function ReadImage() As Drawing.Image
        Dim bool As Boolean = ReadBoolean() 'hasbitmap
        If bool = False Then
            Return Nothing
        End If

        ' An Int32 length comes before the bytes; ReadBytes returns fewer bytes if the stream ends
        ' early, and fewer than six gives Nothing instead of an image.
        Dim bmpbytes As Byte() = ReadBytes(ReadInt32())
        If bmpbytes.Count < 6 Then
            Return Nothing
        End If
        Dim _ms As New IO.MemoryStream(bmpbytes)
        ' The stream is left open: the image reads from it for as long as the image lives.
        Dim bmp As Drawing.Image = Image.FromStream(_ms)

        Return bmp
    End Function

    ''' <summary>
    ''' Reads three Doubles and passes them to the constructor in stream order.
    ''' </summary>
    Public Function ReadPoint3() As ZaltaLor.Common.Math.Geometry.Point3
        Dim point As New ZaltaLor.Common.Math.Geometry.Point3( _
        ReadDouble(), _
        ReadDouble(), _
        ReadDouble() _
        )
        Return point
    End Function

    Public Function ReadPoint2() As ZaltaLor.Common.Math.Geometry.Point2
        Dim point As New ZaltaLor.Common.Math.Geometry.Point2( _
        ReadDouble(), _
        ReadDouble() _
        )
        Return point
    End Function

    Public Function ReadVector3() As ZaltaLor.Common.Math.Geometry.Vector3
        Dim vector As New ZaltaLor.Common.Math.Geometry.Vector3( _
        ReadDouble(), _
        ReadDouble(), _
        ReadDouble() _
        )
        Return vector
    End Function

    Public Function ReadDate(ByRef reader As ExtendedBinaryReader) As Date
        ' The string comes from the reader argument, not from this instance, and an empty or
        ' missing string throws.
        Dim S As String = reader.ReadString()
        If String.IsNullOrEmpty(S) Then
            Throw New Exception("")
        Else
            Try
                ' ParseExact returns a value of unspecified kind, which ToLocalTime treats as UTC;
                ' text that does not match the exact pattern raises FormatException, which is
                ' rethrown unchanged.
                Return DateTime.ParseExact(S, "MM-dd-yyyy HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture).ToLocalTime()
            Catch ex As FormatException
                Throw
            Catch ex As Exception
                Throw
            End Try
        End If
    End Function

    ''' <summary>
    ''' Compares the version read to the version supplied and throws an exception id the version is higher then the current
    ''' </summary>
    ''' <param name="current_version"></param>
    ''' <param name="version_read"></param>
    ''' <remarks></remarks>
    Public Shared Sub CheckVersion(ByVal current_version As Integer, ByVal version_read As Integer, ByVal object_name As String)
        ' Valid markers run from 1 to current_version: with current_version 3, a read value of 0
        ' or 4 throws, and 1 through 3 pass.
        If version_read <= 0 OrElse version_read > current_version Then
            Throw New NotSupportedVersionException(String.Format("File cannot be read - version error: {0}, {1}, {2}", object_name, current_version, version_read))
        End If
    End Sub

End Class
End Namespace
