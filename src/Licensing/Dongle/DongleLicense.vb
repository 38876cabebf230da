' Builds and parses the text form of a dongle license: user information plus an AES-encrypted
' key-state block, optionally wrapped with a signature that RSAHelper makes over a SHA-256 hash.
' The ToString overloads refresh the user checksum, encrypt the key state using its own serial
' number, and merge both parts through a resource format string; the signed overload then frames
' that text and the signature between begin and end marker lines. The private Extract and Create
' helpers go the other way, cutting text out between those same markers and reading key-state
' lines into a KeyState. ExtractLicenses splits a text holding several licenses and keys each one
' by a filter ID.
Imports System.ComponentModel
Imports System.Text
Imports ZaltaLor.Common
Imports ZaltaLor.Common.String
Imports ZaltaLor.Encryption
Imports System.Security.Cryptography
Imports System.Globalization

Namespace Licensing.Dongle
''' <summary>
''' The LicenseProvider attribute names the provider that LicenseManager.Validate consults in the
''' shared constructor.
''' </summary>
<LicenseProvider(GetType(ProviderForNETLicensing))> _
   Public Class DongleLicense

#Region "CONSTRUCTION AND DESTRUCTION"

    ''' <summary>
    ''' Runs once, before the type is first used; if Validate throws, type initialization fails and
    ''' every later use of the class throws TypeInitializationException.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(DongleLicense))

    End Sub

#End Region

#Region "CONSTANTS AND FIELDS"

    ''' <summary>
    ''' Each section of the license text is framed by a marker pair; writers and readers find
    ''' sections by searching for these exact strings, so both sides must use the same constants.
    ''' </summary>
    Private Const k_FILE_DONGLE_DESCRIPTION = "---Begin Dongle Block---"
    Private Const k_FILE_DONGLE_TERMINATOR = "---End Dongle Block---"

    Private Const k_FILE_SIGNATURE_DESCRIPTION = "---Begin Signature Block---"
    Private Const k_FILE_SIGNATURE_TERMINATOR = "---End Signature Block---"

    Private Const k_FILE_PAIRING_DESCRIPTION = "---Begin License Block---"
    Private Const k_FILE_PAIRING_TERMINATOR = "---End License Block---"

    Private Const k_FILE_DONGLE_SERIAL_NUMBER = "Dongle Serial Number:"


#End Region

#Region "MEMBERS AND PROPERTIES"

    ''' <summary>
    ''' UserInformation and KeyState must both be set before either ToString overload is called,
    ''' since both overloads dereference them without a null check.
    ''' </summary>
    Public Property RawLicense As String
    Public Property UserInformation As UserLicenseInformation
    Public Property KeyState As KeyState

#End Region

#Region "METHODS"

    ''' <summary>
    ''' Produces the unsigned license text by passing the user text, a newline and the encrypted
    ''' dongle block to the LicenseFileDescr00 format as arguments 0, 1 and 2; the checksum is
    ''' recomputed first so the user text carries a fresh value rather than a stale one.
    ''' </summary>
    Public Overrides Function ToString() As String
        'INIT
        Dim dngl_data = String.Empty
        Dim let_data = String.Empty
        Dim raw_license As String

        'UPDATE CHECKSUM
        Me.UserInformation.CheckSum = Me.UserInformation.CalculateChecksum()

        'GET USER INFO
        let_data = Me.UserInformation.ToString()

        'GET KEY ASCII STATE
        dngl_data = MyClass.AppendSerialNumber(Me.KeyState.ToString(), Me.KeyState.SerialNumber.ToString(), k_FILE_DONGLE_DESCRIPTION, k_FILE_DONGLE_TERMINATOR)

        'LICENSE PARING
        raw_license = String.Format(My.Resources.LicenseFileDescr00, let_data, System.Environment.NewLine, dngl_data)

        Return raw_license
    End Function

    ''' <summary>
    ''' Builds the same text as ToString(), hashes it with SHA-256 and has a_private_key sign the
    ''' hash; the output nests the license text and a Base64 signature block inside the
    ''' license-block markers, the layout that ExtractLicenses and ExtractLicensingData later split
    ''' on.
    ''' </summary>
    Public Overloads Function ToString(ByVal a_private_key As RSAHelper) As String
        'UPDATE CHECKSUM
        Me.UserInformation.CheckSum = Me.UserInformation.CalculateChecksum()

        'GET USER INFO
        Dim lic_str = Me.UserInformation.ToString()

        'GET KEY STATE TEXT
        Dim key_state_str = Me.KeyState.ToString()
        ' The key state's own serial number is passed as the AES key material, so decrypting this
        ' block later requires knowing that serial number.
        Dim dngl_data = MyClass.AppendSerialNumber(key_state_str, Me.KeyState.SerialNumber.ToString(), k_FILE_DONGLE_DESCRIPTION, k_FILE_DONGLE_TERMINATOR)

        'LICENSE PARING
        Dim raw_license = String.Format(My.Resources.LicenseFileDescr00, lic_str, System.Environment.NewLine, dngl_data)

        'BYTES
        Dim file_content_bytes() As Byte

        ' The signature covers exactly the bytes StringToBytes yields for raw_license, so a
        ' verifier must reproduce the same text, line endings and byte conversion for the hash to
        ' match.
        Using hasher As SHA256Managed = New SHA256Managed()
            'GET BYTES TO SIGN
            Dim license_string_bytes() As Byte = ZaltaLor.Common.String.Convert.StringToBytes(raw_license)

            'CREATE SIGN
            file_content_bytes = hasher.ComputeHash(license_string_bytes)
        End Using

        'SIGN
        Dim sign = a_private_key.SignHash(file_content_bytes, RSAHelper.HashAlgorithms.SHA256)

        'CREATE DATA STR
        Dim builder = New StringBuilder()

        ' The blank lines around each section are harmless to readers, because ExtractBlock and
        ' ExtractLicenses trim whatever lies between the markers.
        builder.AppendLine(k_FILE_PAIRING_DESCRIPTION)
        builder.AppendLine()
        builder.AppendLine(raw_license)
        builder.AppendLine()
        builder.AppendLine(k_FILE_SIGNATURE_DESCRIPTION)
        builder.AppendLine()
        ' The Base64 signature may span several lines; ExtractSignature trims only its ends, so
        ' those inner line breaks reach the caller.
        builder.AppendLine(ZaltaLor.Common.String.Convert.ToBase64String(sign, Base64FormattingOptions.InsertLineBreaks))
        builder.AppendLine()
        builder.AppendLine(k_FILE_SIGNATURE_TERMINATOR)
        builder.AppendLine()
        ' The signature section sits inside the license markers, so the block text that
        ' ExtractLicenses returns includes it.
        builder.AppendLine(k_FILE_PAIRING_TERMINATOR)
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Encrypts the key-state text with AES-256 keyed by the serial-number string and frames the
    ''' Base64 ciphertext between the given descriptor and terminator, separated by blank lines; no
    ''' newline follows the terminator, so the caller's format string decides what comes after it.
    ''' </summary>
    Private Function AppendSerialNumber(ByVal a_bas64_crypt As String, ByVal a_serial_number As String, ByVal a_dngl_descr As String, ByVal a_dngl_term As String) As String
        'ENCRYPT WITH AES
        Dim crypt_str = String.Empty

        Dim file_content_bytes() As Byte = ZaltaLor.Common.String.Convert.StringToBytes(a_bas64_crypt)

        Dim bytes_aes = EncryptionHelper.EncryptAES256(file_content_bytes, a_serial_number)

        Dim aes_base64 = ZaltaLor.Common.String.Convert.ToBase64String(bytes_aes, Base64FormattingOptions.InsertLineBreaks)

        'INSERT TERMINATORS
        Dim content_list = New StringBuilder()
        content_list.AppendLine(a_dngl_descr).AppendLine()
        content_list.AppendLine(aes_base64).AppendLine()
        content_list.Append(a_dngl_term)

        crypt_str = content_list.ToString()
        Return crypt_str
    End Function

    ''' <summary>
    ''' Returns Nothing for a null or empty block instead of calling the UserLicenseInformation
    ''' constructor, so callers must check the result.
    ''' </summary>
    Private Function CreateUserLicenseInformation(ByVal a_license_block As String) As UserLicenseInformation
        'DESERIALIZE
        Dim lic_info As UserLicenseInformation = Nothing

        If (String.IsNullOrEmpty(a_license_block) = True) Then
            lic_info = Nothing
            Return Nothing
        End If

        lic_info = New UserLicenseInformation(a_license_block)

        Return lic_info
    End Function

    Private Function ExtractDongle(ByVal a_license_block As String) As String
        'EXTRACT BLOCK
        Return MyClass.ExtractBlock(a_license_block, k_FILE_DONGLE_DESCRIPTION, k_FILE_DONGLE_TERMINATOR)
    End Function

    ''' <summary>
    ''' Returns the trimmed text between the first a_starter and the first a_terminator; null or
    ''' empty input yields an empty string, and a missing marker throws ArgumentException. For
    ''' example, the 24-character dongle starter found at index 10 gives block_start 34, and a
    ''' terminator at 80 gives Substring(34, 46). If the terminator occurs before block_start, the
    ''' length is negative and Substring throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Function ExtractBlock(ByVal a_license_block As String, ByVal a_starter As String, ByVal a_terminator As String) As String
        'FIND DATA START
        Dim extracted_block = String.Empty
        Dim starter_pos As Integer
        Dim term_pos As Integer
        Dim block_start As Integer

        'CHECK LOGIC CONDITION
        If (String.IsNullOrEmpty(a_license_block) = True) Then
            Return extracted_block
        End If

        'GET THE START OF THE HEADER
        starter_pos = a_license_block.IndexOf(a_starter)

        'CHECK LOGIC (NO START)
        If (starter_pos = -1) Then
            Throw New ArgumentException("Block start not found in license block.")
        End If

        'GET THE END
        term_pos = a_license_block.IndexOf(a_terminator)

        'CHECK LOGIC (NO END)
        If (term_pos = -1) Then
            Throw New ArgumentException("Block end not found in license block.")
        End If

        'FIND DATA START
        block_start = starter_pos + a_starter.Length

        'EXTRACT
        extracted_block = a_license_block.Substring(block_start, term_pos - block_start).Trim()

        'DONE
        Return extracted_block
    End Function

    ''' <summary>
    ''' Returns the trimmed text before the first signature marker; for a block written by the
    ''' signed ToString, this is the license text that was hashed. Empty input gives an empty
    ''' string, and a block with no signature marker throws.
    ''' </summary>
    Private Function ExtractLicensingData(ByVal a_rawdata As String) As String
        'CHECK LOGIC CONDITIONS
        If (String.IsNullOrEmpty(a_rawdata) = True) Then
            Return String.Empty
        End If

        'EXTRACT BLOCK
        Dim end_pos_dngl = a_rawdata.IndexOf(k_FILE_SIGNATURE_DESCRIPTION)
        Dim str_usr = ""

        If (end_pos_dngl = -1) Then
            Throw New ArgumentException("No license information found in  license block.")
        End If

        str_usr = a_rawdata.Substring(0, end_pos_dngl).Trim()
        Return str_usr
    End Function

    Private Function ExtractSignature(ByVal a_license_block As String) As String
        'EXTRACT BLOCK
        Dim sign_block = MyClass.ExtractBlock(a_license_block, k_FILE_SIGNATURE_DESCRIPTION, k_FILE_SIGNATURE_TERMINATOR)

        Return sign_block
    End Function

    ''' <summary>
    ''' Reads key-state lines made of a property name followed by its value, matched by
    ''' case-insensitive prefix after trimming, so lines may come in any order and unknown lines are
    ''' ignored. A value that fails to parse leaves that property as it was, and a later duplicate
    ''' line overwrites an earlier one. Null or empty input returns Nothing.
    ''' </summary>
    Private Function CreateKeyState(ByVal a_license_block As String) As KeyState
        'GET KEY STATE DATA STRING FROM BLOCK
        'READ DATA
        Dim Key_state As KeyState = Nothing
        Dim data As String()
        Dim indx As Integer
        Dim line As String
        Dim clean_line As String

        'GET USER DATA
        If (String.IsNullOrEmpty(a_license_block) = True) Then
            Return Nothing
        End If

        'INIT
        data = a_license_block.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

        'EXTRACT DONGLE LICENSE
        Key_state = New KeyState()

        indx = 0

        ' The split treats each newline character on its own and drops empty entries, so CRLF and
        ' lone LF endings both give one entry per non-blank line.
        While (indx < data.Length)
            'GET CURRENT LINE
            line = data(indx)
            clean_line = line.Trim()

            'CHECK STATE
            If (clean_line.StartsWith(KeyState.kPROPERTY_SN, StringComparison.OrdinalIgnoreCase) = True) Then
                Dim key = KeyState.kPROPERTY_SN
                Dim header_idx = key.Length
                Dim sn_string = clean_line.Substring(header_idx, clean_line.Length - header_idx).Trim()
                Dim serial_number As UInt16 = 0

                ' Non-numeric text or a value outside 0 to 65535 fails TryParse, and the serial
                ' number keeps its previous value.
                If (UInt16.TryParse(sn_string, serial_number) = True) Then
                    Key_state.SerialNumber = serial_number
                End If

            ElseIf (clean_line.StartsWith(KeyState.kPROPERTY_DonglePresence, StringComparison.OrdinalIgnoreCase) = True) Then
                Dim key = KeyState.kPROPERTY_DonglePresence
                Dim header_idx = key.Length
                Dim state_string = clean_line.Substring(header_idx, clean_line.Length - header_idx).Trim()
                Dim state As Boolean = False

                If (Boolean.TryParse(state_string, state) = True) Then
                    Key_state.IsDonglePresent = state

                End If

            ElseIf (clean_line.StartsWith(KeyState.kPROPERTY_SystemDate, StringComparison.OrdinalIgnoreCase) = True) Then
                Dim key = KeyState.kPROPERTY_SystemDate
                Dim header_idx = key.Length
                Dim date_string = clean_line.Substring(header_idx, clean_line.Length - header_idx).Trim()
                Dim dt_tmp = Date.MinValue

                ' The date must match kKeyStateSystemClockDateFormat exactly under the invariant
                ' culture; AdjustToUniversal converts a value that carries an offset or zone to
                ' UTC, and a mismatch leaves SystemDate unchanged.
                If (DateTime.TryParseExact(date_string, KeyState.kKeyStateSystemClockDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dt_tmp) = True) Then
                    Key_state.SystemDate = dt_tmp

                End If

            ElseIf (clean_line.StartsWith(KeyState.kPROPERTY_ExpiryDate, StringComparison.OrdinalIgnoreCase) = True) Then
                Dim key = KeyState.kPROPERTY_ExpiryDate
                Dim header_idx = key.Length
                Dim date_string = clean_line.Substring(header_idx, clean_line.Length - header_idx).Trim()
                Dim dt_tmp = Date.MinValue

                ' Parsed with the same format and rules as the system date.
                If (DateTime.TryParseExact(date_string, KeyState.kKeyStateSystemClockDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dt_tmp) = True) Then
                    Key_state.ExpiryDate = dt_tmp

                End If

            ElseIf (clean_line.StartsWith(KeyState.kPROPERTY_CustomSerialNumber, StringComparison.OrdinalIgnoreCase) = True) Then
                'Custom Serial Number Field from keystate string will be extracted.
                Dim key = KeyState.kPROPERTY_CustomSerialNumber
                Dim header_idx = key.Length
                Dim date_string = clean_line.Substring(header_idx, clean_line.Length - header_idx).Trim()

                Dim customSerialNumberValue As UInt64 = 0
                ' Accepts the full UInt64 range; negative or overflowing text is ignored.
                If (UInt64.TryParse(date_string, customSerialNumberValue) = True) Then
                    Key_state.CustomSerialNumber = customSerialNumberValue
                End If

            ElseIf (clean_line.StartsWith(KeyState.kPROPERTY_DongleType, StringComparison.OrdinalIgnoreCase) = True) Then
                Dim key = KeyState.kPROPERTY_DongleType
                Dim header_idx = key.Length
                Dim type_string = clean_line.Substring(header_idx, clean_line.Length - header_idx).Trim()

                ' With ignoreCase True the type name is matched without regard to case; any
                ' unrecognised name, including an empty one, sets Undefined instead of keeping the
                ' previous type.
                If (String.Compare(type_string, KeyState.kPROPERTY_DongleType_KeyLok3, True) = 0) Then
                    Key_state.CurrentDongleType = KeyState.DongleType.Keylok3

                ElseIf (String.Compare(type_string, KeyState.kPROPERTY_DongleType_KeyLok2, True) = 0) Then
                    Key_state.CurrentDongleType = KeyState.DongleType.Keylok2

                ElseIf (String.Compare(type_string, KeyState.kPROPERTY_DongleType_Fortress, True) = 0) Then
                    Key_state.CurrentDongleType = KeyState.DongleType.Fortress
                Else
                    Key_state.CurrentDongleType = KeyState.DongleType.Undefined

                End If

            ElseIf (clean_line.StartsWith(KeyState.kPROPERTY_REGISTER_BLOCKS, StringComparison.OrdinalIgnoreCase) = True) Then
                'GET REGISTER BLOCK
                Dim key = KeyState.kPROPERTY_REGISTER_BLOCKS
                Dim header_idx = key.Length
                Dim sn_string = clean_line.Substring(header_idx, clean_line.Length - header_idx).Trim()

                ' The dictionary is created on the first register line, so RegisterBlocks stays as
                ' the new KeyState left it when no such line exists.
                If (Key_state.RegisterBlocks Is Nothing) Then
                    Key_state.RegisterBlocks = New Dictionary(Of Integer, UInt16)()
                End If

                ' The value must split into exactly two parts, a block ID and a 16-bit value; for
                ' example, parts "3" and "1200" store RegisterBlocks(3) = 1200, while "3" and
                ' "70000" are dropped because 70000 exceeds UInt16.
                Dim array = sn_string.Split(KeyState.kPROPERTY_SPLITTERS.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

                If (array.Count = 2) Then
                    Dim block_id_str = -1

                    If (Integer.TryParse(array(0), block_id_str) = True) Then
                        Dim value As UInt16 = 0

                        If (UInt16.TryParse(array(1), value) = True) Then
                            If (Key_state.RegisterBlocks.ContainsKey(block_id_str) = True) Then
                                Key_state.RegisterBlocks(block_id_str) = value
                            Else
                                Key_state.RegisterBlocks.Add(block_id_str, value)
                            End If
                        End If
                    End If
                End If

            End If

            indx += 1
        End While

        Return Key_state
    End Function


#End Region

    ''' <summary>
    ''' Scans a text holding any number of license blocks and returns each block's inner text keyed
    ''' by the UInt16 filter ID after the LicFilterId label. block must not be Nothing. Marker
    ''' search ignores case, and each pass resumes at the previous terminator, so blocks are read in
    ''' order. A block without a parsable ID is skipped, a repeated ID keeps the first block, and a
    ''' begin marker with no terminator ends the scan.
    ''' </summary>
    Public Shared Function ExtractLicenses(ByVal block As String) As Dictionary(Of UInt16, String)
        'FIND DATA START
        Dim license_block = New Dictionary(Of UInt16, String)
        Dim start_pos As Integer = 0
        Dim last_pos As Integer = 0
        Dim has_data As Boolean = True

        'GET THE START OF THE BLOCK
        While (has_data = True)
            'FIND DATA START
            start_pos = block.IndexOf(k_FILE_PAIRING_DESCRIPTION, last_pos, StringComparison.InvariantCultureIgnoreCase)

            If (start_pos = -1) Then
                Exit While
            End If

            ' The terminator search starts at this block's begin marker, so it finds this block's
            ' own end; the nested signature section uses different markers and does not cut the
            ' block short.
            last_pos = block.IndexOf(k_FILE_PAIRING_TERMINATOR, start_pos, StringComparison.InvariantCultureIgnoreCase)

            If (last_pos = -1) Then
                Exit While
            End If

            'EXTRACT LICENSE BLOCK
            If ((start_pos > -1) AndAlso (last_pos > -1)) Then
                ' The begin marker is 25 characters long, so a marker at index 0 and a terminator
                ' at 500 give Substring(25, 475) before trimming.
                Dim dashboard_block_start = start_pos + (k_FILE_PAIRING_DESCRIPTION.Length)
                Dim extracted_block = block.Substring(dashboard_block_start, last_pos - dashboard_block_start).Trim()

                Dim filter_id_idx = extracted_block.IndexOf(My.Resources.LicFilterId)
                Dim has_filter_id = (filter_id_idx > -1)

                'GET FILTER ID
                If (has_filter_id = True) Then
                    ' The filter ID runs from the end of the label to the next NewLine; because
                    ' the block was trimmed, a label on its last line has no newline after it, and
                    ' that block is skipped.
                    Dim new_line_idx = extracted_block.IndexOf(Environment.NewLine, filter_id_idx)

                    If (new_line_idx > -1) Then
                        Dim filter_id_start = filter_id_idx + My.Resources.LicFilterId.Length
                        Dim extracted_filter_id = extracted_block.Substring(filter_id_start, new_line_idx - filter_id_start).Trim()
                        Dim filter_id As UInt16

                        If (UInt16.TryParse(extracted_filter_id, filter_id) = True) Then
                            If (license_block.ContainsKey(filter_id) = False) Then
                                license_block.Add(filter_id, extracted_block)
                            End If
                        End If
                    End If
                End If
            Else
                has_data = False
            End If
        End While

        Return license_block
    End Function

End Class
End Namespace
