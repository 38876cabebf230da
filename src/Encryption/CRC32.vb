Imports ZaltaLor.Common.String
Imports System.IO

Namespace Encryption
    '	Provides CRC32 checksum calculation.
    Public Class CRC32

#Region " Members "
        '	Provides the default encoding to be used to
        ' convert a string to bytes for crc32 hash calculations.
        Public Property DefaultEncoding As System.Text.Encoding
#End Region

#Region " Constructors "
        ''' <summary>
        ''' Builds the lookup table of the reflected CRC-32 polynomial (&amp;HEDB88320); text is read
        ''' as UTF-8 unless DefaultEncoding is changed.
        ''' </summary>
        Public Sub New()
            DefaultEncoding = System.Text.Encoding.UTF8
            table = New Integer(255) {}
            For i As Integer = 0 To 255
                Dim crc As Integer = i
                For bit As Integer = 1 To 8
                    If (crc And 1) = 1 Then
                        crc = ((crc And &HFFFFFFFE) \ 2 And &H7FFFFFFF) Xor &HEDB88320
                    Else
                        crc = (crc And &HFFFFFFFE) \ 2 And &H7FFFFFFF
                    End If
                Next
                table(i) = crc
            Next
        End Sub
#End Region
#Region " Methods "
        '	Calculates the CRC32 checksum of a stream.
        Public Function Calculate(ByRef s As Stream, begin As Long, length As Long) As Integer
            '	Saves the stream position.
            Dim position = s.Position
            '	Calculates the end of the part to calculate.
            Dim end_ = begin + length
            ' &HFFFFFFFF is -1 as an Integer, so every bit is set at the start. The Not at the end
            ' inverts the register again.
            Dim result As Integer = &HFFFFFFFF
            s.Position = begin
            '	BufferedStream is much faster for this task.
            Dim s1 = New BufferedStream(s)
            For i As Long = begin To end_ - 1
                ' Past the end of the stream ReadByte returns -1 and ToByte throws
                ' OverflowException, so begin + length must not exceed the stream length.
                Dim readed As Byte = System.Convert.ToByte(s1.ReadByte)
                Dim index = result And &HFF Xor readed
                ' Clearing the low byte first makes the division exact, so this acts as an
                ' unsigned shift right by 8, and the mask drops the sign bits. Example: &HFFFFFFFF
                ' -> &HFFFFFF00 -> \ &H100 = -1 -> And &HFFFFFF = &H00FFFFFF.
                result = (result And &HFFFFFF00) \ &H100 And &HFFFFFF
                result = result Xor table(index)
            Next
            '	Restores the stream position.
            s.Position = position
            Return Not result
        End Function
        '	Calculates the CRC32 checksum of a stream.
        Public Function Calculate(ByRef s As Stream) As Integer
            ' Covers the whole stream from 0, whatever the current position is.
            Return Calculate(s, 0, s.Length)
        End Function
        '	Computes the checksum of a string.
        '	We use the DefaultEncoding to convert the string to a byte array.
        Public Function Calculate(s As String) As Integer
            ' The same text gives different checksums under different encodings.
            Return Calculate(s, DefaultEncoding)
        End Function
        '	Computes the checksum of a string.
        Public Function Calculate(s As String, e As System.Text.Encoding) As Integer
            '	Converts the string to bytes.
            '	Calculates the checksum of the bytes array.
            Dim b As Byte() = e.GetBytes(s)
            Return Calculate(b)
        End Function
        '	Computes the checksum of a byte array.
        Function Calculate(ByVal b As Byte()) As Integer
            Dim crc As Integer = &HFFFFFFFF
            For i As Integer = 0 To (b.Length - 1)
                Dim index = crc And &HFF Xor b(i)
                crc = (crc And &HFFFFFF00) \ &H100 And &HFFFFFF
                crc = crc Xor table(index)
            Next
            ' Empty input skips the loop and returns Not &HFFFFFFFF, which is 0.
            Return Not crc
        End Function
        '	Formats the crc32 checksum as displayed in proper tools.
        Public Shared Function Format(value As Integer) As String
            '	Converts the value to base32.
            Dim base32 = Convert.ToBase32String(value, False)
            '	Gets the 3 first bytes.
            Dim first = base32.Substring(0, 3)
            '	Gets the following bytes, cut the last crap.
            Dim second = base32.Substring(2, base32.Length - 3)
            '	Combines both values and returns the result.
            Return String.Format("{0}-{1}", first, second)
        End Function
#End Region

#Region " Attributes "
        Private table As Integer()
#End Region
    End Class
End Namespace
