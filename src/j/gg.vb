' Provides a xorshift pseudo-random generator over four 32-bit instance fields, plus shared
' routines that send a nonce-stamped request, check and parse the reply, and start a periodic
' timer on a new session object. The generator methods all advance the same gef, geg, geh and gei
' words, so any mix of calls draws from one sequence. gha gathers stored records from the
' registry, the assembly's folder, the Personal folder, matching drives and CommonApplicationData,
' keeping the one with the highest glc, and writes a rebuilt record when none loads. ghc scores
' computed 29-character codes against license.gmq group by group. Shared flags (ges, gez, gfb)
' keep handlers and timers from being attached twice.
Imports ZaltaLor
Imports System.IO
Imports System.Security.Cryptography
Imports System.Timers
Imports System.ComponentModel
Imports Microsoft.Win32
Imports q


Namespace Global.j
Partial Friend Class gg
Inherits LicenseProvider

    'Xorshift algorithm from George Marsaglia's paper
    Private gef As UInteger
    Private geg As UInteger
    Private geh As UInteger
    Private gei As UInteger
    ''' <summary>
    ''' gej caches the last 32-bit word drawn by ggr, whose bits are handed out one per call under
    ''' the mask in gek.
    ''' </summary>
    Private gej As UInteger
    ''' <summary>
    ''' gel and gem are passed as the second and third argument to every glj call, so every record
    ''' parsed here uses the same pair.
    ''' </summary>
    Friend Shared gel() As Byte
    Friend Shared gem() As Byte
    ''' <summary>
    ''' Time of the previous ggs tick; ggs compares the current time against it.
    ''' </summary>
    Private Shared geq As Date
    ''' <summary>
    ''' Set once the ProcessExit handler is attached in ggy, so repeated ggy calls do not attach it
    ''' again.
    ''' </summary>
    Private Shared ges As Boolean
    Private Shared geu As String
    Private Shared gev As String
    Private Shared gew As String
    Private Shared gex As String
    Private Shared gey As Boolean
    ''' <summary>
    ''' Set once gha has started the 500 ms timer and attached ghb; it guards that setup against
    ''' running twice.
    ''' </summary>
    Private Shared gez As Boolean
    ''' <summary>
    ''' Lock object used by gha; SyncLock on Nothing throws, so it must be assigned before gha
    ''' reaches that block.
    ''' </summary>
    Private Shared gfa As Object
    ''' <summary>
    ''' Set on ghb's first call so that later calls skip the RemoveHandler.
    ''' </summary>
    Private Shared gfb As Boolean
    ''' <summary>
    ''' gfc decides whether ggu and ggv start the 30-second timer, and gfd is that timer's first
    ''' delay in milliseconds.
    ''' </summary>
    Friend Shared gfc As Boolean
    Friend Shared gfd As Integer
    ''' <summary>
    ''' gfg is the default record name; gfh is the second name that ghd and ghh read when asked.
    ''' </summary>
    Friend Shared gfg As String
    Friend Shared gfh As String
    ''' <summary>
    ''' gfi, gfk and gfu are fallbacks for gex when gha rebuilds a record, tried in the order gfk,
    ''' gfu, gfi.
    ''' </summary>
    Private Shared gfi As String
    Private Shared gfk As String
    Private Shared gfu As String
    ''' <summary>
    ''' Bit mask for ggr, shifted right on each call; when it reaches 1, the next call draws a new
    ''' word and resets it to the top bit.
    ''' </summary>
    Private gek As UInteger

    ''' <summary>
    ''' Advances one xorshift step and scales the low 31 bits of the new gei into 0 up to but not
    ''' including maxValue. 4.656612873077393e-10 is 1/2^31, so a masked value of 2^30 with maxValue
    ''' 10 gives 0.5 * 10 = 5. A negative maxValue throws, and 0 always yields 0. The product is
    ''' taken in Double, so it cannot overflow.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Function ggk(ByVal maxValue As Integer) As Integer
        If maxValue < 0 Then
            Throw New Exception(fz.gbx(4952) & maxValue.ToString() & fz.gbx(4956))
        End If
        ' One xorshift step: t = x ^ (x << 11), the words shift down one place, and the new last
        ' word is w ^ (w >> 19) ^ t ^ (t >> 8). Every generator method below repeats this exact
        ' step.
        Dim temp As UInteger = gef Xor (gef << 11)
        gef = geg
        geg = geh
        geh = gei
        gei = (gei Xor (gei >> 19)) Xor (temp Xor (temp >> 8))
        Return CInt(Fix(4.656612873077393e-10 * CInt(gei And &H7FFFFFFFUI) * maxValue))
    End Function


    ''' <summary>
    ''' Clamps ggm's result so that anything outside minValue..maxValue becomes maxValue. ggm's
    ''' exception for minValue &gt; maxValue passes straight through.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Function ggl(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Dim result As Integer = ggm(minValue, maxValue)
        If result < minValue OrElse result > maxValue Then
            Return maxValue
        Else
            Return result
        End If
    End Function


    ''' <summary>
    ''' Maps one step into minValue up to but not including maxValue. The first three state words
    ''' are rotated before the range is known, and gei is updated in both branches, so each call
    ''' consumes exactly one step.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Function ggm(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If minValue > maxValue Then
            Throw New Exception(fz.gbx(4960))
        End If
        Dim temp As UInteger = gef Xor (gef << 11)
        gef = geg
        geg = geh
        geh = gei
        Dim range As Integer = maxValue - minValue
        ' If the Integer difference wraps negative, the span is recomputed in Long and scaled by
        ' all 32 bits of gei times 1/2^32. For minValue = -2147483648 and maxValue = 2147483647,
        ' gei = 2^31 gives 0.5 * 4294967295, truncated to 2147483647, which returns -1.
        If range < 0 Then
            gei = (gei Xor (gei >> 19)) Xor (temp Xor (temp >> 8))
            Return minValue + CInt(Fix(2.3283064365386963e-10 * gei * (CLng(maxValue) - CLng(minValue))))
        End If
        gei = (gei Xor (gei >> 19)) Xor (temp Xor (temp >> 8))
        Return minValue + CInt(Fix(4.656612873077393e-10 * CInt(gei And &H7FFFFFFFUI) * range))
    End Function

    ''' <summary>
    ''' Returns a Double in [0, 1) from the low 31 bits times 1/2^31. The largest masked value,
    ''' 2147483647, gives about 0.9999999995.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Function ggn() As Double

        Dim temp As UInteger = gef Xor (gef << 11)
        gef = geg
        geg = geh
        geh = gei
        gei = (gei Xor (gei >> 19)) Xor (temp Xor (temp >> 8))
        Return 4.656612873077393e-10 * CInt(gei And &H7FFFFFFFUI)

    End Function


    ''' <summary>
    ''' Fills the buffer four bytes per step, low byte first. It works on local copies of the state
    ''' and stores them back at the end, so later calls continue the same stream. A null buffer
    ''' throws at Length, and an empty one leaves the state unchanged.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Sub ggo(ByVal buffer() As Byte)
        Dim state0 As UInteger = gef
        Dim state1 As UInteger = geg
        Dim state2 As UInteger = geh
        Dim state3 As UInteger = gei
        Dim index As Integer = 0
        Dim temp As UInteger
        ' limit = Length - 3 lets the loop run only while four whole bytes fit. For Length 10, the
        ' loop fills 0-3 and 4-7, and the tail below fills 8 and 9 from one more step, dropping
        ' its upper two bytes.
        Dim limit As Integer = buffer.Length - 3
        Do While index < limit
            temp = state0 Xor (state0 << 11)
            state0 = state1
            state1 = state2
            state2 = state3
            state3 = (state3 Xor (state3 >> 19)) Xor (temp Xor (temp >> 8))
            buffer(index) = CByte(state3 And &HFFUI)
            index += 1
            buffer(index) = CByte((state3 >> 8) And &HFFUI)
            index += 1
            buffer(index) = CByte((state3 >> 16) And &HFFUI)
            index += 1
            buffer(index) = CByte((state3 >> 24) And &HFFUI)
            index += 1
        Loop

        If index < buffer.Length Then
            temp = state0 Xor (state0 << 11)
            state0 = state1
            state1 = state2
            state2 = state3
            state3 = (state3 Xor (state3 >> 19)) Xor (temp Xor (temp >> 8))
            buffer(index) = CByte(state3 And &HFFUI)
            index += 1
            If index < buffer.Length Then
                buffer(index) = CByte((state3 >> 8) And &HFFUI)
                index += 1
                If index < buffer.Length Then
                    buffer(index) = CByte((state3 >> 16) And &HFFUI)
                    index += 1
                    If index < buffer.Length Then
                        buffer(index) = CByte((state3 >> 24) And &HFFUI)
                    End If
                End If
            End If
        End If
        gef = state0
        geg = state1
        geh = state2
        gei = state3
    End Sub


    ''' <summary>
    ''' Returns the full 32-bit new gei.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Function ggp() As UInteger

        Dim temp As UInteger = gef Xor (gef << 11)
        gef = geg
        geg = geh
        geh = gei
        gei = (gei Xor (gei >> 19)) Xor (temp Xor (temp >> 8))
        Return gei

    End Function


    ''' <summary>
    ''' Returns the new gei with its top bit cleared, giving 0 through 2147483647.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Function ggq() As Integer

        Dim temp As UInteger = gef Xor (gef << 11)
        gef = geg
        geg = geh
        geh = gei
        gei = (gei Xor (gei >> 19)) Xor (temp Xor (temp >> 8))
        Return CInt(gei And &H7FFFFFFFUI)

    End Function


    ''' <summary>
    ''' Returns one bit per call from a cached word, highest bit first, and True when that bit is 0.
    ''' After the refill sets the mask to 0x80000000, 31 shifts bring it to 1, so one generator step
    ''' serves 32 calls.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Function ggr() As Boolean
        If gek = 1UI Then
            Dim temp As UInteger = gef Xor (gef << 11)
            gef = geg
            geg = geh
            geh = gei
            gei = (gei Xor (gei >> 19)) Xor (temp Xor (temp >> 8))
            gej = gei
            gek = &H80000000UI
            Return (gej And gek) = 0UI
        Else
            gek = gek >> 1
            Return (gej And gek) = 0UI
        End If

    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Sub ilHifFeDUTsZtKIFfN18()

    End Sub

    ''' <summary>
    ''' Timer Elapsed handler. File-time units are 100 ns, so 1000 * 10000 is one second; a tick
    ''' arriving less than a second after the previous one calls ghr(ghs(), 1). geq is updated on
    ''' every tick.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Shared Sub ggs(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        If Math.Abs(Date.Now.ToFileTimeUtc() - geq.ToFileTimeUtc()) < (1000 * 10000) Then
            ghr(ghs(), 1)
        End If
        geq = Date.Now
    End Sub

    ''' <summary>
    ''' Compares count bytes of source and target starting at the given indexes. It returns False
    ''' instead of throwing when either range runs past its array, and returns True for a count of
    ''' 0. The callers use it to check that body bytes 1-8 echo the nonce.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Shared Function ggt(ByVal source As Byte(), ByVal target As Byte(), ByVal sourceIndex As Integer, ByVal targetIndex As Integer, ByVal count As Integer) As Boolean
        If sourceIndex + count > source.Length OrElse targetIndex + count > target.Length Then
            Return False
        End If
        For i As Integer = 0 To count - 1
            If source(sourceIndex + i) <> target(targetIndex + i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Runs after failures in ggw and ggy (CheckFail paths) unless silent. When gnu is set, it
    ''' first handles gnk (optional 30-second timer, then gho on the main window with errors
    ''' ignored) and then shows gof. A set gnk also leads to ghr(ghs(), 1), with errors swallowed,
    ''' whether or not the message branch ran.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Shared Sub ggu(ByVal license As gj)
        If license.gnu Then
            Dim message As String = license.gof
            If license.gnk Then
                If gfc = True Then
                    PBPLEKGLMBIOOAEJGHNHMBOLOLOACEEOCEMJ.BKMHCBFBNOBKGALAOLBHDBHOGGEMGJEMBBDL = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf New PBPLEKGLMBIOOAEJGHNHMBOLOLOACEEOCEMJ().PCCOHNLDJGCKCNPFAHHJBDKLOILGHHPAPJJE), Nothing, gfd, 30000)
                End If
                Try
                    gho(Diagnostics.Process.GetCurrentProcess.MainWindowHandle, False)
                Catch ex As Exception
                End Try
            End If
            ShowMessage(message)
        End If
        If license.gnk = True Then
            Try
                ghr(ghs(), 1)
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Same sequence as ggu, driven by gnw and goh instead. It is used where the reply status is
    ''' non-zero (NoCheckToken paths).
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Shared Sub ggv(ByVal license As gj)
        If license.gnw Then
            Dim message As String = license.goh
            If license.gnk Then
                If gfc = True Then
                    PBPLEKGLMBIOOAEJGHNHMBOLOLOACEEOCEMJ.BKMHCBFBNOBKGALAOLBHDBHOGGEMGJEMBBDL = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf New PBPLEKGLMBIOOAEJGHNHMBOLOLOACEEOCEMJ().PCCOHNLDJGCKCNPFAHHJBDKLOILGHHPAPJJE), Nothing, gfd, 30000)
                End If
                Try
                    gho(Diagnostics.Process.GetCurrentProcess.MainWindowHandle, False)
                Catch ex As Exception
                End Try
            End If
            ShowMessage(message)
        End If
        If license.gnk = True Then
            Try
                ghr(ghs(), 1)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends a request built around a fresh random nonce, then decrypts and parses the reply. It
    ''' returns True only when a new session object and its timer are installed. result is written
    ''' only on failure paths, so on success the caller's value is left as it was. Any exception,
    ''' including a padding error during decryption or a body that is too short, ends in CheckFail.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Shared Function ggw(ByVal key() As Byte, ByVal iv() As Byte, ByVal payload() As Byte, ByVal server As gj, ByVal license As gj, ByRef result As IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ, ByVal silent As Boolean) As Boolean
        Try
            ' The 8-byte nonce comes from the cryptographic generator; the reply must echo it in
            ' body bytes 1-8, which ties the reply to this request.
            Dim generator As RandomNumberGenerator = RandomNumberGenerator.Create()
            Dim nonce As Byte() = New Byte(7) {}
            generator.GetBytes(nonce)
            Dim nonceValue As UInt64 = BitConverter.ToUInt64(nonce, 0)
            Dim idBytes() As Byte = Text.Encoding.Unicode.GetBytes(gia(True, True, True, True, True, True, True))
            Dim lengthBytes As Byte() = BitConverter.GetBytes(payload.Length())
            ' VB array bounds are inclusive, so this is 14 + id + payload bytes: byte 0 = 0, 1-8
            ' nonce, 9 id length, 10-13 payload length in BitConverter order, then the id bytes
            ' and the payload.
            Dim request() As Byte = New Byte(13 + idBytes.Length() + payload.Length()) {}
            request(0) = 0
            Array.Copy(nonce, 0, request, 1, 8)
            ' Convert.ToByte throws once the UTF-16 id exceeds 255 bytes, and the Catch below
            ' turns that into CheckFail.
            request(9) = Convert.ToByte(idBytes.Length())
            Array.Copy(lengthBytes, 0, request, 10, 4)
            Array.Copy(idBytes, 0, request, 14, idBytes.Length())
            Array.Copy(payload, 0, request, 14 + idBytes.Length(), payload.Length())
            Dim client As New gk(server.gly)
            Dim response() As Byte = client.goz(request)
            ' A first byte of 1 is read as a status reply and is checked before any decryption; an
            ' empty or missing reply counts as a failure.
            If response IsNot Nothing AndAlso response.Length > 0 AndAlso response(0) = 1 Then
                result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.NoCheckToken
                If silent = False Then
                    ggv(license)
                End If
                Return False
            ElseIf response Is Nothing OrElse response.Length = 0 Then
                result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.CheckFail
                If silent = False Then
                    ggu(license)
                End If
                Return False
            Else
                Dim decrypted() As Byte = New Byte() {}
                Dim algorithm As SymmetricAlgorithm = fz.gbt()
                ' The algorithm object comes from fz.gbt; only its mode is set here, and the key
                ' and iv are the caller's.
                algorithm.Mode = CipherMode.CBC
                Dim decryptor As ICryptoTransform = algorithm.CreateDecryptor(key, iv)
                Dim output As New MemoryStream()
                Dim cryptoStream As New CryptoStream(output, decryptor, CryptoStreamMode.Write)
                cryptoStream.Write(response, 0, response.Length)
                ' FlushFinalBlock processes the last padded block; without it, the tail of the
                ' plaintext would be missing from output.
                cryptoStream.FlushFinalBlock()
                decrypted = output.ToArray()
                output.Close()
                cryptoStream.Close()
                If license.goo(decrypted) Then
                    Dim input As New MemoryStream(decrypted)
                    Dim reader As New BinaryReader(input)
                    input.Position = 0
                    ' The plaintext starts with an Int32 header length, then the header, and the
                    ' body is everything left. For 100 bytes with a header length of 60, the body
                    ' is 100 - 4 - 60 = 36 bytes. The body needs at least 33 bytes: status, nonce,
                    ' 16-byte Guid, and two Int32 values.
                    Dim header() As Byte = reader.ReadBytes(reader.ReadInt32())
                    Dim body() As Byte = reader.ReadBytes(CInt(input.Length() - 4 - header.Length()))
                    reader.Close()
                    ' A body status of 0 means success. Any other status goes the NoCheckToken
                    ' route, and a nonce mismatch goes the CheckFail route.
                    If body.Length > 0 AndAlso body(0) = 0 Then
                        If ggt(nonce, body, 0, 1, 8) Then
                            Dim guidBytes(15) As Byte
                            Array.Copy(body, 9, guidBytes, 0, 16)
                            Dim sessionId As New Guid(guidBytes)
                            Dim sessionNumber As Integer = BitConverter.ToInt32(body, 25)
                            Dim interval As Integer = BitConverter.ToInt32(body, 29)
                            ' The existing session object's method runs before that object is
                            ' replaced by the new one.
                            If MGFNGCNMMBKNCIGPHKIBMHNAIHPDEDPAJAMJ.BICKCNIBHKCPECJMHFPADDEGCIABEJOFDPGI IsNot Nothing Then
                                MGFNGCNMMBKNCIGPHKIBMHNAIHPDEDPAJAMJ.BICKCNIBHKCPECJMHFPADDEGCIABEJOFDPGI.GFCKEOLPMPCIBGBAFJGJANDPHOHILHJCAJLO()
                            End If
                            MGFNGCNMMBKNCIGPHKIBMHNAIHPDEDPAJAMJ.BICKCNIBHKCPECJMHFPADDEGCIABEJOFDPGI = New MGFNGCNMMBKNCIGPHKIBMHNAIHPDEDPAJAMJ(nonceValue, idBytes, sessionId, sessionNumber, server.gly, interval, license)
                            ' interval is in seconds and is used for both the first delay and the
                            ' period, so 30 means a callback every 30000 ms. A value of 0 fires
                            ' once immediately, because a zero period disables repeats.
                            MGFNGCNMMBKNCIGPHKIBMHNAIHPDEDPAJAMJ.BICKCNIBHKCPECJMHFPADDEGCIABEJOFDPGI.OGIEBGIGPJAGOCKBPJIIDBNHHHMKFCMCFIKE = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf MGFNGCNMMBKNCIGPHKIBMHNAIHPDEDPAJAMJ.BICKCNIBHKCPECJMHFPADDEGCIABEJOFDPGI.FNJHDEDLANNCLPDEIBDNCDHIPBLFEGINHLHJ), Nothing, interval * 1000, interval * 1000)
                            Return True
                        Else
                            result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.CheckFail
                            If silent = False Then
                                ggu(license)
                            End If
                            Return False
                        End If
                    Else
                        result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.NoCheckToken
                        If silent = False Then
                            ggv(license)
                        End If
                        Return False
                    End If
                Else
                    result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.CheckFail
                    If silent = False Then
                        ggu(license)
                    End If
                    Return False
                End If
            End If
        Catch ex As Exception
            result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.CheckFail
            If silent = False Then
                ggu(license)
            End If
            Return False
        End Try
    End Function


    ''' <summary>
    ''' ProcessExit handler registered by ggy. It calls the current session's callback with True and
    ''' swallows errors so that shutdown is not interrupted.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Shared Sub ggx(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If NNOBDDJBOKKJEGJBIECENPCBFODLKEOJHEPG.ELPBDOFEEONOOAPEHGJBACHBICCMAMBCKCOP IsNot Nothing Then
                NNOBDDJBOKKJEGJBIECENPCBFODLKEOJHEPG.ELPBDOFEEONOOAPEHGJBACHBICCMAMBCKCOP.KCMHGPOFJPBIGJEKCANGPLGJPEJLBJPHEBOD(True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same contract as ggw, but the request goes over a NetTcpBinding channel to server.glz, and
    ''' the reply is checked by gj.goq without any decryption. The channel and factory are handed to
    ''' the new session object rather than closed here.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Shared Function ggy(ByVal key() As Byte, ByVal iv() As Byte, ByVal server As gj, ByVal license As gj, ByRef result As IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ, ByVal silent As Boolean) As Boolean
        Try
            If Not ges Then
                ges = True
                AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf ggx
            End If
            Dim generator As RandomNumberGenerator = RandomNumberGenerator.Create()
            Dim nonce As Byte() = New Byte(7) {}
            generator.GetBytes(nonce)
            Dim nonceValue As UInt64 = BitConverter.ToUInt64(nonce, 0)
            Dim idBytes() As Byte = Text.Encoding.Unicode.GetBytes(gia(True, True, True, True, True, True, True))
            Dim machineBytes() As Byte = Text.Encoding.Unicode.GetBytes(Environment.MachineName())
            ' 11 + id + machine name bytes: byte 0 = 0, 1-8 nonce, 9 id length, the id, one byte
            ' for the machine name length, then the UTF-16 machine name. Either length above 255
            ' throws and becomes CheckFail.
            Dim request() As Byte = New Byte(10 + idBytes.Length() + machineBytes.Length()) {}
            request(0) = 0
            Array.Copy(nonce, 0, request, 1, 8)
            request(9) = Convert.ToByte(idBytes.Length())
            Array.Copy(idBytes, 0, request, 10, idBytes.Length())
            request(10 + idBytes.Length()) = Convert.ToByte(machineBytes.Length())
            Array.Copy(machineBytes, 0, request, 11 + idBytes.Length(), machineBytes.Length())

            Dim address As New System.ServiceModel.EndpointAddress(New System.Uri(server.glz), New System.ServiceModel.Channels.AddressHeader() {})
            Dim factory As New System.ServiceModel.ChannelFactory(Of hKbV0NIkrxmjDtgaD7cJbeLP)(New System.ServiceModel.NetTcpBinding(), address)
            Dim channel As hKbV0NIkrxmjDtgaD7cJbeLP = factory.CreateChannel
            Dim response() As Byte = channel.EIGwTGOrLkVIf0FnPhJw9iR(request)
            If response IsNot Nothing AndAlso response.Length > 0 AndAlso response(0) = 1 Then
                result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.NoCheckToken
                If silent = False Then
                    ggv(license)
                End If
                Return False
            ElseIf response Is Nothing OrElse response.Length = 0 Then
                result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.CheckFail
                If silent = False Then
                    ggu(license)
                End If
                Return False
            Else
                ' Unlike ggw, the reply is parsed as received; the header, body layout and offsets
                ' are identical.
                Dim data() As Byte = response


                If gj.goq(data) Then
                    Dim input As New MemoryStream(data)
                    Dim reader As New BinaryReader(input)
                    input.Position = 0
                    Dim header() As Byte = reader.ReadBytes(reader.ReadInt32)
                    Dim body() As Byte = reader.ReadBytes(CInt(input.Length() - 4 - header.Length()))
                    reader.Close()
                    If body.Length > 0 AndAlso body(0) = 0 Then
                        If ggt(nonce, body, 0, 1, 8) Then
                            Dim guidBytes(15) As Byte
                            Array.Copy(body, 9, guidBytes, 0, 16)
                            Dim sessionId As New Guid(guidBytes)
                            Dim sessionNumber As Integer = BitConverter.ToInt32(body, 25)
                            Dim interval As Integer = BitConverter.ToInt32(body, 29)
                            If NNOBDDJBOKKJEGJBIECENPCBFODLKEOJHEPG.ELPBDOFEEONOOAPEHGJBACHBICCMAMBCKCOP IsNot Nothing Then
                                NNOBDDJBOKKJEGJBIECENPCBFODLKEOJHEPG.ELPBDOFEEONOOAPEHGJBACHBICCMAMBCKCOP.MNENCLHJBAHOOHDBOOKFHCAPLEKMFGPJNNCJ()
                            End If
                            NNOBDDJBOKKJEGJBIECENPCBFODLKEOJHEPG.ELPBDOFEEONOOAPEHGJBACHBICCMAMBCKCOP = New NNOBDDJBOKKJEGJBIECENPCBFODLKEOJHEPG(nonceValue, idBytes, sessionId, sessionNumber, server.glz, interval, license, channel, factory)
                            NNOBDDJBOKKJEGJBIECENPCBFODLKEOJHEPG.ELPBDOFEEONOOAPEHGJBACHBICCMAMBCKCOP.OGDBCNHAJKBNFDBJINMPJDNILGPNCLMMMEEA = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf NNOBDDJBOKKJEGJBIECENPCBFODLKEOJHEPG.ELPBDOFEEONOOAPEHGJBACHBICCMAMBCKCOP.KCMHGPOFJPBIGJEKCANGPLGJPEJLBJPHEBOD), Nothing, interval * 1000, interval * 1000)
                            Return True
                        Else
                            result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.CheckFail
                            If silent = False Then
                                ggu(license)
                            End If
                            Return False
                        End If
                    Else
                        result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.NoCheckToken
                        If silent = False Then
                            ggv(license)
                        End If
                        Return False
                    End If
                Else
                    result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.CheckFail
                    If silent = False Then
                        ggu(license)
                    End If
                    Return False
                End If
            End If
        Catch ex As Exception
            result = IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ.CheckFail
            If silent = False Then
                ggu(license)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DoWork handler; it runs a forced reload through gha(True).
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Shared Sub ggz(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        gha(True)
    End Sub

    ''' <summary>
    ''' Loads the stored record once per process unless force is set. gey is raised before the work
    ''' starts, so a second unforced call returns at once. With force, the stored values are never
    ''' adopted: loaded stays False, so the record is always rebuilt and written, and the timer
    ''' setup is skipped.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Shared Sub gha(ByVal force As Boolean)

        If Not gey OrElse force Then
            gey = True
            Dim licenseName As String = ""
            Dim loaded As Boolean = False
            Dim info As gi = Nothing
            Dim parts() As String
            Try
                licenseName = gic(False)

                ' Each reader replaces info only with a record whose glc is strictly higher, so
                ' the order matters only for ties, where the earlier source wins.
                ghe(info, Nothing, licenseName)
                ghf(info, GetType(gg), licenseName)
                ghi(info, Nothing, licenseName)

                If force = False Then
                    If info IsNot Nothing AndAlso info.glg IsNot Nothing AndAlso info.glg.Length > 0 Then
                        ' glg holds three backslash-separated fields, with empty entries dropped.
                        ' Fewer than three fields throws IndexOutOfRangeException, which the Catch
                        ' absorbs, and loaded stays False. glh is Base64 of UTF-16 text.
                        parts = info.glg.Split(New Char() {"\"c}, StringSplitOptions.RemoveEmptyEntries)
                        geu = parts(0).Trim()
                        gev = parts(1).Trim()
                        gew = parts(2).Trim()
                        gex = Text.Encoding.Unicode.GetString(Convert.FromBase64String(info.glh))
                        loaded = True
                    End If
                End If
            Catch ex As Exception
            End Try

            ' When gga returns this value, the stored record is ignored and rebuilt.
            If gga() = 1718264361 Then
                loaded = False
            End If

            ' The record is rebuilt from ghu, ghy and gia, with the last argument False. gex takes
            ' the first non-empty of gfk, gfu and gfi, and otherwise keeps its earlier value. The
            ' record is then written back through ghj.
            If Not loaded Then
                geu = ghu(True, True, True, True, True, True, False)
                gev = ghy(True, True, True, True, True, True, False)
                gew = gia(True, True, True, True, True, True, False)
                If gfk IsNot Nothing AndAlso gfk.Length > 0 Then
                    gex = gfk
                ElseIf gfu IsNot Nothing AndAlso gfu.Length > 0 Then
                    gex = gfu
                ElseIf gfi IsNot Nothing AndAlso gfi.Length > 0 Then
                    gex = gfi
                End If

                If info Is Nothing Then
                    info = New gi()
                End If
                info.glg = geu & fz.gbx(2436) & gev & fz.gbx(2436) & gew
                info.glh = Convert.ToBase64String(Text.Encoding.Unicode.GetBytes(gex))

                ghj(info, GetType(gg), False, licenseName)
            End If

            SyncLock gfa
                If force = False Then
                    ' Only the first unforced call that actually loaded a record starts the 500 ms
                    ' timer and subscribes ghb. gez is checked inside the lock so that concurrent
                    ' calls cannot do this twice.
                    If loaded AndAlso Not gez Then
                        gez = True
                        MOENJOGFPPIEKHCCOIIKABHKGJNLFCGNMKMH.PEOKIMHFPMNNAEHOKLAGHBFDODJLCLJACIBA = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf MOENJOGFPPIEKHCCOIIKABHKGJNLFCGNMKMH.BJGONLJFFCBEHAGICOEODHMNEBEBIGFLHIEB), Nothing, 500, 500)
                        AddHandler IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.HAPAPLKAPEEILJGABKDPGBKDBFCMKLKMPIBB.NCNCPABNEMAPCLGHAOHGDLDONCOFCJOMGNAP, AddressOf ghb
                    End If
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' One-shot handler: on its first call it unsubscribes itself from the event, and gfb makes any
    ''' later call a no-op.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Shared Sub ghb()
        If Not gfb Then
            gfb = True
            Try
                RemoveHandler IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.HAPAPLKAPEEILJGABKDPGBKDBFCMKLKMPIBB.NCNCPABNEMAPCLGHAOHGDLDONCOFCJOMGNAP, AddressOf ghb
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Scores a computed code against license.gmq in six 4-character groups at offsets 0, 5, 10,
    ''' 15, 20 and 25, counting a group only when its flag is set (gmf, gmd, gme, gmk, gmc, gmg in
    ''' that order). A code that is not 29 characters returns False at once. While mismatches exceed
    ''' gms, it retries with ghy, then ghu, then an exact match on ghv. The final test uses
    ''' tolerance, not gms.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Shared Function ghc(ByVal tolerance As Integer, ByVal license As gj) As Boolean
        Dim code As String = gia(license.gmd, license.gme, license.gmk, license.gmc, license.gmf, license.gmg, True)
        If code.Length = 29 Then
            Dim mismatches As Integer = 0
            ' gmq must hold at least 29 characters whenever a flag is set; otherwise Substring
            ' throws, and ghc does not catch it.
            If license.gmf AndAlso license.gmq.Substring(0, 4) <> code.Substring(0, 4) Then
                mismatches += 1
            End If
            If license.gmd AndAlso license.gmq.Substring(5, 4) <> code.Substring(5, 4) Then
                mismatches += 1
            End If
            If license.gme AndAlso license.gmq.Substring(10, 4) <> code.Substring(10, 4) Then
                mismatches += 1
            End If
            If license.gmk AndAlso license.gmq.Substring(15, 4) <> code.Substring(15, 4) Then
                mismatches += 1
            End If
            If license.gmc AndAlso license.gmq.Substring(20, 4) <> code.Substring(20, 4) Then
                mismatches += 1
            End If
            If license.gmg AndAlso license.gmq.Substring(25, 4) <> code.Substring(25, 4) Then
                mismatches += 1
            End If

            ' For example, with gms = 1 and gia giving 2 mismatches, 1 - 2 < 0 moves on to ghy. If
            ' ghy gives 1, no further code is tried, and tolerance 1 passes because 1 - 1 = 0. If
            ' a later code is not 29 characters, the previous count stands.
            If license.gms - mismatches < 0 Then
                code = ghy(license.gmd, license.gme, license.gmk, license.gmc, license.gmf, license.gmg, True)


                If code.Length = 29 Then
                    mismatches = 0
                    If license.gmf AndAlso license.gmq.Substring(0, 4) <> code.Substring(0, 4) Then
                        mismatches += 1
                    End If
                    If license.gmd AndAlso license.gmq.Substring(5, 4) <> code.Substring(5, 4) Then
                        mismatches += 1
                    End If
                    If license.gme AndAlso license.gmq.Substring(10, 4) <> code.Substring(10, 4) Then
                        mismatches += 1
                    End If
                    If license.gmk AndAlso license.gmq.Substring(15, 4) <> code.Substring(15, 4) Then
                        mismatches += 1
                    End If
                    If license.gmc AndAlso license.gmq.Substring(20, 4) <> code.Substring(20, 4) Then
                        mismatches += 1
                    End If
                    If license.gmg AndAlso license.gmq.Substring(25, 4) <> code.Substring(25, 4) Then
                        mismatches += 1
                    End If
                End If

                If license.gms - mismatches < 0 Then
                    code = ghu(license.gmd, license.gme, license.gmk, license.gmc, license.gmf, license.gmg, True)
                    If code.Length = 29 Then
                        mismatches = 0
                        If license.gmf AndAlso license.gmq.Substring(0, 4) <> code.Substring(0, 4) Then
                            mismatches += 1
                        End If
                        If license.gmd AndAlso license.gmq.Substring(5, 4) <> code.Substring(5, 4) Then
                            mismatches += 1
                        End If
                        If license.gme AndAlso license.gmq.Substring(10, 4) <> code.Substring(10, 4) Then
                            mismatches += 1
                        End If
                        If license.gmk AndAlso license.gmq.Substring(15, 4) <> code.Substring(15, 4) Then
                            mismatches += 1
                        End If
                        If license.gmc AndAlso license.gmq.Substring(20, 4) <> code.Substring(20, 4) Then
                            mismatches += 1
                        End If
                        If license.gmg AndAlso license.gmq.Substring(25, 4) <> code.Substring(25, 4) Then
                            mismatches += 1
                        End If
                    End If

                    If license.gms - mismatches < 0 Then
                        ' A whole-string match with ghv clears all mismatches, except when the
                        ' code equals fz.gbx(4964).
                        code = ghv()
                        If license.gmq = code AndAlso code <> fz.gbx(4964) Then
                            mismatches = 0
                        End If
                    End If
                End If
            End If

            If tolerance - mismatches < 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads gfh first, if asked, and then gfg. Since replacement needs a strictly higher glc, a
    ''' tie keeps the gfh record.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Shared Sub ghd(ByRef info As gi, ByVal keyPath As String, ByVal includeAlternate As Boolean)
        If includeAlternate Then
            ghe(info, keyPath, gfh)
        End If
        ghe(info, keyPath, gfg)
    End Sub

    ''' <summary>
    ''' Opens HKCU read-only. With no keyPath, it tries gh.gji and falls back to gh.gjk, appending
    ''' fz.gbx(2436) to the name. The string value named fz.gbx(4968) is parsed with glj and kept if
    ''' it is the first record or has a higher glc. Any error, such as a non-string value failing
    ''' DirectCast, leaves info unchanged.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Shared Sub ghe(ByRef info As gi, ByVal keyPath As String, ByVal name As String)
        Try
            Dim primaryPath As String = gh.gji
            Dim secondaryPath As String = gh.gjk
            Dim subKey As String = name & fz.gbx(2436)

            Dim root As RegistryKey = Nothing
            root = Microsoft.Win32.Registry.CurrentUser
            Dim key As RegistryKey = Nothing
            If keyPath Is Nothing Then
                key = root.OpenSubKey(primaryPath & subKey, False)
                If key Is Nothing Then
                    key = root.OpenSubKey(secondaryPath & subKey, False)
                End If
            Else
                key = root.OpenSubKey(keyPath & subKey, False)
            End If
            If key IsNot Nothing Then
                Dim candidate As New gi()
                candidate.glj(DirectCast(key.GetValue(fz.gbx(4968)), String), gel, gem)
                If info Is Nothing OrElse candidate.glc > info.glc Then
                    info = candidate
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Searches three places in turn: the folder of the path fz.gcb gives for the assembly, the
    ''' Personal folder, and each ready drive whose format and type match the fz.gbx strings. An
    ''' empty or null name falls back to gfg.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Shared Sub ghf(ByRef info As gi, ByVal type As System.Type, ByVal name As String)
        Dim fileName As String = gfg
        If name IsNot Nothing AndAlso name.Length > 0 Then
            fileName = name
        End If

        Try
            If fz.gcb(type.Assembly).ToString().Length > 0 AndAlso File.Exists(fz.gcb(type.Assembly).ToString()) Then
                Dim candidate As New gi()
                Dim content As String = gif(Path.GetDirectoryName(fz.gcb(type.Assembly).ToString()), fileName)
                If content IsNot Nothing AndAlso content.Length > 0 Then
                    candidate.glj(content, gel, gem)
                    If info Is Nothing OrElse candidate.glc > info.glc Then
                        info = candidate
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' The start letter comes from the first UTF-8 byte, always landing in 64..90. For a
            ' name starting with 'A' (65), 65 And 15 = 1, plus 64 gives 65, and ghg then probes
            ' 'B' first. An empty fileName throws here, which skips both the Personal folder and
            ' the drive scans.
            Dim letter As Integer = Text.Encoding.UTF8.GetBytes(fileName)(0)
            letter = letter And 255
            If letter > 26 Then
                letter = letter And 15
            End If
            letter = letter + 64

            ghg(Environment.GetFolderPath(Environment.SpecialFolder.Personal), fileName, letter, info)

            Dim drives() As DriveInfo = DriveInfo.GetDrives()  '驱动器信息
            For r As Integer = 0 To drives.Length() - 1
                ' Errors are caught per drive, so an unready or unreadable drive skips only
                ' itself.
                Try
                    If drives(r).IsReady AndAlso drives(r).DriveFormat = fz.gbx(4972) AndAlso drives(r).DriveType.ToString().ToUpper() = fz.gbx(4976) Then
                        ghg(drives(r).Name, fileName, letter, info)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Probes up to 26 single letters, starting one past startLetter and wrapping from 'Z' (90) to
    ''' 'A' (65). Each letter is combined with fz.gbx(2908) into a search pattern for top-level
    ''' directories of root. The first letter with any match ends the scan whether or not its
    ''' content parses. A GetDirectories error ends the whole scan for that root.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Shared Sub ghg(ByVal root As String, ByVal fileName As String, ByVal startLetter As Integer, ByRef info As gi)
        Try
            Dim letter As Byte = CByte(startLetter)
            Dim attempt As Integer = 0
            For attempt = 0 To 26 - 1
                letter = CByte(letter + 1)
                If letter > 90 Then
                    letter = 65
                End If

                Dim directories() As String = Directory.GetDirectories(root, Text.Encoding.ASCII.GetString(New Byte() {letter}) & fz.gbx(2908))
                If directories IsNot Nothing AndAlso directories.Length > 0 Then
                    Try
                        Dim candidate As New gi()
                        Dim content As String = gif(directories(0), fileName)
                        If content IsNot Nothing AndAlso content.Length > 0 Then
                            candidate.glj(content, gel, gem)
                            If info Is Nothing Then
                                info = candidate
                            End If
                            If candidate.glc > info.glc Then
                                info = candidate
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads gfg before gfh, the reverse of ghd, so on equal glc the gfg record is kept.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Shared Sub ghh(ByRef info As gi, ByVal folder As String, ByVal includeAlternate As Boolean)
        ghi(info, folder, gfg)
        If includeAlternate Then
            ghi(info, folder, gfh)
        End If
    End Sub

    ''' <summary>
    ''' Joins CommonApplicationData, folderPath and name with no separator, so folder values must
    ''' carry their own separators. The bytes from gii are decoded as UTF-16 before glj parses them,
    ''' and any error leaves info unchanged.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Shared Sub ghi(ByRef info As gi, ByVal folder As String, ByVal name As String)
        Try
            Dim folderPath As String = gh.gjl
            If folder IsNot Nothing Then
                folderPath = folder
            End If
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & folderPath & name) Then
                Dim candidate As New gi()
                candidate.glj(Text.Encoding.Unicode.GetString(gii(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & folderPath & name)), gel, gem)
                If info Is Nothing OrElse candidate.glc > info.glc Then
                    info = candidate
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
