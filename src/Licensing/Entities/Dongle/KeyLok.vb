' Reads and writes a hardware licensing dongle through one four-argument command call,
' read_write_5_0_common, which picks the 32-bit or 64-bit entry point. ReadKey, WriteKey,
' DecrementMemoryAndUpdateCounter and IsKeyPresent follow a fixed order: end any open session,
' pass the presence challenge, open read or write authorization, then issue data commands. Command
' codes live in shared fields filled by the shared constructor. klok_comm leaves the last reply
' split into shared g_low and g_high, and its caller must inspect them at once. Dates travel
' packed into one register as years since 1990, then month and day.
Namespace Licensing.Entities.Dongle

    ''' <summary>
    ''' The attribute names the license provider that LicenseManager.Validate consults in the shared
    ''' constructor.
    ''' </summary>
    <System.ComponentModel.LicenseProvider(GetType(j.gg))>
    Public NotInheritable Class KeyLok

        ''' <summary>
        ''' Fixed arguments sent to the device. The two read-back values are the reply IsKeyPresent
        ''' expects, and the authorization triples open read or write access.
        ''' </summary>
        Private Const CRYPT_STORE_REGISTER_SIZE As UShort = 46398
        Private Const CRYPT_SET_REG0 As UShort = 11894
        Private Const CRYPT_SET_REG1 As UShort = 13557
        Private Const REGISTER0_READ_BACK_VALUE As UShort = 19538
        Private Const REGISTER1_READ_BACK_VALUE As UShort = 60412
        Private Const READ_AUTHORIZATION_CODE1 As UShort = 41615
        Private Const READ_AUTHORIZATION_CODE2 As UShort = 20534
        Private Const READ_AUTHORIZATION_CODE3 As UShort = 55587
        Private Const WRITE_AUTHORIZATION_CODE1 As UShort = 42096
        Private Const WRITE_AUTHORIZATION_CODE2 As UShort = 35188
        Private Const WRITE_AUTHORIZATION_CODE3 As UShort = 28656

        ''' <summary>
        ''' Validation runs first, so if it fails the type cannot initialize and no command field is
        ''' ever set.
        ''' </summary>
        Shared Sub New()
            System.ComponentModel.LicenseManager.Validate(GetType(KeyLok))
            g_rand_generator = New Random()
            terminate_connection_key = -1
            is_key_present_open_stats_key = 1
            read_authorization_key = 2
            retrieve_serial_number_key = 3
            retrieve_register_data_code_key = 4
            write_authorization_key = 5
            write_register_data_code_key = 6
            decrement_register_key = 7
            retrieve_expiration_date_key = 8
            retrieve_system_date_key = 9
            write_expiration_date_key = 10
            lock_store_max_key = 11
            lock_retrieve_key_present_open_stats_key = 12
            lock_store_relative_decrement_expiration_date_version_key = 21
            write_custom_serial_number_key = 31
            lock_write_expiration_date_version_key = 32
            retrieve_dongle_type_key = 33
            lock_write_customer_id_volume_key = 82
            lock_write_customer_id_signature_low_16bits_key = 84
            lock_write_customer_id_signature_high_16bits_key = 85
            lock_reset_key_authorization = 88
            retrieve_custom_serial_number_key = 89
            lock_retrieve_register_data_code_operator = 90
            lock_read_set_back_strobe_key = 91
            ' Decides, once per process, which native entry point read_write_5_0_common calls.
            Is64Bit = Environment.Is64BitProcess
        End Sub

