Imports System.Security.Cryptography
Imports ZaltaLor.Encryption
Imports ZaltaLor.Licensing.Interfaces.Dongle
Imports StringConvert = ZaltaLor.Common.String.Convert

Namespace Licensing.Entities.Dongle

    ''' <summary>   Class DongleLicense. </summary>
    Public Class DongleLicense

#Region " Block Delimiters "

        Private Const BLOCK_DONGLE_BEGIN As String = "---Begin Dongle Block---"
        Private Const BLOCK_DONGLE_END As String = "---End Dongle Block---"
        Private Const BLOCK_SIGNATURE_BEGIN As String = "---Begin Signature Block---"
        Private Const BLOCK_SIGNATURE_END As String = "---End Signature Block---"
        Private Const BLOCK_LICENSE_BEGIN As String = "---Begin License Block---"
        Private Const BLOCK_LICENSE_END As String = "---End License Block---"
        Private Const DONGLE_SERIAL_NUMBER_FIELD As String = "Dongle Serial Number:"

#End Region

#Region " General Properties "

        ''' <summary>   Gets or sets the raw license text. </summary>
        ''' <value> The raw license text. </value>
        Public Property RawLicense As String

#End Region

#Region " User Information Properties "

        ''' <summary>   Gets or sets the user information. </summary>
        ''' <value> The user information. </value>
        Public Property UserInformation As UserLicenseInformation

#End Region

#Region " Dongle State Properties "

        ''' <summary>   Gets or sets the state of the key. </summary>
        ''' <value> The state of the key. </value>
        Public Property KeyState As IKeyState

#End Region

#Region " ToString Implementation "

        ''' <summary>   Converts this object to its string representation. </summary>
        ''' <returns>   A string that represents this object. </returns>
        Public Overrides Function ToString() As String
            Dim licenseText As String
            ' Recomputed here so the user block always carries a checksum matching its current
            ' fields; this changes UserInformation as a side effect.
            Me.UserInformation.CheckSum = Me.UserInformation.CalculateChecksum()
            Dim userBlock As String = Me.UserInformation.ToString()
            Dim dongleBlock As String = Me.KeyState.ToString()
            Dim serialNumber = Me.KeyState.SerialNumber
            ' The dongle block is AES-256 encrypted with the serial number's text as the key, so
            ' the same serial is needed to decrypt it.
            Dim encryptedBlock As String = EncryptBlock(dongleBlock, serialNumber.ToString(), BLOCK_DONGLE_BEGIN, BLOCK_DONGLE_END)

            ' User block, one newline, then the encrypted block; this exact text is what the
            ' signing overload hashes.
            licenseText = String.Format("{1}{0}{2}",
                                        userBlock,
                                        System.Environment.NewLine,
                                        encryptedBlock)
            Return licenseText
        End Function

        ''' <summary>   Converts this object to its string representation with a private key. </summary>
        ''' <param name="private_key">  The private key. It will be used to generate the hash of the
        ''' license. </param>
        ''' <returns>   A string that represents this object. </returns>
        Public Overloads Function ToString(ByVal private_key As RSAHelper) As String
            Dim licenseText As String
            ' The steps up to licenseBlock must stay identical to ToString() so the signed text
            ' matches the unsigned output.
            Me.UserInformation.CheckSum = Me.UserInformation.CalculateChecksum()
            Dim userBlock As String = Me.UserInformation.ToString()
            Dim dongleBlock As String = Me.KeyState.ToString()
            Dim serialNumber = Me.KeyState.SerialNumber
            Dim encryptedBlock As String = EncryptBlock(dongleBlock, serialNumber.ToString(), BLOCK_DONGLE_BEGIN, BLOCK_DONGLE_END)

            Dim licenseBlock As String = String.Format("{1}{0}{2}",
                                                      userBlock,
                                                      System.Environment.NewLine,
                                                      encryptedBlock)

            ' The signature covers the bytes of licenseBlock only, not the markers or blank lines
            ' added below; a verifier must hash the exact same text, newlines included.
            Dim byte_hash() As Byte
            Using sha As New SHA256Managed
                Dim byte_license() As Byte = StringConvert.StringToBytes(licenseBlock)
                byte_hash = sha.ComputeHash(byte_license)
            End Using
            Dim signature() As Byte = private_key.SignHash(byte_hash, RSAHelper.HashAlgorithms.SHA256)
            Dim sigBlock As New System.Text.StringBuilder
            ' Blank lines pad each section; the extract routines trim, so the padding is not part
            ' of the recovered text.
            sigBlock.AppendLine(BLOCK_LICENSE_BEGIN)
            sigBlock.AppendLine()
            sigBlock.AppendLine(licenseBlock)
            sigBlock.AppendLine()
            sigBlock.AppendLine(BLOCK_SIGNATURE_BEGIN)
            sigBlock.AppendLine()
            ' Base64 with line breaks splits the signature into 76-character lines, so readers
            ' must accept embedded newlines.
            sigBlock.AppendLine(StringConvert.ToBase64String(signature, Base64FormattingOptions.InsertLineBreaks))
            sigBlock.AppendLine()
            sigBlock.AppendLine(BLOCK_SIGNATURE_END)
            sigBlock.AppendLine()
            sigBlock.AppendLine(BLOCK_LICENSE_END)
            licenseText = sigBlock.ToString()

            Return licenseText
        End Function

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>   Encrypts a block of the license. </summary>
        ''' <param name="toEncrypt">    The information to encrypt. </param>
        ''' <param name="fromKey">      The key from which to encrypt the information. </param>
        ''' <param name="startToken">   The start token for the block. </param>
        ''' <param name="endToken">     The end token for the block. </param>
        ''' <returns>   The encrypted block to use in the license file. </returns>
        '''---------------------------------------------------------------------------------------------------
        Private Function EncryptBlock(toEncrypt As String, fromKey As String, startToken As String, endToken As String) As String

            Dim encryptedBlock As String

            Dim plainBytes() As Byte = StringConvert.StringToBytes(toEncrypt)
            Dim encryptedBytes() As Byte = EncryptionHelper.EncryptAES256(plainBytes, fromKey)
            ' Line-broken Base64 keeps the block readable; the surrounding blank lines are removed
            ' again by the trim in ExtractBlock.
            Dim encryptedText As String = StringConvert.ToBase64String(encryptedBytes, Base64FormattingOptions.InsertLineBreaks)

            Dim block As New System.Text.StringBuilder
            block.AppendLine(startToken).AppendLine()
            block.AppendLine(encryptedText).AppendLine()
            block.Append(endToken)

            encryptedBlock = block.ToString()

            Return encryptedBlock

        End Function

#End Region

#Region " Extract Subroutines "

        ''' <summary>   Extract the user information from a string. </summary>
        ''' <param name="text">         The text containing the user information. </param>
        ''' <returns>   The user information extracted from the text, null if the text is empty. </returns>
        Private Function ExtractUserInformation(ByVal text As String) As UserLicenseInformation

            If String.IsNullOrEmpty(text) Then
                Return Nothing
            Else
                Dim userInformation As New UserLicenseInformation(text)
                Return userInformation
            End If

        End Function

        ''' <summary>   Extract an encrypted block from text. </summary>
        ''' <param name="text">         The text containing the encrypted block. </param>
        ''' <returns>   The extracted block, string.empty if the text is empty. </returns>
        Private Function ExtractEncryptedBlock(ByVal text As String) As String
            Return ExtractBlock(text, BLOCK_DONGLE_BEGIN, BLOCK_DONGLE_END)
        End Function

        ''' <summary>   Extract the signature block from text. </summary>
        ''' <param name="text">         The text containing the signature block. </param>
        ''' <returns>   The extracted block, string.empty if the text is empty. </returns>
        Private Function ExtractSignatureBlock(ByVal text As String) As String
            Return ExtractBlock(text, BLOCK_SIGNATURE_BEGIN, BLOCK_SIGNATURE_END)
        End Function

        ''' <summary>   Extract a block from text. </summary>
        ''' <param name="text">         The text containing the block. </param>
        ''' <param name="startToken">   The start token for the block. </param>
        ''' <param name="endToken">     The end token for the block. </param>
        ''' <returns>   The extracted block, string.empty if the text is empty. </returns>
        Private Function ExtractBlock(ByVal text As String, ByVal startToken As String, ByVal endToken As String) As String

            Dim extractedBlock As String
            ' Empty or null text yields an empty string instead of an exception.
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim posStart As Integer = text.IndexOf(startToken)
            If posStart = -1 Then Throw New ArgumentException("startToken provided does not exist in the text provided.")
            ' The end token is searched from the start of the text, so the result lies between the
            ' first start token and the first end token found.
            Dim posEnd As Integer = text.IndexOf(endToken)
            If posEnd = -1 Then Throw New ArgumentException("endToken provided does not exist in the text provided.")
            Dim posWriteableAreaStart = posStart + startToken.Length

            ' Trimmed to drop the blank lines written after the start token and before the end
            ' token.
            extractedBlock = text.Substring(posWriteableAreaStart, posEnd - posWriteableAreaStart).Trim()

            Return extractedBlock

        End Function

#End Region

#Region " Retrieve Writeable Block Subroutines "

        ''' <summary>   Retrieve the data block that precedes the signature from text. </summary>
        ''' <param name="text">         The text containing the writeable area. </param>
        ''' <returns>   The content of the sub section, empty string if the text is empty. </returns>
        Private Function DataBlock(ByVal text As String) As String
            Dim writeableArea As String
            ' Empty or null text yields an empty string; text without a signature marker throws.
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim posEndSerial = text.IndexOf(BLOCK_SIGNATURE_BEGIN)
            If posEndSerial = -1 Then Throw New ArgumentException("endToken provided does not exist in the text provided.")
            ' Everything before the first signature marker, trimmed, so the blank line written
            ' before the marker is removed.
            writeableArea = text.Substring(0, posEndSerial).Trim

            Return writeableArea
        End Function

