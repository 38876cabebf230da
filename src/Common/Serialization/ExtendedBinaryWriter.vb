' Extends BinaryWriter with overloads that write drawing, layout, geometry and date values as
' sequences of primitive fields. Fonts, line styles and images are preceded by a Boolean presence
' flag and write nothing more when Nothing. An image becomes a length-prefixed byte block holding
' either enhanced-metafile bits fetched through GDI or PNG-encoded data. A reader must consume the
' fields in exactly the order each overload writes them.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.ObjectStyles

Namespace Common.Serialization
Public Class ExtendedBinaryWriter
    Inherits BinaryWriter

    Public Sub New(ByVal stream As Stream)
        MyBase.New(stream)
    End Sub

    ''' <summary>
    ''' Written as four single bytes in A, R, G, B order.
    ''' </summary>
    Public Overloads Sub Write(ByVal color As Color)
        Write(color.A)
        Write(color.R)
        Write(color.G)
        Write(color.B)
    End Sub

    Public Overloads Sub Write(ByVal point As PointF)
        Write(point.X)
        Write(point.Y)
    End Sub

    Public Overloads Sub Write(ByVal point As Point)
        Write(point.X)
        Write(point.Y)
    End Sub

    Public Overloads Sub Write(ByVal size As Size)
        Write(size.Width)
        Write(size.Height)
    End Sub

    ''' <summary>
    ''' After the flag come the name as a length-prefixed string, the size as a Single, and then the
    ''' style.
    ''' </summary>
    Public Overloads Sub Write(ByVal font As Font)
        Write(font IsNot Nothing)
        If font Is Nothing Then Return
        Write(font.Name)
        Write(font.Size)
        Write(font.Style)
    End Sub

    Public Overloads Sub Write(ByVal linestyle As LineStyle2)
        Write(linestyle IsNot Nothing)
        If linestyle Is Nothing Then Return
        Write(linestyle.Color)
        Write(linestyle.DashStyle)
        Write(linestyle.Thickness)
    End Sub

    Public Overloads Sub Write(ByVal padding As Padding)
        Write(padding.Left)
        Write(padding.Top)
        Write(padding.Right)
        Write(padding.Bottom)
    End Sub

    <DllImport("gdi32", EntryPoint:="GetEnhMetaFileBits")> Public Shared Function GetEnhMetaFileBits(ByVal hemf As Integer, ByVal cbBuffer As Integer, ByVal lpbBuffer As Byte()) As Integer
    End Function

    <DllImport("gdi32", EntryPoint:="DeleteEnhMetaFile")> Private Shared Function DeleteEnhMetaFile(ByVal hemf As IntPtr) As Boolean
    End Function

    Public Overloads Sub Write(ByVal image As Image)
        Write(image IsNot Nothing)
        If image Is Nothing Then Return

        Dim imageData As Byte()

        Dim isMetaFile = TypeOf image Is Metafile
        If isMetaFile Then
            ' GetHenhmetafile leaves the Metafile it is called on unusable, so it is called on a
            ' clone and the caller's image stays intact.
            Dim metaClone = DirectCast(image.Clone, Metafile)
            Dim hEnhMetaFile = metaClone.GetHenhmetafile
            Dim hEnhMetaFileInt = hEnhMetaFile.ToInt32
            ' The first call, with no buffer, returns the byte count, and the second call fills an
            ' array of that size. When the count is zero, a one-byte array is written instead.
            Dim nBytes As Integer = GetEnhMetaFileBits(hEnhMetaFileInt, 0, Nothing)
            If nBytes = 0 Then
                imageData = New Byte(0) {}
            Else
                imageData = New Byte(nBytes - 1) {}
                GetEnhMetaFileBits(hEnhMetaFileInt, nBytes, imageData)
            End If
            DeleteEnhMetaFile(hEnhMetaFile)
            metaClone.Dispose()
        Else
            Using memStream = New MemoryStream
                image.Save(memStream, Imaging.ImageFormat.Png)
                memStream.Flush()
                imageData = memStream.ToArray
            End Using
        End If

        ' Writing a byte array adds no length, so this count tells the reader how many raw bytes
        ' follow.
        Write(imageData.Count)
        Write(imageData)
    End Sub

    Public Overloads Sub Write(ByVal point As Point3)
        Write(point.x)
        Write(point.y)
        Write(point.z)
    End Sub

    Public Overloads Sub Write(ByVal point As Point2)
        Write(point.x)
        Write(point.y)
    End Sub

    Public Overloads Sub Write(ByVal vector As Vector3)
        Write(vector.x)
        Write(vector.y)
        Write(vector.z)
    End Sub

    ''' <summary>
    ''' The layout ExtendedBinaryReader.ReadDate parses.
    ''' </summary>
    Private Const sMsgDateFormat As String = "MM-dd-yyyy HH:mm:ss.fff"

    Public Overloads Sub Write(ByVal d As Date)
        Dim datestring As String

        ' The date is stored as UTC text with millisecond precision in the invariant culture, so
        ' finer ticks are dropped. For example, 12:00:00.1234567 is written as "…12:00:00.123".
        Dim utcDate = d.ToUniversalTime
        datestring = utcDate.ToString(sMsgDateFormat, System.Globalization.CultureInfo.InvariantCulture)

        If String.IsNullOrEmpty(datestring) Then
            Throw New Exception("datestring must be null.")
        End If

        Me.Write(datestring)
    End Sub
End Class
End Namespace