#Region "Klok Facade"

        ''' <summary>
        ''' Sends a command and stores the reply in g_token, g_low and g_high instead of returning
        ''' it. The caller must read g_high or g_low before any other klok_comm call overwrites
        ''' them.
        ''' </summary>
        Private Shared Sub klok_comm(ByVal command As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer)
            Dim pp0 As Long = command
            ' A negative argument is turned into (value + 2) Xor 16 before being narrowed back to
            ' Integer; non-negative arguments pass unchanged.
            If pp0 < 0 Then pp0 = pp0 + 2 Xor &H10
            Dim pp1 As Long = p1
            If pp1 < 0 Then pp1 = pp1 + 2 Xor &H10
            Dim pp2 As Long = p2
            If pp2 < 0 Then pp2 = pp2 + 2 Xor &H10
            Dim pp3 As Long = p3
            If pp3 < 0 Then pp3 = pp3 + 2 Xor &H10

            g_token = read_write_5_0_common(CInt(pp0), CInt(pp1), CInt(pp2), CInt(pp3))

            ' g_low holds the reply modulo 65536. g_high comes from dividing the token by 65536
            ' and converting the quotient to Integer.
            Dim lmod As Long = CLng(g_token) Mod 65536
            g_low = CInt(lmod)
            g_high = CInt(g_token / 65536)

        End Sub

        ''' <summary>
        ''' Every device command in the class goes through here. The reply is a 32-bit value whose
        ''' meaning depends on the command.
        ''' </summary>
        Private Shared Function read_write_5_0_common(ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As UInt32
            Dim token As UInt32
            If Is64Bit Then
                token = read_write_5_0_64(p0, p1, p2, p3)
            Else
                token = read_write_5_0(p0, p1, p2, p3)
            End If

            Return token
        End Function

        ''' <summary>
        ''' Produces filler for unused command arguments. The upper bound is exclusive, so values
        ''' run from 0 to 65534.
        ''' </summary>
        Private Shared Function randomInteger(ByVal min As Integer, ByVal max As Integer) As Integer
            Return g_rand_generator.Next(min, max)
        End Function

        ''' <summary>
        ''' Rotates a 16-bit value left: the bits shifted past bit 15 wrap into the low end. For
        ''' example, 0x8001 shifted by 1 gives c = 0x10002, and 2 Or 1 yields 3. Callers keep the
        ''' shift in 0..15.
        ''' </summary>
        Private Shared Function rotl16(ByVal value As UShort, ByVal shift As Integer) As UShort
            Dim c As Integer = CInt(value) << shift
            Return CUShort((c And 65535) Or (c >> 16))
        End Function

