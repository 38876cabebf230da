Imports System.IO
Imports System.IO.Compression
Imports ZaltaLor.Common.Serialization
Imports System.Text

Namespace Common.files
''' <summary>
''' "Zip" utility operations.
''' </summary>
Public NotInheritable Class Zip
    ''' <summary>
    ''' Private so no instance can be made; only the Shared overloads are used.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Simple compression of a string.
    ''' </summary>
    ''' <param name="uncompressed_data">Data to be compressed</param>
    ''' <param name="Encoding">Encoding to be used (if using UTF-8, not needed or passed).</param>
    ''' <returns>Array of bytes</returns>
    Public Shared Function Compress(uncompressed_data As String, Optional ByVal Encoding As Encoding = Nothing) As Byte()
        Dim goOut As Boolean
        Dim msBytes As MemoryStream

        ' Null or empty input returns Nothing, not a gzip of zero bytes, so "" does not round-trip
        ' back to "".
        goOut = String.IsNullOrEmpty(uncompressed_data)

        If goOut Then Return Nothing

        Encoding = If(Encoding, System.Text.Encoding.UTF8)

        msBytes = New MemoryStream()

        Using msBytes
            Zip.Compress(DirectCast(msBytes, Stream), uncompressed_data, Encoding)

            ' ToArray still works after the GZipStream has closed msBytes, since a MemoryStream
            ' keeps its buffer after Close.
            Return msBytes.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Simple compression of data, copied to a file or stream.
    ''' </summary>
    ''' <param name="data_stream">Stream to use for compressing the file.</param>
    ''' <param name="uncompressed_data">Data to be compressed</param>
    ''' <param name="Encoding">Encoding to be used (if using UTF-8, not needed or passed).</param>
    Public Shared Sub Compress(data_stream As Stream, uncompressed_data As String, Optional ByVal Encoding As Encoding = Nothing)
        Dim goOut As Boolean
        Dim bytFinalData() As Byte

        ' A Nothing stream or empty text writes nothing, not even a gzip header.
        goOut = (data_stream Is Nothing)

        If goOut Then Exit Sub

        If String.IsNullOrEmpty(uncompressed_data) Then Exit Sub

        Encoding = If(Encoding, System.Text.Encoding.UTF8)

        ' Decompress must be given the same encoding. Encoding.UTF8.GetBytes writes no byte-order
        ' mark.
        bytFinalData = Encoding.GetBytes(uncompressed_data)

        ' Without leaveOpen, disposing the GZipStream also closes data_stream. The caller cannot
        ' write to it afterwards.
        Using gzStream As GZipStream = New GZipStream(DirectCast(data_stream, Stream), CompressionMode.Compress)
            gzStream.Write(bytFinalData, 0, bytFinalData.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Compress raw data bytes
    ''' </summary>
    ''' <param name="uncompressed_data">Array of Bytes to compress</param>
    ''' <returns>Compressed data Array of Bytes</returns>
    Public Shared Function Compress(uncompressed_data As Byte()) As Byte()
        Using ms As MemoryStream = New MemoryStream()
            ' The using block must end before ms.ToArray. Disposing the GZipStream writes the
            ' final block and gzip footer.
            Using gzStream As GZipStream = New GZipStream(DirectCast(ms, Stream), CompressionLevel.Optimal)
                Dim ebw As ExtendedBinaryWriter

                ebw = New ExtendedBinaryWriter(gzStream)

                ebw.Write(uncompressed_data)
            End Using

            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Takes a simple array of compressed data (UTF-8 data encoded), and uncompresses it.
    ''' </summary>
    ''' <param name="compressed_data"></param>
    ''' <param name="Encoding">Encoding to be used (if using the default UTF8, no need to pass this parameter.</param>
    ''' <returns>UTF-8 data stream.</returns>
    Public Shared Function Decompress(compressed_data() As Byte, Optional ByVal Encoding As Encoding = Nothing) As String
        ' Null or empty input returns Nothing, matching what the string Compress returns for empty
        ' text.
        If (compressed_data Is Nothing) OrElse (compressed_data.Length = 0) Then Return Nothing

        Encoding = If(Encoding, System.Text.Encoding.UTF8)

        Using ms As MemoryStream = New MemoryStream(compressed_data)
            Return Zip.Decompress(DirectCast(ms, Stream), Encoding)
        End Using
    End Function

    ''' <summary>
    ''' Takes a simple stream of compressed UTF-8 data, and applies uncompression to it.
    ''' </summary>
    ''' <param name="data_stream">Stream of data on which to work.</param>
    ''' <param name="Encoding">Encoding to be used (if using UTF-8, no need to pass this parameter).</param>
    ''' <returns>UTF-8 Text data</returns>
    Public Shared Function Decompress(data_stream As Stream, Optional ByVal Encoding As Encoding = Nothing) As String
        Dim result As String

        If (data_stream Is Nothing) Then Return Nothing

        Encoding = If(Encoding, System.Text.Encoding.UTF8)

        ' Disposing this GZipStream also closes data_stream, so the caller's stream is closed on
        ' return.
        Using gzStream As GZipStream = New GZipStream(DirectCast(data_stream, Stream), CompressionMode.Decompress)

            ' If the data starts with a byte-order mark, StreamReader uses that encoding instead
            ' of the one passed.
            Using sr As StreamReader = New StreamReader(DirectCast(gzStream, Stream), Encoding)
                result = sr.ReadToEnd()
            End Using
        End Using

        Return result

    End Function

    ''' <summary>
    ''' Decompress raw data bytes
    ''' </summary>
    ''' <param name="compressed">Array of Bytes containing compressed binary data</param>
    ''' <returns>Uncompressed data Array of Bytes</returns>
    Public Shared Function Decompress(compressed As Byte()) As Byte()
        Dim goOut As Boolean

        ' This overload has no null check: the MemoryStream constructor throws on a Nothing array.
        Using ms As MemoryStream = New MemoryStream(compressed)
            Using gzStream As GZipStream = New GZipStream(DirectCast(ms, Stream), CompressionMode.Decompress)
                Dim gzBuffer As Byte()
                gzBuffer = New Byte(4096) {}

                Using ms_out As MemoryStream = New MemoryStream()
                    Dim readCount As Integer = 0

                    Do
                        ' Read returns 0 only at the end of the gzip data. The whole output is
                        ' kept in memory before being returned.
                        readCount = gzStream.Read(gzBuffer, 0, 4096)
                        If (readCount > 0) Then ms_out.Write(gzBuffer, 0, readCount)

                        goOut = (readCount > 0)
                    Loop While goOut

                    Return ms_out.ToArray()
                End Using
            End Using
        End Using
    End Function
End Class
End Namespace
