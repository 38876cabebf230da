' Derives a machine-bound key string by collecting hardware identifiers, encrypting the text and
' turning the first 16 bytes of the result into a grouped code. gic and gid share the same
' pipeline: prefix with gen, encrypt with gib, format 16 bytes, wrap, then insert separators. gid
' stores its result in gfh and gic stores its result in gfg, so callers must read those fields
' only after the matching call. Each hardware lookup runs its query once and caches the result in
' a shared field guarded by its own flag. The class also holds helpers that read and write named
' streams beside a file, read whole files and check RSA signatures.
Imports ZaltaLor
Imports System.ComponentModel
Imports System.Management
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Runtime.CompilerServices
Imports System.Net.NetworkInformation
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Xml

Namespace Global.j
Partial Friend Class gg
    Inherits LicenseProvider

#Region "Declare Variables"
    ''' <summary>
    ''' Prefix mixed into both keys when non-empty. It must not be Nothing before gic(True) or gid
    ''' run, because both read its Length.
    ''' </summary>
    Friend Shared gen As String
#End Region

#Region "Generate Machine Key"
    ''' <summary>
    ''' Encrypts the UTF-16 bytes of text in CBC mode with the algorithm from q.fz.gbt() and returns
    ''' Base64. The key and IV arrays are created the same way on every call, so equal input gives
    ''' equal output, which keeps the derived keys repeatable.
    ''' </summary>
    Friend Shared Function gib(ByVal text As String) As String
        Dim keyBytes As Byte() = New Byte(31) {}
        Dim ivBytes As Byte() = New Byte(15) {}
        Dim algorithm As SymmetricAlgorithm = q.fz.gbt()
        algorithm.Mode = CipherMode.CBC
        Dim encryptor As ICryptoTransform = algorithm.CreateEncryptor(keyBytes, ivBytes)
        Dim buffer As MemoryStream = New MemoryStream()
        Dim cryptoStream As CryptoStream = New CryptoStream(buffer, encryptor, CryptoStreamMode.Write)
        Dim plainBytes As Byte() = Encoding.Unicode.GetBytes(text)
        cryptoStream.Write(plainBytes, 0, plainBytes.Length)
        ' FlushFinalBlock writes the padded last block. Without it, buffer.ToArray() would miss
        ' the tail of the ciphertext.
        cryptoStream.FlushFinalBlock()
        Dim cipherBytes As Byte() = buffer.ToArray()
        buffer.Close()
        cryptoStream.Close()
        Return Convert.ToBase64String(cipherBytes)
    End Function

    ''' <summary>
    ''' When remember is True, gid runs first only to refresh gfh; its return value is not used
    ''' here. The result is cached in gfg.
    ''' </summary>
    Friend Shared Function gic(ByVal remember As Boolean) As String
        If (remember) Then
            gid()
        End If

        Dim key As String = q.fz.gbx(5064)
        If remember AndAlso gen.Length > 0 Then
            key = gen + key
        End If

        key = gib(key)
        ' Base64 text is ASCII, so in UTF-16 every second byte of these 16 is zero, and only the
        ' first 8 Base64 characters shape the code. The loop needs at least 16 bytes.
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(key)
        key = ""
        For index = 0 To 15
            key += bytes(index).ToString(q.fz.gbx(5048))
        Next

        key = q.fz.gbx(5068) + key + q.fz.gbx(5072)
        ' The inserts run in increasing order, so each later index counts the separators already
        ' added. With a one-character separator, the groups between inserts are 14-9-1 = 4
        ' characters long.
        key = key.Insert(9, q.fz.gbx(884))
        key = key.Insert(14, q.fz.gbx(884))
        key = key.Insert(19, q.fz.gbx(884))
        key = key.Insert(24, q.fz.gbx(884))
        If (remember) Then gfg = key
        Return key
    End Function

    ''' <summary>
    ''' Picks the identifier source in order: gex if it is at least 29 characters long, else git,
    ''' then gjb, then gis, else empty. A later source is tried only when the earlier call throws.
    ''' </summary>
    Friend Shared Function gid() As String
        gfh = ""
        If (gex IsNot Nothing AndAlso gex.Length >= 29) Then
            gfh = gex
        Else
            Try
                gfh = git()
            Catch
                Try
                    gfh = gjb()
                Catch
                    Try
                        gfh = gis()
                    Catch
                        gfh = ""
                    End Try

                End Try
            End Try

        End If
        ' The fixed suffix is appended even when every source failed, so the encrypted text is
        ' never empty.
        gfh += q.fz.gbx(5076)

        If gen.Length > 0 Then
            gfh = gen + gfh
        End If
        gfh = gib(gfh)
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(gfh)
        gfh = ""
        For index = 0 To 15
            gfh += bytes(index).ToString(q.fz.gbx(5048))
        Next

        gfh = q.fz.gbx(5068) + gfh + q.fz.gbx(5072)
        gfh = gfh.Insert(9, q.fz.gbx(884))
        gfh = gfh.Insert(14, q.fz.gbx(884))
        gfh = gfh.Insert(19, q.fz.gbx(884))
        gfh = gfh.Insert(24, q.fz.gbx(884))
        Return gfh
    End Function

    ''' <summary>
    ''' Wraps gir so that any exception becomes a return value of 0 instead of propagating.
    ''' </summary>
    Friend Shared Function gie(ByVal path As String, ByVal streamName As String, ByVal text As String) As UInteger
        Try
            Dim written As UInteger = gir(text, path, streamName)
            Return written
        Catch
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Wraps giq and returns an empty string when the stream cannot be opened or read.
    ''' </summary>
    Friend Shared Function gif(ByVal path As String, ByVal streamName As String) As String
        Try
            Dim content As String = giq(path, streamName)
            Return content
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Builds an RSA object of the given key size from its XML form. FromXmlString errors reach the
    ''' caller.
    ''' </summary>
    Friend Shared Function gig(ByVal xml As String, ByVal keySize As Integer) As ChilkatRsa
        Dim rsa As ChilkatRsa = New ChilkatRsa(keySize)
        rsa.FromXmlString(xml)
        Return rsa
    End Function

    Friend Shared Function gih(ByVal rsa As ChilkatRsa, ByVal hash As Byte(), ByVal signature As Byte()) As Boolean
        Return rsa.VerifyHash(hash, signature)
    End Function

    ''' <summary>
    ''' Reads the entire file into memory. CInt throws OverflowException for files larger than
    ''' Integer.MaxValue bytes.
    ''' </summary>
    Friend Shared Function gii(ByVal path As String) As Byte()
        Using stream As FileStream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim offset = 0
            Dim length As Long = stream.Length
            Dim remaining As Integer = CInt(length)
            Dim buffer As Byte() = New Byte(remaining - 1) {}

            ' Read may return fewer bytes than requested, so the loop advances offset until
            ' remaining reaches zero.
            While remaining > 0
                Dim readCount As Integer = stream.Read(buffer, offset, remaining)
                offset += readCount
                remaining -= readCount
            End While

            Return buffer
        End Using
    End Function
    Public Shared Sub gij(ByVal path As String, ByVal data As Byte())
        ' FileMode.Create truncates an existing file before writing.
        Using stream As FileStream = New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.Read)
            stream.Write(data, 0, data.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Opens a stream named by joining path, a separator and streamName. A handle of
    ''' UInteger.MaxValue counts as failure and throws with the path as the message, which gif turns
    ''' into an empty string.
    ''' </summary>
    Private Shared Function giq(ByVal path As String, ByVal streamName As String) As String
        Dim handle As UInteger = gim(path + q.fz.gbx(5080) + streamName, 2147483648UI, 1UI, IntPtr.Zero, 3UI, 0UI, IntPtr.Zero)
        If handle <> UInteger.MaxValue Then
            Dim size As UInteger = gik(handle, IntPtr.Zero)
            ' The buffer is sized from gik's reported size, and the bytes are decoded as ASCII.
            Dim content = New Byte(CLng(size) - 1) {}
            Dim readCount As UInteger = 0
            gil(handle, content, size, readCount, IntPtr.Zero)
            gip(handle)
            Return Encoding.ASCII.GetString(content, 0, content.Length)
        Else
            Throw New Exception(path)
        End If

    End Function

    Private Shared Function gir(ByVal text As String, ByVal path As String, ByVal streamName As String) As UInteger
        Dim written As UInteger = 0
        Dim content As Byte() = Encoding.ASCII.GetBytes(text)
        Dim handle As UInteger = gim(path + q.fz.gbx(5080) + streamName, 1073741824UI, 2UI, IntPtr.Zero, 2UI, 0UI, IntPtr.Zero)
        Dim success As Boolean = gio(handle, content, CUInt(content.Length), written, IntPtr.Zero)
        ' The handle is closed before success is checked, so it is released on both outcomes.
        gip(handle)
        ' Returns 33 when the write reports failure, and otherwise the number of bytes written.
        If (Not success) Then Return 33
        Return written
    End Function

    ''' <summary>
    ''' Set after the first run of gis, even if the query threw, so the query is never repeated.
    ''' </summary>
    Private Shared gfj As Boolean
    Private Shared Function gis() As String
        If Not gfj Then
            Try
                Dim value As String = String.Empty
                Dim managementClass As ManagementClass = New ManagementClass(q.fz.gbx(5084))
                Dim instances As ManagementObjectCollection = managementClass.GetInstances()
                ' Keeps the first instance whose property converts to a non-empty string.
                ' Instances that throw are skipped.
                For Each item As ManagementObject In instances
                    If value = String.Empty Then
                        Try
                            value = item.Properties(q.fz.gbx(5088)).Value.ToString
                            If value.Length = 0 Then
                                value = String.Empty
                            Else
                                Exit For
                            End If

                        Catch
                        End Try

                    End If

                Next

                gfi = value
            Catch

            End Try
            gfj = True
        End If

        ' In Visual Basic, Nothing compares equal to String.Empty, so an unset gfi is normalised
        ' to "".
        If gfi = String.Empty Then gfi = ""
        Return gfi
    End Function

    Private Shared gfl As Boolean
    Private Shared Function git() As String
        ' The flag is set before the query, so a failing query is not retried on later calls.
        If Not gfl Then
            gfl = True
            Try
                Dim instances As ManagementObjectCollection = giy(q.fz.gbx(5092))
                ' Concatenates three properties. gix takes each one from the first instance where
                ' it can be read.
                gfk = gix(instances, q.fz.gbx(5096)) + gix(instances, q.fz.gbx(1748)) + gix(instances, q.fz.gbx(5100))
            Catch

            End Try

            If gfk = String.Empty Then gfk = ""
        End If

        Return gfk
    End Function

    Private Shared gfm As String
    Private Shared gfn As Boolean
    Private Shared Function giu() As String
        If Not gfn Then
            Try
                Dim value As String = gjf()
                If value.Length = 0 Then
                    value = String.Empty
                    Dim adapterClass As ManagementClass = New ManagementClass(q.fz.gbx(5104))
                    Dim adapters As ManagementObjectCollection = adapterClass.GetInstances()
                    For Each adapter As ManagementObject In adapters
                        If value <> String.Empty Then
                            Exit For
                        End If

                        Try
                            ' An adapter qualifies only when the first property is present and
                            ' True and the second is non-empty. The first match ends the loop on
                            ' the next pass.
                            If adapter(q.fz.gbx(5108)) IsNot Nothing AndAlso DirectCast(adapter(q.fz.gbx(5108)), Boolean) AndAlso adapter(q.fz.gbx(5112)) IsNot Nothing AndAlso adapter(q.fz.gbx(5112)).ToString.Length > 0 Then
                                value = adapter(q.fz.gbx(5112)).ToString.ToUpper
                                ' Upper-casing and removing the separator make this value match
                                ' the plain form that giv produces.
                                value = value.Replace(q.fz.gbx(5080), "")
                            End If
                        Catch

                        End Try

                    Next
                End If
                gfm = value
            Catch

            End Try
            gfn = True
        End If

        If gfm = String.Empty Then gfm = ""
        Return gfm
    End Function

    Private Shared gfo As String
    Private Shared gfp As Boolean
    ''' <summary>
    ''' Among Ethernet and FastEthernet interfaces with IPv4, picks the physical address that also
    ''' appears in the search results and has the lowest IPv4 index. It falls back to giu when there
    ''' is no match or an exception occurs.
    ''' </summary>
    Private Shared Function giv() As String
        If Not gfp Then
            Try
                Dim addresses As New List(Of String)()
                Dim searcher As New ManagementObjectSearcher(q.fz.gbx(5116))
                For Each item As ManagementObject In searcher.Get()
                    If item(q.fz.gbx(5120)).ToString.Contains(q.fz.gbx(5124)) Then
                        ' Separators are stripped so the entries compare equal to
                        ' PhysicalAddress.ToString(), which gives hex digits with no separators.
                        Dim address As String = item(q.fz.gbx(5128)).ToString.Replace(q.fz.gbx(5080), "")
                        addresses.Add(address)
                    End If

                Next

                Dim bestAddress As String = ""
                Dim bestIndex As Integer = Integer.MaxValue
                For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                    If adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse adapter.NetworkInterfaceType = NetworkInterfaceType.FastEthernetFx OrElse adapter.NetworkInterfaceType = NetworkInterfaceType.FastEthernetT Then
                        If adapter.Supports(NetworkInterfaceComponent.IPv4) Then
                            Dim physicalAddress As String = adapter.GetPhysicalAddress().ToString()
                            If addresses.Contains(physicalAddress) Then
                                Dim properties As IPv4InterfaceProperties = adapter.GetIPProperties().GetIPv4Properties()
                                If properties IsNot Nothing Then
                                    If properties.Index < bestIndex Then
                                        bestIndex = properties.Index
                                        bestAddress = physicalAddress
                                    End If

                                End If

                            End If

                        End If

                    End If

                Next

                Dim result As String = ""
                If bestAddress.Length > 0 Then
                    ' Splits the address into two-character pairs, for example "001122334455"
                    ' gives 00, 11, 22, 33, 44, 55, with the gbx(884) text placed between the
                    ' pairs.
                    For index = 0 To bestAddress.Length \ 2 - 1
                        If index > 0 Then result += q.fz.gbx(884)
                        result += bestAddress.Substring(index * 2, 2)
                    Next

                    gfo = result
                Else
                    gfo = giu()
                End If

            Catch
                gfo = giu()
            End Try
            gfp = True
            If gfo = String.Empty Then gfo = ""
        End If

        Return gfo
    End Function

    ''' <summary>
    ''' Runs a new query on each call and returns the first value that converts without an
    ''' exception. That value can be empty, because Exit For follows any successful ToString.
    ''' </summary>
    Friend Shared Function giw(ByVal className As String, ByVal propertyName As String) As String
        Dim value As String = ""
        Try
            Dim managementClass As New ManagementClass(className)
            Dim instances As ManagementObjectCollection = managementClass.GetInstances()
            For Each item As ManagementObject In instances

                If value = "" Then
                    Try
                        ' A missing or null property makes ToString throw, and the catch moves on
                        ' to the next instance.
                        value = item.Item(propertyName).ToString
                        Exit For
                    Catch
                        value = ""
                    End Try
                End If

            Next
        Catch
            value = ""
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Works like giw but on a collection the caller supplies, so one query can serve several
    ''' property lookups.
    ''' </summary>
    Friend Shared Function gix(ByVal instances As ManagementObjectCollection, ByVal propertyName As String) As String
        Dim value As String = ""
        Try
            For Each item As ManagementObject In instances
                If value = "" Then
                    Try
                        value = item(propertyName).ToString
                        Exit For
                    Catch
                        value = ""
                    End Try

                End If

            Next

        Catch
            value = ""
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Query exceptions are not caught here. git and giz catch them.
    ''' </summary>
    Friend Shared Function giy(ByVal className As String) As ManagementObjectCollection
        Dim managementClass As ManagementClass = New ManagementClass(className)
        Return managementClass.GetInstances()
    End Function

    Private Shared gfq As String
    Private Shared gfr As Boolean
    ''' <summary>
    ''' Cached like git. If the query fails, the cached value is "", and that empty result is
    ''' returned on every later call.
    ''' </summary>
    Private Shared Function giz() As String
        If Not gfr Then
            Try
                gfr = True
                Dim instances As ManagementObjectCollection = giy(q.fz.gbx(5132))
                ' Concatenates four properties, each taken from the first instance where it can be
                ' read. A property that cannot be read adds nothing.
                gfq = gix(instances, q.fz.gbx(1748)) + gix(instances, q.fz.gbx(5136)) + gix(instances, q.fz.gbx(5140)) + gix(instances, q.fz.gbx(5144))
            Catch
                gfq = ""
            End Try
        End If

        Return gfq
    End Function

#End Region

End Class
End Namespace