#End Region

        ''' <summary>
        ''' Last raw reply from klok_comm; g_low and g_high are its halves.
        ''' </summary>
        Private Shared g_token As ULong
        Private Shared g_low As Integer
        Private Shared g_high As Integer
        Private Shared g_rand_generator As Random
        ''' <summary>
        ''' Command codes sent as the first argument of each device call, assigned in the shared
        ''' constructor.
        ''' </summary>
        Private Shared terminate_connection_key As Integer
        Private Shared is_key_present_open_stats_key As Integer
        Private Shared read_authorization_key As Integer
        Private Shared retrieve_serial_number_key As Integer
        Private Shared retrieve_register_data_code_key As Integer
        Private Shared write_authorization_key As Integer
        Private Shared write_register_data_code_key As Integer
        Private Shared decrement_register_key As Integer
        Private Shared retrieve_expiration_date_key As Integer
        Private Shared retrieve_system_date_key As Integer
        Private Shared write_expiration_date_key As Integer
        Private Shared lock_store_max_key As Integer
        Private Shared lock_retrieve_key_present_open_stats_key As Integer
        Private Shared lock_store_relative_decrement_expiration_date_version_key As Integer
        Private Shared write_custom_serial_number_key As Integer
        Private Shared lock_write_expiration_date_version_key As Integer
        Private Shared retrieve_dongle_type_key As Integer
        Private Shared lock_write_customer_id_volume_key As Integer
        Private Shared lock_write_customer_id_signature_low_16bits_key As UInteger
        Private Shared lock_write_customer_id_signature_high_16bits_key As UInteger
        Private Shared lock_reset_key_authorization As Short
        Private Shared retrieve_custom_serial_number_key As Integer
        Private Shared lock_retrieve_register_data_code_operator As Integer
        Private Shared lock_read_set_back_strobe_key As Integer
        Private Shared Is64Bit As Boolean

        ''' <summary>
        ''' All members are shared, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Private Methods"

#Region "Register Blocks"

        ''' <summary>
        ''' Sorts the caller's list in place, so the argument itself is reordered. A Nothing or
        ''' empty list yields Nothing rather than an empty dictionary. A duplicate index just
        ''' overwrites its own entry, and an index outside 0..55 is stored as 0.
        ''' </summary>
        Private Shared Function elaborate_selected_register_blocks(ByVal selected_register_blocks As List(Of Integer)) As Dictionary(Of Integer, UInt16)
            If selected_register_blocks Is Nothing OrElse selected_register_blocks.Count = 0 Then Return Nothing
            selected_register_blocks.Sort()
            Dim register_blocks As New Dictionary(Of Integer, UInt16)
            For Each rb In selected_register_blocks
                register_blocks(rb) = retrieve_register_data_code(rb)
            Next
            Return register_blocks
        End Function

        ''' <summary>
        ''' Reads all 56 registers, indices 0 through 55, one device call each.
        ''' </summary>
        Private Shared Function retrieve_all_register_blocks() As Dictionary(Of Integer, UInt16)
            Dim register_blocks As New Dictionary(Of Integer, UInt16)
            For i = 0 To 55
                register_blocks(i) = retrieve_register_data_code(i)
            Next
            Return register_blocks
        End Function

#End Region

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Two-round challenge. The first reply is split into two 16-bit halves, and these are
        ''' mixed by rotation and XOR into the second request. The key counts as present only when
        ''' both halves of the second reply equal the expected read-back constants.
        ''' </summary>
        Public Shared Function IsKeyPresent() As Boolean
            Dim read_back_value_1 As UInt16
            Dim read_back_value_2 As UInt16

            Dim result As UInt32 = read_write_5_0_common(is_key_present_open_stats_key, CRYPT_STORE_REGISTER_SIZE, CRYPT_SET_REG0, CRYPT_SET_REG1)

            ' Low 16 bits go to the first value, high 16 bits to the second.
            read_back_value_1 = CUShort(result And 65535)
            read_back_value_2 = CUShort(result >> 16)

            result = read_write_5_0_common(rotl16(read_back_value_1, read_back_value_2 And 7) Xor READ_AUTHORIZATION_CODE3 Xor read_back_value_2, rotl16(read_back_value_2, read_back_value_1 And 15), read_back_value_1 Xor read_back_value_2, 0)

            read_back_value_1 = CUShort(result And 65535)
            read_back_value_2 = CUShort(result >> 16)

            Return read_back_value_1 = REGISTER0_READ_BACK_VALUE AndAlso read_back_value_2 = REGISTER1_READ_BACK_VALUE
        End Function

        ''' <summary>
        ''' Ends the session with random filler arguments, then reissues the presence-open command
        ''' with zero arguments; neither reply is used.
        ''' </summary>
        Public Shared Sub ResetKeyAuthorizations()
            read_write_5_0_common(terminate_connection_key, randomInteger(0, 65535), randomInteger(0, 65535), randomInteger(0, 65535))
            Dim r1 As UInt32
            r1 = read_write_5_0_common(is_key_present_open_stats_key, 0, 0, 0)
        End Sub

        ''' <summary>
        ''' Maps reply 1, 2 or 3 to a dongle type; any other reply, including an error status, gives
        ''' Undefined.
        ''' </summary>
        Private Shared Function getKeyDongleType() As KeyState.DongleType
            Dim dg_type_number As Integer
            dg_type_number = CInt(read_write_5_0_common(retrieve_dongle_type_key, randomInteger(0, 65535), randomInteger(0, 65535), randomInteger(0, 65535)))
            Select Case dg_type_number
                Case 1 : Return KeyState.DongleType.Fortress
                Case 2 : Return KeyState.DongleType.Keylok3
                Case 3 : Return KeyState.DongleType.Keylok2
                Case Else : Return KeyState.DongleType.Undefined
            End Select
        End Function

        ''' <summary>
        ''' Opens read authorization. ReadKey calls it before reading serials, dates or registers.
        ''' </summary>
        Private Shared Sub open_stats_key_8_0()
            Dim r1 As UInt32
            r1 = read_write_5_0_common(read_authorization_key, READ_AUTHORIZATION_CODE1, READ_AUTHORIZATION_CODE2, READ_AUTHORIZATION_CODE3)
        End Sub

        ''' <summary>
        ''' Starts from a closed session so the presence challenge always begins fresh. When the key
        ''' is absent, the returned KeyState keeps its default values, and the dongle type is not
        ''' queried.
        ''' </summary>
        Private Shared Function getKeyStateCore() As KeyState
            Dim keyState As KeyState
            keyState = New KeyState
            TerminateConnection()
            Dim iskp = IsKeyPresent()
            If Not iskp Then Return keyState
            keyState.IsDonglePresent = iskp
            keyState.CurrentDongleType = getKeyDongleType()
            Return keyState
        End Function

        ''' <summary>
        ''' Carica le chiavi seriali dal dongle e le assegna a keyState
        ''' </summary>
        Private Shared Sub tokeniseDongleState(ByVal keyState As KeyState)
            'caricamento numero di serie
            keyState.SerialNumber = retrieve_customer_id_signature()
            ' The serial reads sit outside the Try, so their exceptions reach the caller of
            ' ReadKey.
            keyState.CustomSerialNumber = retrieve_customer_id_signature_add()

            'caricamento scadenza attuale
            Try
                ' Nothing here means the dongle reported no dates, and SystemDate and ExpiryDate
                ' stay unset.
                Dim c1 = retrieve_customer_id_user_id_auth_time()
                If c1 IsNot Nothing Then
                    keyState.SystemDate = c1.Item1
                    keyState.ExpiryDate = c1.Item2
                End If
            Catch ex As DongleDateExpiredException
                ' Both date exception types mark the key expired. This includes the customer-ID
                ' and driver-support statuses, not only a past expiry.
                keyState.IsExpired = True
            Catch ex As DongleDateException
                keyState.IsExpired = True
            Catch ex As Exception
                ' Any other failure, such as an out-of-range DateTime built from the packed date,
                ' is collected rather than thrown. The list is created on first use.
                If keyState.DongleExceptions Is Nothing Then keyState.DongleExceptions = New List(Of Exception)
                keyState.DongleExceptions.Add(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Calls run in this order: session reset and presence check, read authorization, serials
        ''' and dates, then every register. An absent key returns without any read.
        ''' </summary>
        Public Shared Function ReadKey() As KeyState
            Dim keyState As KeyState = Nothing
            keyState = getKeyStateCore()
            If keyState.IsDonglePresent Then
                open_stats_key_8_0()
                tokeniseDongleState(keyState)
                keyState.RegisterBlocks = retrieve_all_register_blocks()

                Return keyState
            Else
                Return keyState
            End If
        End Function

        ''' <summary>
        ''' Same sequence as ReadKey, but only the requested registers are read, and the list is
        ''' sorted in place.
        ''' </summary>
        Public Shared Function ReadKey(ByVal selected_register_blocks As List(Of Integer)) As KeyState
            Dim keyState As KeyState
            keyState = getKeyStateCore()
            If keyState.IsDonglePresent Then
                open_stats_key_8_0()
                tokeniseDongleState(keyState)
                keyState.RegisterBlocks = elaborate_selected_register_blocks(selected_register_blocks)
                Return keyState
            Else
                Return keyState
            End If
        End Function

        ''' <summary>
        ''' Returns the reply converted to a 16-bit value.
        ''' </summary>
        Private Shared Function retrieve_customer_id_signature() As UInt16
            Dim r1 As UInt32

            r1 = read_write_5_0_common(retrieve_serial_number_key, randomInteger(0, 65535), randomInteger(0, 65535), randomInteger(0, 65535))

            Return CUShort(r1)
        End Function

        ''' <summary>
        ''' Indices outside 0..55 return 0 without contacting the device.
        ''' </summary>
        Private Shared Function retrieve_register_data_code(ByVal rgb As Integer) As UInt16
            Dim r1 As UInt32

            If rgb < 0 OrElse rgb > 55 Then Return 0

            r1 = read_write_5_0_common(retrieve_register_data_code_key, rgb, randomInteger(0, 65535), randomInteger(0, 65535))

            Return CUShort(r1)
        End Function

        ''' <summary>
        ''' Keeps the whole 32-bit reply, widened to UInt64.
        ''' </summary>
        Private Shared Function retrieve_customer_id_signature_add() As UInt64
            Dim res As UInt64
            res = read_write_5_0_common(retrieve_custom_serial_number_key, randomInteger(0, 65535), randomInteger(0, 65535), randomInteger(0, 65535))
            Return res
        End Function

        ''' <summary>
        ''' Both dates share one packing: year = 1990 + reg \ 512, month = bits 5–8, day = bits 0–4.
        ''' For example, 17505 gives 1990 + 34 = 2024, (17505 And 0x1E0) \ 32 = 3 and 17505 And 0x1F
        ''' = 1, so 2024-03-01.
        ''' </summary>
        Private Shared Function retrieve_customer_id_user_id_auth_time() As Tuple(Of DateTime, DateTime)
            Dim al As Tuple(Of DateTime, DateTime)
            klok_comm(retrieve_system_date_key, randomInteger(0, 65535), randomInteger(0, 65535), randomInteger(0, 65535))

            ' g_high carries a status for the system-date call: 65534 means expired, 65532 means
            ' no dates, and 65531, 65533 and 65530 are errors. Any other value lets decoding
            ' continue.
            Select Case g_high
                Case 65534
                    Throw New DongleDateExpiredException("Scadenza superata")
                Case 65532 : Return Nothing
                Case 65531
                    Throw New DongleDateException("ID CLIENTE non impostato")
                Case 65533
                    Throw New DongleDateException("ID CLIENTE MANOMESSO")
                Case 65530
                    Throw New DongleDateException("La versione del driver del dongle non supporta le date")
            End Select

            Dim year As Integer = 1990
            Dim register As Integer = g_low
            Dim version As String = Convert.ToString(g_high)
            Dim time_year As Integer = year + register \ 512
            Dim time_month As Integer = (register And &H1E0) \ 32

            Dim time_day As Integer = register And &H1F

            ' The status of the expiration-date reply is not checked; only its g_low is decoded.
            klok_comm(retrieve_expiration_date_key, randomInteger(0, 65535), randomInteger(0, 65535), randomInteger(0, 65535))

            register = g_low
            Dim exp_year As Integer = year + register \ 512
            Dim exp_month As Integer = (register And &H1E0) \ 32

            Dim exp_day As Integer = register And &H1F

            ' DateTime throws ArgumentOutOfRangeException when the decoded month or day is 0 or
            ' out of range.
            Dim systemDate As New DateTime(time_year, time_month, time_day)
            Dim expDate As New DateTime(exp_year, exp_month, exp_day)
            al = New Tuple(Of DateTime, DateTime)(systemDate, expDate)

            Return al
        End Function

        ''' <summary>
        ''' Write commands require this authorization first; WriteKey and
        ''' DecrementMemoryAndUpdateCounter call it before any write.
        ''' </summary>
        Private Shared Sub open_write_authorization()
            read_write_5_0_common(write_authorization_key, WRITE_AUTHORIZATION_CODE1, WRITE_AUTHORIZATION_CODE2, WRITE_AUTHORIZATION_CODE3)
        End Sub

        ''' <summary>
        ''' Writes only what differs from a fresh read. It refuses when the key is absent or its
        ''' serial number differs from new_key's. Changes are not atomic: the custom serial is
        ''' written before the expiry check, which can still throw.
        ''' </summary>
        Public Shared Sub WriteKey(ByVal new_key As ZaltaLor.Licensing.Interfaces.Dongle.IKeyState)
            Dim previous_key As KeyState
            Dim write_expiration_date As Boolean = False

            ' ReadKey also resets the session, so write authorization must be opened again
            ' afterwards.
            previous_key = ReadKey()

            If Not previous_key.IsDonglePresent Then Throw New DongleException("Dongleceksum non valido")
            If Not previous_key.SerialNumber = new_key.SerialNumber Then
                Throw New DongleException("Il dongle in uso ha un numero di serie diverso da quello utilizzato dall'applicativo, non scrivere il numero seriale impostato nel dongle in cui desideri scrivere altrimenti il dongle in uso non potrà essere più utilizzato")
            End If

            open_write_authorization()
            If Not previous_key.CustomSerialNumber = new_key.CustomSerialNumber Then write_customer_id_signature_add(new_key.CustomSerialNumber)
            ' With no stored expiry, including when reading it failed, any expiry in new_key is
            ' written as a first write.
            write_expiration_date = Not previous_key.ExpiryDate.HasValue
            If write_expiration_date Then
                '' Rem: scrittura prima volta
                If new_key.ExpiryDate.HasValue Then SetExpirationDateAndVersion(new_key.ExpiryDate)
            Else
                ' Nullable Equals treats two Nothing values as equal, so clearing an already empty
                ' expiry writes nothing.
                If Not previous_key.ExpiryDate.Equals(new_key.ExpiryDate) Then
                    '' Rem: siamo diversi; ma che condizione ha ? 
                    If Not new_key.ExpiryDate.HasValue Then
                        ' A Nothing date is sent as 0 by SetExpirationDateAndVersion.
                        SetExpirationDateAndVersion(new_key.ExpiryDate)
                    Else
                        ' A changed expiry is accepted only when it is later than the dongle's
                        ' system date.
                        If new_key.ExpiryDate > previous_key.SystemDate Then
                            SetExpirationDateAndVersion(new_key.ExpiryDate)
                        Else
                            Throw New DongleDateException(String.Format("nuova scrittura disattivata per {0} perchè dale date non siano variate (precedente {1}", new_key.ExpiryDate.Value, previous_key.SystemDate))
                        End If
                    End If
                End If
            End If

            ' previous_key holds every register 0..55 from ReadKey, so only changed values are
            ' written. Keys outside that range reach SetRegisterDataCode and are ignored there.
            For Each m In new_key.RegisterBlocks
                If previous_key.RegisterBlocks.ContainsKey(m.Key) Then
                    If previous_key.RegisterBlocks(m.Key) = m.Value Then
                        Continue For
                    End If
                End If

                SetRegisterDataCode(m.Key, m.Value)
            Next
        End Sub

        ''' <summary>
        ''' The bits above the low 16 go in the first argument, and the whole value converted to
        ''' Integer goes in the second. For example, 0x12345 sends 1 and 74565.
        ''' </summary>
        Private Shared Sub write_customer_id_signature_add(ByVal val As ULong)
            Dim os As ULong
            os = read_write_5_0_common(write_custom_serial_number_key, CInt(val >> 16), CInt(val), randomInteger(0, 65535))
        End Sub

        ''' <summary>
        ''' Silently ignores indices outside 0..55. The caller must already hold write
        ''' authorization.
        ''' </summary>
        Private Shared Sub SetRegisterDataCode(ByVal rgb As Integer, ByVal val As UInt16)
            If rgb < 0 OrElse rgb > 55 Then Return
            read_write_5_0_common(write_register_data_code_key, rgb, val, randomInteger(0, 65535))
        End Sub

        ''' <summary>
        ''' Only decrement_register is range-checked here; a bad update_register is dropped later by
        ''' SetRegisterDataCode. The update is written only when the decrement status in g_high is
        ''' 0. Statuses 1, 2 and 3 throw, and any other status does nothing.
        ''' </summary>
        Public Shared Sub DecrementMemoryAndUpdateCounter(ByVal decrement_register As Integer, ByVal update_register As Integer, ByVal update_value As UInt16)
            If decrement_register < 0 OrElse decrement_register > 55 Then Return
            open_write_authorization()
            klok_comm(decrement_register_key, decrement_register, randomInteger(0, 65535), randomInteger(0, 65535))
            Select Case g_high
                Case 0
                    '' Rem: aggiorna solo se il decremento ha funzionato
                    SetRegisterDataCode(update_register, update_value)
                Case 1 : Throw New DongleException("memory location selected")
                Case 2 : Throw New DongleException("filter pattern https://tracker.example/browse/UU-67invalid - check memory locations")
                Case 3 : Throw New DongleException("counter already at zero")
            End Select
        End Sub

        ''' <summary>
        ''' Packs the date as 512 * (year − 1990) + 32 * month + day, the layout that
        ''' retrieve_customer_id_user_id_auth_time decodes. For example, 2024-03-01 gives 17408 + 96
        ''' + 1 = 17505. Nothing is sent as 0.
        ''' </summary>
        Private Shared Sub SetExpirationDateAndVersion(ByVal date_val As Nullable(Of DateTime))
            Dim time_value As Integer = 0
            If date_val IsNot Nothing Then
                Dim timeday, timemonth, timeyear As Integer
                timeday = 0
                timemonth = 0
                timeyear = 0
                Dim year As Integer = 1990
                Dim r1 As Long
                timeyear = date_val.Value.Year
                If timeyear = 0 Then Throw New DongleDateException("L'anno della scadenza non può essere zero.")
                timemonth = date_val.Value.Month
                If timemonth = 0 Then Throw New DongleDateException("Il mese della scadenza non può essere zero.")
                timeday = date_val.Value.Day
                If timeday = 0 Then Throw New DongleDateException("Il giorno della scadenza non può essere zero.")
                r1 = 512 * (timeyear - year) + 32 * timemonth + timeday
                ' Packed values above 32767 are replaced by (value − 2) Xor 16 before being sent.
                If r1 > 32767 Then r1 = r1 - 2 Xor &H10

                time_value = CInt(r1)

            End If

            read_write_5_0_common(write_expiration_date_key, randomInteger(0, 65535), time_value, randomInteger(0, 65535))
        End Sub

        ''' <summary>
        ''' Swallows every exception, so getKeyStateCore can call it even when no device or driver
        ''' responds.
        ''' </summary>
        Public Shared Sub TerminateConnection()
            Try
                Dim r1 As UInt32 = read_write_5_0_common(terminate_connection_key, randomInteger(0, 65535), randomInteger(0, 65535), randomInteger(0, 65535))
            Catch ex As Exception
            End Try
        End Sub