#End Region

#Region " ReadLicense Implementation "

        ''' <summary>   Reads the dongle state out the license. </summary>
        ''' <param name="text">         The text. </param>
        ''' <returns>   The dongle state. </returns>
        Private Function ReadLicense(ByVal text As String) As KeyState
            Dim lines As String()
            Dim readingKey As KeyState = Nothing

            If String.IsNullOrEmpty(text) Then
                Return Nothing
            Else
                ' Splitting on each newline character with empty entries removed accepts CR LF,
                ' lone CR or lone LF line endings.
                lines = text.Split(System.Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                Dim strSerialStart As String = "Serial Number:"
                Dim strPresentStart As String = "IsDonglePresent:"
                Dim strSystemDateStart As String = "System Date:"
                Dim strExpirationStart As String = "Expiry Date:"
                Dim strCustomerNoStart As String = "Custom Serial Number:"
                Dim strTypeStart As String = "Dongle Type:"
                Dim strRegistersStart As String = "Register Values:"
                Dim strCustomerNo As String = ""
                Dim strSerial As String = ""

                ' Fields with missing or unparseable values keep the defaults of a new KeyState.
                readingKey = New KeyState

                For Each strLine As String In lines

                    Dim line As String = strLine.Trim()

                    ' Prefixes are matched case-insensitively in this order; the first matching
                    ' prefix wins for a line.
                    If line.StartsWith(strSerialStart, StringComparison.OrdinalIgnoreCase) Then
                        Dim serialNumberDataStartPos As Integer = strSerialStart.Length
                        strSerial = line.Substring(serialNumberDataStartPos, line.Length - serialNumberDataStartPos).Trim()

                        Dim serialNumberData As UInt16 = 0
                        ' Values outside 0 to 65535 fail to parse and leave the serial unset.
                        If UInt16.TryParse(strSerial, serialNumberData) Then
                            readingKey.SerialNumber = serialNumberData
                        End If

                    ElseIf line.StartsWith(strPresentStart, StringComparison.OrdinalIgnoreCase) Then

                        Dim sstart = strPresentStart.Length
                        Dim sData = line.Substring(sstart, line.Length - sstart).Trim()
                        Dim privState = False

                        If Boolean.TryParse(sData, privState) Then
                            readingKey.IsDonglePresent = privState
                        End If

                    ElseIf line.StartsWith(strSystemDateStart, StringComparison.OrdinalIgnoreCase) Then

                        Dim sstart = strSystemDateStart.Length
                        Dim sData = line.Substring(sstart, line.Length - sstart).Trim()

                        Dim systemDate As Date = Date.MinValue

                        ' Dates are day first with four-digit years in invariant culture; any
                        ' other layout is ignored.
                        If Date.TryParseExact(sData, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, systemDate) Then
                            readingKey.SystemDate = systemDate
                        End If

                    ElseIf line.StartsWith(strExpirationStart, StringComparison.OrdinalIgnoreCase) Then

                        Dim sstart = strExpirationStart.Length
                        Dim sData = line.Substring(sstart, line.Length - sstart).Trim()

                        Dim expirationDate As Date = Date.MinValue

                        If Date.TryParseExact(sData, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, expirationDate) Then
                            readingKey.ExpiryDate = expirationDate
                        End If

                    ElseIf line.StartsWith(strCustomerNoStart, StringComparison.OrdinalIgnoreCase) Then
                        Dim sCnstart As Integer = strCustomerNoStart.Length
                        strCustomerNo = line.Substring(sCnstart, line.Length - sCnstart).Trim()

                        Dim eCustNo As UInt64 = 0

                        If UInt64.TryParse(strCustomerNo, eCustNo) Then
                            readingKey.CustomSerialNumber = eCustNo
                        End If

                    ElseIf line.StartsWith(strTypeStart, StringComparison.OrdinalIgnoreCase) Then

                        Dim sstart As Integer = strTypeStart.Length
                        Dim sData = line.Substring(sstart, line.Length - sstart).Trim()
                        ' Names compare case-insensitively; "Hardware Lock" maps to Fortress and
                        ' any unknown name to Undefined.
                        Dim isKL3 = String.Compare(sData, "Keylok 3", True) = 0

                        If isKL3 Then
                            readingKey.CurrentDongleType = ZaltaLor.Licensing.Entities.Dongle.KeyState.DongleType.Keylok3
                        ElseIf String.Compare(sData, "Keylok 2", True) = 0 Then
                            readingKey.CurrentDongleType = ZaltaLor.Licensing.Entities.Dongle.KeyState.DongleType.Keylok2
                        ElseIf String.Compare(sData, "Hardware Lock", True) = 0 Then
                            readingKey.CurrentDongleType = ZaltaLor.Licensing.Entities.Dongle.KeyState.DongleType.Fortress
                        Else
                            readingKey.CurrentDongleType = ZaltaLor.Licensing.Entities.Dongle.KeyState.DongleType.Undefined
                        End If

                    ElseIf line.StartsWith(strRegistersStart, StringComparison.OrdinalIgnoreCase) Then
                        Dim regsStart As Integer = strRegistersStart.Length
                        Dim regs As String = line.Substring(regsStart, line.Length - regsStart).Trim()

                        ' The dictionary is created only when a register line is seen, so it may
                        ' stay Nothing when none exist.
                        If readingKey.RegisterBlocks Is Nothing Then
                            readingKey.RegisterBlocks = New Dictionary(Of Integer, UInt16)
                        End If

                        Dim parts = regs.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        ' A register line needs exactly position;value after empty parts are
                        ' dropped, so "3;1200" sets position 3 to 1200 and "3;;1200" is read the
                        ' same way.
                        If parts.Count = 2 Then

                            Dim pos As Integer = -1
                            Dim reg As UInt16 = 0

                            If Integer.TryParse(parts(0), pos) AndAlso UInt16.TryParse(parts(1), reg) Then
                                ' A repeated position keeps the value from the later line.
                                If readingKey.RegisterBlocks.ContainsKey(pos) Then
                                    readingKey.RegisterBlocks(pos) = reg
                                Else
                                    readingKey.RegisterBlocks.Add(pos, reg)
                                End If
                            End If

                        End If

                    End If

                Next

            End If

            Return readingKey
        End Function

        ''' <summary>   Extract all the license blocks found in a string. </summary>
        ''' <param name="block">    The string containing zero or more license blocks. </param>
        ''' <returns>   A dictionary matching the serial numbers of the dongle to a license block. </returns>
        Public Shared Function ExtractLicenses(block As String) As Dictionary(Of UInt16, String)
            Dim licenses As New Dictionary(Of UInt16, String)
            Dim endMatch As Integer = 0

            Dim startMatch As Integer = 0
            Dim readingBlocks = True

            Do While readingBlocks

                ' Markers are matched case-insensitively; each search restarts at the previous end
                ' marker, so blocks are read in order without overlap.
                startMatch = block.IndexOf(BLOCK_LICENSE_BEGIN, endMatch, StringComparison.InvariantCultureIgnoreCase)
                If startMatch = -1 Then Exit Do

                endMatch = block.IndexOf(BLOCK_LICENSE_END, startMatch, StringComparison.InvariantCultureIgnoreCase)
                ' An unterminated final block stops the scan and is not included.
                If endMatch = -1 Then Exit Do

                If startMatch > -1 AndAlso endMatch > -1 Then
                    Dim st = startMatch + BLOCK_LICENSE_BEGIN.Length
                    Dim en = endMatch
                    Dim strBlock As String = block.Substring(st, en - st).Trim()

                    ' This lookup is case-sensitive, unlike the marker search; blocks without the
                    ' field are skipped.
                    Dim showDongle = strBlock.IndexOf(DONGLE_SERIAL_NUMBER_FIELD)
                    Dim hasSN = showDongle > -1

                    If hasSN Then

                        ' The serial must be followed by a newline inside the block; a serial on
                        ' the block's last line is not read.
                        Dim eol = strBlock.IndexOf(System.Environment.NewLine, showDongle)
                        If eol > -1 Then
                            Dim row = showDongle + DONGLE_SERIAL_NUMBER_FIELD.Length
                            Dim strDongleValue As String = strBlock.Substring(row, eol - row).Trim()

                            Dim dongleSN As UInt16
                            ' Serials outside the UInt16 range are skipped.
                            If UInt16.TryParse(strDongleValue, dongleSN) Then
                                ' When two blocks share a serial, the first one found is kept.
                                If Not licenses.ContainsKey(dongleSN) Then
                                    licenses.Add(dongleSN, strBlock)
                                End If
                            End If
                        End If

                    End If

                Else
                    readingBlocks = False
                End If

            Loop

            Return licenses
        End Function

#End Region

    End Class

End Namespace
