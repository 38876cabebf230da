' Wraps the framework Base64 conversions and adds a Base32 codec whose alphabet comes from a
' resource string, plus UTF-8 and ASCII byte conversions and lenient number parsing. Encoding
' packs up to five bytes into 40 bits of a Long and emits eight five-bit characters per group,
' then trims the unused tail. Decoding reverses this and cuts the byte list back to what the
' character count can carry. The Integer overloads go through BitConverter in the platform's byte
' order, so both ends must share that order.
Namespace Common.String

    Public NotInheritable Class Convert

        Private Const BASE32_MAP As String = "ABCDEFGHJKLMNPQRSTUVWXYZ01234567"
        Private Const PADDING As Char = "="c

        ''' <summary>
        ''' Private, so the class can't be instantiated and only its shared functions are used.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function ToBase64String(ByVal data As Byte()) As String
            Return System.Convert.ToBase64String(data)
        End Function

        Public Shared Function ToBase64String(ByVal data As Byte(), ByVal options As Base64FormattingOptions) As String
            Return System.Convert.ToBase64String(data, options)
        End Function

        Public Shared Function FromBase64String(ByVal data As String) As Byte()
            Return System.Convert.FromBase64String(data)
        End Function

#Region "Helpers"

#Region "Public Methods"

        Public Shared Function ToBase32String(ByVal data As Integer, Optional ByVal IncludePadding As Boolean = False) As String
            Return ToBase32String(System.BitConverter.GetBytes(data), IncludePadding)
        End Function

        Public Shared Function ToBase32String(ByVal data As Byte(), Optional ByVal IncludePadding As Boolean = False) As String


            Dim ChuckedBuffer As New List(Of Long)
            Dim RVal As String
            Dim Pos As Integer = 0

            While Pos < data.Length
                Dim TmpVal As Long = 0
                Dim z As Integer = 0

                While Pos < data.Length And z < 5
                    TmpVal <<= 8
                    TmpVal += data(Pos)
                    Pos += 1
                    z += 1
                End While

                ' A short last group is shifted left so its bytes sit at the top of the 40 bits,
                ' the same layout as a full group.
                TmpVal <<= 8 * (5 - z)
                ChuckedBuffer.Add(TmpVal)
            End While

            RVal = String.Empty

            For Each d As Long In ChuckedBuffer
                For i As Integer = 0 To 7
                    Dim Index As Integer = CInt((d >> ((7 - i) * 5)) And &H1FL)
                    RVal &= My.Resources.STR_RFC4648_Base32Map.Chars(Index)
                Next
            Next

            ' Keeps only the characters that carry data. For 4 input bytes, 4 Mod 5 is 4 and 32/5
            ' is 6.4, rounded up to 7, so 1 of the last 8 characters is cut and padding adds one
            ' "=". A length divisible by 5 gives 0, which is turned into 8 so nothing is cut.
            ' Empty input yields an empty string.
            Dim PaddingLength As Integer = CInt(System.Math.Ceiling(((data.Length Mod 5) * 8) / 5))
            Dim PaddIsZero As Boolean = (PaddingLength = 0)

            If PaddIsZero Then PaddingLength = 8

            RVal = RVal.Substring(0, RVal.Length - (8 - PaddingLength))
            If IncludePadding Then RVal &= New String(PADDING, 8 - PaddingLength)
            Return RVal
        End Function

        Public Shared Function FromBase32StringToInteger(ByVal data As String) As Integer
            ' BitConverter.ToInt32 needs at least four bytes. Strings under seven characters
            ' decode to fewer bytes and throw.
            Return System.BitConverter.ToInt32(FromBase32StringToByte(data), 0)
        End Function

        Public Shared Function FromBase32StringToByte(ByVal data As String) As Byte()


            Dim RVal As List(Of Byte)
            Dim WorkBuffer As List(Of Long)

            RVal = New List(Of Byte)
            WorkBuffer = New List(Of Long)
            ' Every trailing "=" is removed, so padded and unpadded strings decode the same.
            data = data.TrimEnd(PADDING) '//cleanup attached padding combos

            Dim Index As Integer = 0

            While Index < data.Length
                Dim Tmp As Long = 0
                Dim z As Integer = 0

                '//read in the next 8 characters
                While Index < data.Length And z < 8
                    Tmp <<= 5
                    ' Characters are looked up case-sensitively in the resource alphabet, and any
                    ' character not in it throws FormatException.
                    Dim CharIndex As Integer = My.Resources.STR_RFC4648_Base32Map.IndexOf(data.Chars(Index))
                    If CharIndex < 0 Then Throw New System.FormatException("Invalid Base32 character.")
                    Tmp = Tmp Or CharIndex
                    Index += 1
                    z += 1
                End While

                Tmp <<= 5 * (8 - z)
                WorkBuffer.Add(Tmp)
            End While

            For Each d As Long In WorkBuffer
                For i As Integer = 0 To 4
                    RVal.Add(CByte((d >> ((4 - i) * 8)) And &HFF))
                Next
            Next

            ' Keeps floor(chars × 5 / 8) bytes and drops the rest, which came from the zero fill.
            ' Seven characters give 35/8 = 4.375, so 4 of the 5 bytes produced are kept.
            Dim PaddCount As Integer = CInt(System.Math.Floor(data.Length * 5 / 8))
            Dim ByteRemCount As Integer = RVal.Count - PaddCount
            RVal.RemoveRange(RVal.Count - ByteRemCount, ByteRemCount)
            Return RVal.ToArray

        End Function

#End Region

#Region "Static Helper function"

        Public Shared Function StringToBytes(ByVal value As String) As Byte()
            Dim uni As New Text.UTF8Encoding()
            Return uni.GetBytes(value)
        End Function

        ''' <summary>
        ''' Characters outside ASCII are replaced with "?", so non-ASCII text does not round-trip.
        ''' </summary>
        Public Shared Function AsciiStringToBytes(ByVal value As String) As Byte()
            Dim enc As New Text.ASCIIEncoding
            Return enc.GetBytes(value)
        End Function

        Public Shared Function BytesToString(ByVal data As Byte()) As String
            Dim uni As New Text.UTF8Encoding()
            Return uni.GetString(data)
        End Function

        Public Shared Function BytesToAsciiString(ByVal data As Byte()) As String
            Dim enc As New Text.ASCIIEncoding
            Return enc.GetString(data)
        End Function
#End Region

        Public Shared Function ExtractNumber(ByVal value As String, ByVal default_value As Double) As Double


            Dim d As Double
            ' Parsing uses the current culture, so the accepted decimal separator depends on the
            ' machine's settings.
            Dim bResult As Boolean = Double.TryParse(value, d)
            If bResult Then Return d
            Return default_value

        End Function

        Public Shared Function ExtractNumber(ByVal value As String, ByVal default_value As Integer) As Integer
            Dim d As Integer
            If Not Integer.TryParse(value, d) Then
                d = default_value
            End If
            Return d
        End Function


#End Region

    End Class

End Namespace