#End Region

#Region "Nested Classes"

        ''' <summary>
        ''' Thrown for dongle date statuses other than expiry, and for expiry writes that are
        ''' refused. Like each nested exception, its shared constructor validates a license on first
        ''' use of the type.
        ''' </summary>
        <System.ComponentModel.LicenseProvider(GetType(j.gg))>
        Public Class DongleDateException
            Inherits Exception
            Shared Sub New()
                System.ComponentModel.LicenseManager.Validate(GetType(DongleDateException))
            End Sub
            Public Sub New()
            End Sub
            Public Sub New(ByVal message As String)
                MyBase.New(message)
            End Sub
            Public Sub New(ByVal message As String, ByVal inner As Exception)
                MyBase.New(message, inner)
            End Sub
        End Class

        ''' <summary>
        ''' Thrown only when the system-date status reports the expiry as passed.
        ''' tokeniseDongleState turns it into IsExpired.
        ''' </summary>
        <System.ComponentModel.LicenseProvider(GetType(j.gg))>
        Public Class DongleDateExpiredException
            Inherits Exception
            Shared Sub New()
                System.ComponentModel.LicenseManager.Validate(GetType(DongleDateExpiredException))
            End Sub
            Public Sub New()
            End Sub
            Public Sub New(ByVal message As String)
                MyBase.New(message)
            End Sub
            Public Sub New(ByVal message As String, ByVal inner As Exception)
                MyBase.New(message, inner)
            End Sub
        End Class

        ''' <summary>
        ''' General dongle failure raised by WriteKey and DecrementMemoryAndUpdateCounter; ReadKey
        ''' does not catch it.
        ''' </summary>
        <System.ComponentModel.LicenseProvider(GetType(j.gg))>
        Public Class DongleException
            Inherits Exception
            Shared Sub New()
                System.ComponentModel.LicenseManager.Validate(GetType(DongleException))
            End Sub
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
