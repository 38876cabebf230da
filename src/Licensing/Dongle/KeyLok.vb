Imports System.Runtime.InteropServices

Namespace Licensing.Dongle
''' <summary>
''' Class for interacting with the physical keylok 2 dongles to validate our users licences
''' </summary>
Public NotInheritable Class KeyLok

#Region "Private constants and variables"

    ''' <summary>
    ''' Validation codes sent when checking for the dongle
    ''' </summary>
    Private Const VALIDATE_CODE_1 As UShort = 46398

    Private Const VALIDATE_CODE_2 As UShort = 11894

    Private Const VALIDATE_CODE_3 As UShort = 13557

    ''' <summary>
    ''' Client id codes returned by a valid dongle
    ''' </summary>
    Private Const CLIENT_ID_CODE_1 As UShort = 19538

    Private Const CLIENT_ID_CODE_2 As UShort = 60412

    ''' <summary>
    ''' Codes required before the dongle can be read
    ''' </summary>
    Private Const READ_CODE_1 As UShort = 41615

    Private Const READ_CODE_2 As UShort = 20534

    Private Const READ_CODE_3 As UShort = 55587

    ''' <summary>
    ''' Codes required before the dongle can be written
    ''' </summary>
    Private Const WRITE_CODE_1 As UShort = 42096

    Private Const WRITE_CODE_2 As UShort = 35188

    Private Const WRITE_CODE_3 As UShort = 28656

    ''' <summary>
    ''' Value returned by the last dongle task
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared return_value As ULong

    ''' <summary>
    ''' Low and high words of the value returned by the last dongle task
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared return_value_low As Integer

    Private Shared return_value_high As Integer

    ''' <summary>
    ''' One shared generator supplies all random parameters.
    ''' </summary>
    Private Shared pseudo_random As New Random

    ''' <summary>
    ''' Keylok2 dll function code
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared connection_termination_function_code As Integer = -1

    ''' <summary>
    ''' Keylok2 dll function code.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared register_function_code As Integer = 1

    Private Shared read_authorization_function_code As Integer = 2

    Private Shared serial_number_function_code As Integer = 3

    Private Shared read_block_function_code As Integer = 4

    Private Shared write_authorization_function_code As Integer = 5

    Private Shared write_block_function_code As Integer = 6

    Private Shared memory_decrement_register_function As Integer = 7

    ''' <summary>
    ''' Keylok2 dll function code
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared get_date_function_code As Integer = 8

    Private Shared check_date_function_code As Integer = 9

    ''' <summary>
    ''' Keylok2 dll function code
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared set_date_function_code As Integer = 10

    Private Shared set_max_users_function_code As Integer = 11

    Private Shared get_max_users_function_code As Integer = 12

    Private Shared eprom_function_code As Integer = 21

    Private Shared custom_serial_number_write_function_code As Integer = 31

    Private Shared delete_function_code As Integer = 32

    Private Shared dongle_type_function_code As Integer = 33

    Private Shared epromaddressAdditional As Integer = 82

    Private Shared block_zero_bits_access As UInteger = 84

    Private Shared firmware_version_access As UInteger = 85

    Private Shared dongle_write_code As Short = 88

    Private Shared custom_serial_number_read_function_code As Integer = 89

    Private Shared date_write_memory_block_address As Integer = 90

    Private Shared security_code_write_access As Integer = 91

    ''' <summary>
    ''' True when the 64 bit dll must be used
    ''' </summary>
    Private Shared use_64_bit_access As Boolean = Environment.Is64BitProcess

#End Region
#Region "Private Methods"

    '-----------------------------------------------------------------------'
    ' Function name                 : KEYLOK2_read_block
    ' Description                   : Reads a block from the memory in the KEYLOK_2 dongle.
    ' Return type                   : (uint) 32 bit value read from KEYLOK_2 dongle.
    ' Argument: int block           : Memory block in which to be read
    ' Argument: int parameter1      : Depends on the function code
    ' Argument: int parameter2      : Depends on the function code
    ' Argument: int parameter3      : Depends on the function code
    '-----------------------------------------------------------------------'
    <DllImport("KL2DLL32.DLL", EntryPoint:="KFUNC", CharSet:=CharSet.Auto)> _
    Private Shared Function KEYLOK2_read_block32(ByVal block As Integer, ByVal parameter1 As Integer, ByVal parameter2 As Integer, ByVal parameter3 As Integer) As UInteger
    End Function


    '-----------------------------------------------------------------------'
    ' Function name                 : KEYLOK2_read_block
    ' Description                   : Reads a block from the memory in the KEYLOK_2 dongle.
    ' Return type                   : (uint) 32 bit value read from KEYLOK_2 dongle.
    ' Argument: int block           : Memory block in which to be read
    ' Argument: int parameter1      : Depends on the function code
    ' Argument: int parameter2      : Depends on the function code
    ' Argument: int parameter3      : Depends on the function code
    '-----------------------------------------------------------------------'
    <DllImport("KL2DLL64.DLL", EntryPoint:="KFUNC", CharSet:=CharSet.Auto)> _
    Private Shared Function KEYLOK2_read_block64(ByVal block As Integer, ByVal parameter1 As Integer, ByVal parameter2 As Integer, ByVal parameter3 As Integer) As UInteger
    End Function

    ''' <summary>
    ''' Private constructor, because every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs a dongle task and splits the returned value into its low and high words.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub KEYLOK2_task(ByVal command_code As Integer, ByVal parameter1 As Integer, ByVal parameter2 As Integer, ByVal parameter3 As Integer)

        Dim command As Long = command_code

        ' A negative argument is remapped before the DLL call, and non-negative ones pass
        ' unchanged. For example, -1 becomes (-1 + 2) Xor 16 = 17.
        If command < 0 Then command = (command + 2) Xor 16

        Dim value1 As Long = parameter1

        If value1 < 0 Then value1 = (value1 + 2) Xor 16

        Dim value2 As Long = parameter2

        If value2 < 0 Then value2 = (value2 + 2) Xor 16

        Dim value3 As Long = parameter3

        If value3 < 0 Then value3 = (value3 + 2) Xor 16

        return_value = KEYLOK2_read_block(CInt(command), CInt(value1), CInt(value2), CInt(value3))

        ' The results go into shared fields, so callers must read return_value_high and
        ' return_value_low straight after this call, before the next task overwrites them. For
        ' example, a result with high word 3 and low word 5 gives return_value_low = 5 and
        ' return_value_high = 3.
        Dim low_word As Long = CLng(return_value) Mod 65536

        return_value_low = CInt(low_word)

        return_value_high = CInt(return_value / 65536)

    End Sub

    ''' <summary>
    ''' Calls the 32 or 64 bit dll depending on the process.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function KEYLOK2_read_block(ByVal block As Integer, ByVal parameter1 As Integer, ByVal parameter2 As Integer, ByVal parameter3 As Integer) As UInteger

        Dim readData As UInteger

        ' The DLL is chosen to match the process bitness. P/Invoke loads a library only on its
        ' first call, so only the matching DLL has to be found.
        If Not use_64_bit_access Then

            readData = KEYLOK2_read_block32(block, parameter1, parameter2, parameter3)

        Else

            readData = KEYLOK2_read_block64(block, parameter1, parameter2, parameter3)

        End If

        Return readData

    End Function

    Private Shared Function randomInteger(ByVal min As Integer, ByVal max As Integer) As Integer

        ' Random.Next excludes max, so callers passing UInt16.MaxValue get values from 0 to 65534.
        Return pseudo_random.Next(min, max)

    End Function

    Private Shared Function rotateLeft(ByVal value As UShort, ByVal shift As Integer) As UShort

        Dim rotated As Integer = CInt(value) << shift

        ' This is a 16-bit rotate; bits shifted past bit 15 wrap round to the low end. For
        ' example, &H8001 rotated by 1 gives &H10002, and (&H0002 Or &H1) = &H0003. It is only
        ' correct for shifts 0 to 15.
        Return CUShort((rotated And &HFFFF) Or (rotated >> 16))

    End Function

#End Region
#Region "Public Methods"

    ''' <summary>
    ''' Function used to check if the dongle is present.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsKeyPresent() As Boolean

        Dim value As UInteger = KEYLOK2_read_block(register_function_code, VALIDATE_CODE_1, VALIDATE_CODE_2, VALIDATE_CODE_3)

        Dim responseCode As UShort = CUShort(value And &HFFFFUL)

        Dim firmware As UShort = CUShort(value >> 16)

        ' The second call is built from both words of the first reply. Its function code, first
        ' and second parameters all depend on that reply, so the two calls must run in this order.
        ' firmware And 7 and responseCode And 15 keep the rotate shifts within 0 to 15.
        value = KEYLOK2_read_block(rotateLeft(responseCode, firmware And 7) Xor READ_CODE_3 Xor firmware, rotateLeft(firmware, responseCode And 15), responseCode Xor firmware, 0)

        responseCode = CUShort(value And &HFFFFUL)

        firmware = CUShort(value >> 16)

        ' The key counts as present only when both words of the second reply match the client id
        ' codes.
        Return responseCode = CLIENT_ID_CODE_1 AndAlso firmware = CLIENT_ID_CODE_2

    End Function


    ''' <summary>
    ''' Remove any existing authorizations from a dongle.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ResetKeyAuthorizations()

        KEYLOK2_read_block(connection_termination_function_code, randomInteger(0, UInt16.MaxValue), randomInteger(0, UInt16.MaxValue), randomInteger(0, UInt16.MaxValue))

        Dim value As UInteger = KEYLOK2_read_block(register_function_code, 0, 0, 0)

    End Sub

    ''' <summary>
    ''' Read the type of the dongle.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function readDongleInfo() As KeyState.DongleType

        Dim max As Integer = UInt16.MaxValue

        Dim value As UInteger = KEYLOK2_read_block(dongle_type_function_code, randomInteger(0, max), randomInteger(0, max), randomInteger(0, max))

        Dim type As Integer = CInt(value)

        Select Case type

            Case 1

                Return KeyState.DongleType.Fortress

            Case 2

                Return KeyState.DongleType.Keylok3

            Case 3

                Return KeyState.DongleType.Keylok2

            Case Else

                Return KeyState.DongleType.Undefined

        End Select

    End Function


    ''' <summary>
    ''' Before any reads, the dongle must be enabled to give out its values.
    ''' </summary>
    ''' <remarks>DO NOT DELETE - required to initialize consequent reads</remarks>
    Private Shared Sub readDongleEnable()

        Dim value As UInteger = KEYLOK2_read_block(read_authorization_function_code, READ_CODE_1, READ_CODE_2, READ_CODE_3)

    End Sub

    ''' <summary>
    ''' Checks for the dongle and reads its type.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function readDongle() As KeyState

        Dim key_state As New KeyState

        ' This ends any earlier session before the presence check registers again.
        TerminateConnection()

        Dim is_present As Boolean = IsKeyPresent()

        ' When no dongle is found, the default KeyState is returned with IsDonglePresent left
        ' unset and no type read.
        If Not is_present Then Return key_state

        key_state.IsDonglePresent = is_present

        key_state.CurrentDongleType = readDongleInfo()

        Return key_state

    End Function

    ''' <summary>
    ''' Read serial numbers and date restrictions from the dongle.
    ''' </summary>
    ''' <param name="key_state"></param>
    ''' <remarks></remarks>
    Private Shared Sub readKeyDateRestrictions(ByVal key_state As KeyState)

        ' Serial numbers are read outside the Try, so failures here reach the caller rather than
        ' DongleExceptions.
        key_state.SerialNumber = readSerialNumber()

        key_state.CustomSerialNumber = readCustomSerialNumber()

        Try

            Dim expiry_dates As Tuple(Of DateTime, DateTime) = readDateRestrictions()

            If expiry_dates IsNot Nothing Then

                key_state.SystemDate = expiry_dates.Item1

                key_state.ExpiryDate = expiry_dates.Item2

            End If

        Catch ex As DongleDateExpiredException
            ' Both date exception types only mark the key expired. SystemDate and ExpiryDate stay
            ' unset.
            key_state.IsExpired = True
        Catch ex As DongleDateException
            key_state.IsExpired = True
        Catch ex As Exception
            ' The exception list is created only when the first unexpected error occurs, so it
            ' stays Nothing when there are none.
            If key_state.DongleExceptions Is Nothing Then key_state.DongleExceptions = New List(Of Exception)
            key_state.DongleExceptions.Add(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Register block values returned in a dictionary.
    ''' </summary>
    ''' <param name="selected_register_blocks"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function readKeyRegisterBlocks(ByVal selected_register_blocks As List(Of Integer)) As Dictionary(Of Integer, UShort)

        ' Returns Nothing, not an empty dictionary, for a null or empty list.
        If selected_register_blocks Is Nothing OrElse selected_register_blocks.Count = 0 Then Return Nothing

        ' This sorts the caller's list in place. A duplicate index is read again and overwrites
        ' the same entry.
        selected_register_blocks.Sort()

        Dim register_blocks As New Dictionary(Of Integer, UShort)

        For Each register_block As Integer In selected_register_blocks

            register_blocks(register_block) = readKeyRegisterBlock(register_block)

        Next

        Return register_blocks

    End Function

    ''' <summary>
    ''' Read all register block values and return in a dictionary.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function readAllKeyRegisterBlocks() As Dictionary(Of Integer, UShort)

        Dim register_blocks As New Dictionary(Of Integer, UShort)

        ' Reads all 56 blocks, matching the 0 to 55 range enforced in readKeyRegisterBlock.
        For blockIndex As Integer = 0 To 55

            register_blocks(blockIndex) = readKeyRegisterBlock(blockIndex)
        Next

        Return register_blocks

    End Function

    ''' <summary>
    ''' Reads the dongle, including all register blocks.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReadKey() As KeyState

        Dim key_state As KeyState = readDongle()

        If key_state.IsDonglePresent Then

            ' Reads must be enabled before the date and register reads below.
            readDongleEnable()

            readKeyDateRestrictions(key_state)

            key_state.RegisterBlocks = readAllKeyRegisterBlocks()

        End If

        Return key_state

    End Function

    ''' <summary>
    ''' Reads key, specifying which register blocks are required.
    ''' </summary>
    ''' <param name="selected_register_blocks"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReadKey(ByVal selected_register_blocks As List(Of Integer)) As KeyState

        Dim key_state As KeyState = readDongle()

        If key_state.IsDonglePresent Then

            readDongleEnable()

            readKeyDateRestrictions(key_state)

            key_state.RegisterBlocks = readKeyRegisterBlocks(selected_register_blocks)

        End If

        Return key_state

    End Function

    ''' <summary>
    ''' Reads the serial number of the dongle.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function readSerialNumber() As UShort

        Dim max As Integer = UInt16.MaxValue

        Dim value As UInteger = KEYLOK2_read_block(serial_number_function_code, randomInteger(0, max), randomInteger(0, max), randomInteger(0, max))

        Return CUShort(value)

    End Function

    ''' <summary>
    ''' Reads a single register block; blocks outside 0 to 55 read as 0.
    ''' </summary>
    ''' <param name="register_block_index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function readKeyRegisterBlock(ByVal register_block_index As Integer) As UShort

        ' An out-of-range index returns 0 without touching the dongle, which cannot be told apart
        ' from a stored 0.
        If register_block_index < 0 OrElse register_block_index > 55 Then Return 0

        Dim value As UInteger = KEYLOK2_read_block(read_block_function_code, register_block_index, randomInteger(0, UInt16.MaxValue), randomInteger(0, UInt16.MaxValue))

        Return CUShort(value)

    End Function

    ''' <summary>
    ''' Reads the custom serial number of the dongle.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function readCustomSerialNumber() As ULong

        Dim max As Integer = UInt16.MaxValue

        Dim value As ULong = KEYLOK2_read_block(custom_serial_number_read_function_code, randomInteger(0, max), randomInteger(0, max), randomInteger(0, max))

        Return value

    End Function

    ''' <summary>
    ''' Reads the system date and the expiry date stored in the dongle.
    ''' </summary>
    ''' <returns>Nothing when no lease date is set.</returns>
    ''' <remarks></remarks>
    Private Shared Function readDateRestrictions() As Tuple(Of DateTime, DateTime)

        Dim max As Integer = UInt16.MaxValue

        KEYLOK2_task(check_date_function_code, randomInteger(0, max), randomInteger(0, max), randomInteger(0, max))

        ' Only these five high-word values are handled specially. 65534 means expired, 65532 means
        ' no lease date set, and the others raise a date error. Any other value is decoded as a
        ' date below.
        Select Case return_value_high

            Case 65534

                Throw New DongleDateExpiredException("")

            Case 65532

                Return Nothing

            Case 65531

                Throw New DongleDateException("")

            Case 65533

                Throw New DongleDateException("")

            Case 65530

                Throw New DongleDateException("")

        End Select

        Dim year_0 As Integer = 1990

        Dim date_code As Integer = return_value_low

        ' The packed date holds the years since 1990 from bit 9 up, the month in bits 5 to 8 (mask
        ' 480) and the day in bits 0 to 4. For example, 17519 decodes as 17519 \ 512 = 34, giving
        ' 2024; (17519 And 480) \ 32 = 3; and 17519 And 31 = 15, giving 15 March 2024.
        Dim system_year As Integer = year_0 + date_code \ 512

        Dim system_month As Integer = (date_code And 480) \ 32

        Dim system_day As Integer = date_code And 31

        KEYLOK2_task(get_date_function_code, randomInteger(0, max), randomInteger(0, max), randomInteger(0, max))

        date_code = return_value_low

        Dim expiry_year As Integer = year_0 + date_code \ 512

        Dim expiry_month As Integer = (date_code And 480) \ 32

        Dim expiry_day As Integer = date_code And 31

        ' The date from the check_date task becomes SystemDate and the one from the get_date task
        ' becomes ExpiryDate. A zero month or day makes the DateTime constructor throw, and
        ' readKeyDateRestrictions collects that exception.
        Return New Tuple(Of DateTime, DateTime)(New DateTime(system_year, system_month, system_day), New DateTime(expiry_year, expiry_month, expiry_day))

    End Function

    '### Writing

    ''' <summary>
    ''' Before any writes, the dongle must be enabled to accept new values.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub writeDongleEnable()

        KEYLOK2_read_block(write_authorization_function_code, WRITE_CODE_1, WRITE_CODE_2, WRITE_CODE_3)

    End Sub

    ''' <summary>
    ''' Writes the register block to the device
    ''' </summary>
    ''' <param name="register_block_index"></param>
    ''' <param name="register_block_value"></param>
    ''' <remarks></remarks>
    Private Shared Sub writeDongleRegisterBlock(ByVal register_block_index As Integer, ByVal register_block_value As UInt16)

        If register_block_index < 0 OrElse register_block_index > 55 Then Exit Sub

        KEYLOK2_read_block(write_block_function_code, register_block_index, register_block_value, randomInteger(0, UInt16.MaxValue))

    End Sub

    Public Shared Sub WriteKey(ByVal new_key As KeyState)

        'If we are writing a dongle we must check to read the dongle 

        'if we are transferring between different dongles then this new state must be updated
        '- the authorizations added must check that there is space
        '- latest date must be set
        '-SHOULD NOT BE DONE IN THIS ROUTINE.

        Dim existing_key As KeyState

        Dim existing_key_expiry_date As Date?

        existing_key = ReadKey()

        ' Both checks run before writeDongleEnable, so a missing or different dongle is never
        ' written.
        If Not existing_key.IsDonglePresent Then Throw New DongleException("Dongle not present.")

        If existing_key.SerialNumber <> new_key.SerialNumber Then Throw New DongleException("Dongle serial number mismatch.")

        writeDongleEnable()

        ' The custom serial number is written only when it differs from the one already on the
        ' dongle.
        If existing_key.CustomSerialNumber <> new_key.CustomSerialNumber Then writeCustomSerialNumber(new_key.CustomSerialNumber)

        existing_key_expiry_date = existing_key.ExpiryDate

        Dim write_date_nullable As Boolean?

        ' With no expiry on the dongle, the new expiry is written if it has one; otherwise nothing
        ' is written.
        If existing_key_expiry_date Is Nothing Then

            existing_key_expiry_date = new_key.ExpiryDate

            If existing_key_expiry_date IsNot Nothing Then writeExpiryDate(new_key.ExpiryDate)

        Else

            existing_key_expiry_date = existing_key.ExpiryDate

            ' Nullable Equals treats two Nothing values as equal, so an unchanged expiry is not
            ' rewritten.
            If Not existing_key_expiry_date.Equals(new_key.ExpiryDate) Then

                If new_key.ExpiryDate Is Nothing Then

                    writeExpiryDate(new_key.ExpiryDate)

                Else

                    Dim current_date As Date? = existing_key.SystemDate

                    ' A changed expiry is written only when it is strictly later than the dongle's
                    ' system date. An equal or earlier date throws before any register block is
                    ' written.
                    write_date_nullable = new_key.ExpiryDate > current_date

                    If write_date_nullable Then

                        writeExpiryDate(new_key.ExpiryDate)

                    Else
                        Throw New DongleDateException(String.Format("Key change can not be made. I wsould have been expired on {0}. You must correct your system date to be before {1}", new_key.ExpiryDate.Value, existing_key.SystemDate.Value))

                    End If

                End If

            End If

        End If


        'end add date

        For Each register_blockPair As KeyValuePair(Of Integer, UShort) In new_key.RegisterBlocks

            ' ReadKey filled existing_key with all blocks 0 to 55, so only new or changed values
            ' are written. Blocks missing from new_key keep their dongle values.
            If existing_key.RegisterBlocks.ContainsKey(register_blockPair.Key) AndAlso existing_key.RegisterBlocks(register_blockPair.Key) = register_blockPair.Value Then Continue For

            ' Indices outside 0 to 55 are skipped silently by writeDongleRegisterBlock.
            writeDongleRegisterBlock(register_blockPair.Key, register_blockPair.Value)

        Next

    End Sub

    ''' <summary>
    ''' Writes the keylok 64 bit serial number
    ''' </summary>
    ''' <param name="serialNumberToWrite"></param>
    ''' <remarks></remarks>
    Private Shared Sub writeCustomSerialNumber(ByVal serialNumberToWrite As ULong)

        Dim value As ULong = KEYLOK2_read_block(custom_serial_number_write_function_code, CInt(serialNumberToWrite >> 16), CInt(serialNumberToWrite), randomInteger(0, UInt16.MaxValue))

    End Sub

    Public Shared Sub DecrementMemoryAndUpdateCounter(ByVal decrement_register As Integer, ByVal update_register As Integer, ByVal update_value As UInt16)

        ' Only the decrement register is range-checked here. An out-of-range update_register is
        ' skipped silently by writeDongleRegisterBlock.
        If decrement_register < 0 OrElse decrement_register > 55 Then Exit Sub

        ' Writes must be enabled before the decrement and the follow-up block write.
        writeDongleEnable()

        KEYLOK2_task(memory_decrement_register_function, decrement_register, randomInteger(0, UInt16.MaxValue), randomInteger(0, UInt16.MaxValue))

        ' The update block is written only when the high word is 0. High words 1 to 3 throw, and
        ' any other value neither writes nor throws.
        Select Case return_value_high

            Case 0

                writeDongleRegisterBlock(update_register, update_value)

            Case 1

                Throw New DongleException("No valid keys remaining")

            Case 2

                Throw New DongleException("Keylok2 Communication Error")

            Case 3

                Throw New DongleException("")

        End Select

    End Sub


    ''' <summary>
    ''' Writes the expiry date
    ''' </summary>
    ''' <param name="newExpiryDate"></param>
    ''' <remarks></remarks>
    Private Shared Sub writeExpiryDate(ByVal newExpiryDate As DateTime?)

        ' When the date is Nothing, 0 is sent as the packed date.
        Dim day_compact As Integer = 0

        If newExpiryDate.HasValue Then

            Dim day As Integer = 0
            Dim month As Integer = 0
            Dim year As Integer = 0
            Dim year_0 As Integer = 1990

            year = newExpiryDate.Value.Year

            If year = 0 Then Throw New DongleDateException("Set date year is not set")

            month = newExpiryDate.Value.Month

            If month = 0 Then Throw New DongleDateException("Set date month is not set")

            day = newExpiryDate.Value.Day

            If day = 0 Then Throw New DongleDateException("Set date day is not set")

            ' This is the same packing that readDateRestrictions decodes. For example, 15 March
            ' 2024 gives (34 << 9) + (3 << 5) + 15 = 17519.
            Dim day_compact1 As Long = ((year - year_0) << 9) + (month << 5) + day

            ' Packed values above 32767, meaning years from 2054 on, are remapped before sending.
            ' For example, 1 January 2054 packs to 32801, and (32801 - 2) Xor 16 = 32783.
            If day_compact1 > Short.MaxValue Then day_compact1 = (day_compact1 - 2) Xor 16

            day_compact = CInt(day_compact1)

        End If

        KEYLOK2_read_block(set_date_function_code, randomInteger(0, UInt16.MaxValue), day_compact, randomInteger(0, UInt16.MaxValue))

    End Sub

    ''' <summary>
    ''' Ends the connection to the dongle.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub TerminateConnection()

        Dim max As Integer = UInt16.MaxValue

        Dim value As UInteger = KEYLOK2_read_block(connection_termination_function_code, randomInteger(0, max), randomInteger(0, max), randomInteger(0, max))

    End Sub

#End Region
#Region "Exceptions"

    Public Class DongleDateException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub

    End Class

    Public Class DongleDateExpiredException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub

    End Class

    Public Class DongleException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub

    End Class

#End Region

End Class
End Namespace
