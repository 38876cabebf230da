' Builds machine-bound key strings from up to six optional source strings, and also reads assembly
' metadata, shows messages and finds the running executable's path. The key builders ghu, ghy and
' gia share one scheme. Each enabled source string is Unicode-encoded, passed through q.fz.gbu,
' and two chosen bytes are formatted and appended as a group. A disabled source instead gets a
' group derived from the key text built so far. All three builders lock on the shared gdz. ghu and
' ghy can return early through ghz, which re-masks a cached key of at least 29 characters by
' copying its four-character groups at offsets 0, 5, 10, 15, 20 and 25.
Imports ZaltaLor
Imports System.Reflection
Imports System.IO
Imports System.Text

Namespace Global.j
Partial Friend Class gg
    Inherits System.ComponentModel.LicenseProvider
    ''' <summary>
    ''' Lock object shared by the key builders. It must be set before any of them runs, because
    ''' SyncLock on Nothing throws.
    ''' </summary>
    Friend Shared gdz As Object


    ''' <summary>
    ''' Executable path cached by ghp after its first successful lookup. Nothing means no lookup has
    ''' succeeded yet.
    ''' </summary>
    Private Shared gff As String

    ''' <summary>
    ''' Returns one text value from sourceAssembly, chosen by attributeType. For the six assembly
    ''' attribute types it reads the first attribute of that type; for System.Version it uses the
    ''' assembly version; for AssemblyName it uses the simple name. Any other type, or any failure,
    ''' yields "".
    ''' </summary>
    Private Function ghm(ByVal sourceAssembly As System.Reflection.Assembly, ByVal attributeType As System.Type) As String
        Try
            If attributeType Is GetType(System.Reflection.AssemblyCompanyAttribute) Then
                ' Indexing (0) throws when the assembly has no such attribute. The Catch below
                ' turns that into "", so a missing attribute reads the same as an empty one.
                Dim c As System.Reflection.AssemblyCompanyAttribute = _
                 CType(sourceAssembly.GetCustomAttributes(attributeType, False)(0), System.Reflection.AssemblyCompanyAttribute)
                Return c.Company.ToString
            ElseIf attributeType Is GetType(System.Reflection.AssemblyCopyrightAttribute) Then
                Dim c As System.Reflection.AssemblyCopyrightAttribute = _
                 CType(sourceAssembly.GetCustomAttributes(attributeType, False)(0), System.Reflection.AssemblyCopyrightAttribute)
                Return c.Copyright.ToString
            ElseIf attributeType Is GetType(System.Reflection.AssemblyDescriptionAttribute) Then
                Dim c As System.Reflection.AssemblyDescriptionAttribute = _
                 CType(sourceAssembly.GetCustomAttributes(attributeType, False)(0), System.Reflection.AssemblyDescriptionAttribute)
                Return c.Description.ToString
            ElseIf attributeType Is GetType(System.Reflection.AssemblyProductAttribute) Then
                Dim c As System.Reflection.AssemblyProductAttribute = _
                 CType(sourceAssembly.GetCustomAttributes(attributeType, False)(0), System.Reflection.AssemblyProductAttribute)
                Return c.Product.ToString
            ElseIf attributeType Is GetType(System.Reflection.AssemblyTitleAttribute) Then
                Dim c As System.Reflection.AssemblyTitleAttribute = _
                 CType(sourceAssembly.GetCustomAttributes(attributeType, False)(0), System.Reflection.AssemblyTitleAttribute)
                Return c.Title.ToString
            ElseIf attributeType Is GetType(System.Reflection.AssemblyTrademarkAttribute) Then
                Dim c As System.Reflection.AssemblyTrademarkAttribute = _
                 CType(sourceAssembly.GetCustomAttributes(attributeType, False)(0), System.Reflection.AssemblyTrademarkAttribute)
                Return c.Trademark.ToString
            ElseIf attributeType Is GetType(System.Version) Then
                Dim c As System.Version = sourceAssembly.GetName.Version
                ' Version.ToString gives the dotted four-part form, and the two strings
                ' q.fz.gbx(5024) and q.fz.gbx(5028) are then removed from it in that order.
                Return c.ToString.Replace(q.fz.gbx(5024), "").Replace(q.fz.gbx(5028), "")
            ElseIf attributeType Is GetType(System.Reflection.AssemblyName) Then
                Return sourceAssembly.GetName.Name
            End If
        Catch
            Return ""
        End Try
        ' Reached only when attributeType matches none of the listed types.
        Return ""
    End Function
    ''' <summary>
    ''' 顯示訊息
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Friend Shared Sub ShowMessage(ByVal message As String)
        ' The outer Try swallows everything, so callers can treat ShowMessage as unable to throw.
        Try
            Try
                ' Scans every type in gg's own assembly for one carrying an attribute with the
                ' fixed full type name. The first match has the member named by q.fz.gbx(5032)
                ' invoked as a static method with a null target, and display stops there.
                For Each aType As System.Type In GetType(gg).Assembly.GetTypes
                    For Each attr As Object In aType.GetCustomAttributes(False)
                        If attr.GetType.FullName = "AHFMFKIHEOLAAGGAMEBEMIGOFACDKLHOAGPP.AHAECFMDKPDHBEMELAIENJGMLJLPJCOAOFBK" Then
                            aType.InvokeMember(q.fz.gbx(5032), Reflection.BindingFlags.InvokeMethod, Nothing, Nothing, New Object() {message})
                            Return
                        End If
                    Next
                Next
            Catch
            End Try
            ' Runs when no type matched or the scan threw. If MessageBox.Show itself fails, the
            ' message is wrapped between two fixed strings and handed to ghn.
            Try
                MessageBox.Show(message)
            Catch
                ghn(q.fz.gbx(5036) & message & q.fz.gbx(5040))
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Has an empty body, so text handed to it is dropped.
    ''' </summary>
    Friend Shared Sub ghn(ByVal text As String)
    End Sub

    ''' <summary>取得執行檔路徑</summary>
    Private Shared Function ghp() As String
        ' 逐步記錄時，Assembly.GetEntryAssembly() 是 NULL
        Try
            ' Only the first successful call does the lookup; later calls return gff. The Catch
            ' returns "" without setting gff, so a failed call is retried next time.
            If (gff Is Nothing) Then
                Dim aEntryAssembly As [Assembly] = [Assembly].GetEntryAssembly
                Dim sEscapedCodeBase As String
                Dim aUri As System.Uri
                If (aEntryAssembly Is Nothing) Then
                    Try
                        ' With no entry assembly, ghq fills a 260-character buffer, the classic
                        ' Windows path limit. Path.GetFullPath then normalises the result before
                        ' it is cached.
                        Dim sb = New StringBuilder(260)
                        ghq(IntPtr.Zero, sb, sb.Capacity)
                        gff = Path.GetFullPath(sb.ToString)
                        Return gff
                    Catch
                        sEscapedCodeBase = aEntryAssembly.EscapedCodeBase
                        aUri = New Uri(sEscapedCodeBase)
                        If aUri.Scheme = q.fz.gbx(5044) Then
                            gff = ght(sEscapedCodeBase)
                        Else
                            gff = aUri.ToString 'if not "file:" then return URI
                        End If
                        Return gff
                    End Try
                End If
                ' EscapedCodeBase is a URI with escaped characters. When its scheme equals
                ' q.fz.gbx(5044), ght turns it into a local file path; otherwise the URI text
                ' itself is cached.
                sEscapedCodeBase = aEntryAssembly.EscapedCodeBase
                aUri = New Uri(sEscapedCodeBase)
                If aUri.Scheme = q.fz.gbx(5044) Then
                    gff = ght(sEscapedCodeBase)
                Else
                    gff = aUri.ToString 'if not "file:" then return URI
                End If
            End If
            Return gff
        Catch
            Return ""
        End Try
    End Function

    Friend Shared Function ght(ByVal uriText As String) As String
        Dim aUri As System.Uri = New Uri(uriText)
        Return aUri.LocalPath + aUri.Fragment
    End Function

    ''' <summary>
    ''' Builds a key of six groups in a fixed order: MAC, PC name, CPU, hard drive, motherboard,
    ''' alphabet mark. Each flag picks between a group taken from a source string and a group
    ''' derived from the key text so far. The whole build runs under the gdz lock.
    ''' </summary>
    Friend Shared Function ghu(ByVal usePcName As Boolean, ByVal useCpu As Boolean, ByVal useHardDrive As Boolean, ByVal useMotherBoard As Boolean, ByVal useMacAddress As Boolean, ByVal useAlphabetMark As Boolean, ByVal useCache As Boolean) As String
        SyncLock gdz
            ' ghz reads p_Key up to offset 25 plus four characters, which is 29, so a shorter
            ' cached geu would make it throw. Such a cache is ignored and the key is rebuilt.
            If useCache AndAlso Not geu Is Nothing AndAlso geu.Length >= 29 Then
                Return ghz(geu, usePcName, useCpu, useHardDrive, useMotherBoard, useMacAddress, useAlphabetMark)
            End If

            Dim sKey As String = ""
            If useMacAddress = True Then
                ' Unicode encoding gives two bytes per character before q.fz.gbu. Bytes 3 and 11
                ' of its result are each formatted with q.fz.gbx(5048), so that result must be at
                ' least 12 bytes long.
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(giz())) '
                sKey = aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                ' A disabled first group becomes the fixed text q.fz.gbx(5052). It then seeds
                ' every later derived group.
                sKey = q.fz.gbx(5052)
            End If
            If (usePcName) Then
                Dim now As DateTime = System.DateTime.Now
                Dim exTime As Boolean = (System.DateTime.Now > now)

                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(gis())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                ' A disabled source's group is taken from the gbu bytes of the key built so far.
                ' So it depends on every earlier group and on its own position in the key.
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(6).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(7).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useCpu) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(giu())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                ' Index 15 requires q.fz.gbu to return at least 16 bytes here.
                sKey = sKey & aResultBytes(15).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(7).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useHardDrive) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(git())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(2).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(14).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useMotherBoard) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(gjd())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(1).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(9).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            ' The last group gets no trailing q.fz.gbx(884), unlike the five before it.
            If (useAlphabetMark) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(gja())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048))
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(6).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(8).ToString(q.fz.gbx(5048))
            End If

            ' The built key is not written back to geu here, so useCache only helps if geu is
            ' filled elsewhere.
            Return sKey
        End SyncLock
    End Function


    '---------------------------------------------------------------------------

    Friend Shared Function ghv() As String
        ' Returns the fixed string q.fz.gbx(4964).
        Return q.fz.gbx(4964)
    End Function

    ''' <summary>
    ''' Returns the fixed string q.fz.gbx(5056). ghx compares it to choose a key builder.
    ''' </summary>
    Friend Shared Function ghw() As String
        Return q.fz.gbx(5056)
    End Function


    ''' <summary> Get easy Software Key.</summary>
    ''' <param name="usePcName">Pc Name</param>
    ''' <param name="useCpu">Cpu</param>
    ''' <param name="useHardDrive">Hard Drive</param>
    ''' <param name="useMotherBoard">Mother Board</param>
    ''' <param name="useMacAddress">Mac Address</param>
    ''' <param name="useAlphabetMark">Alphabet Mark</param>
    ''' <returns>a string is Software request product key. </returns>
    ''' <remarks></remarks>
    Friend Shared Function ghx(ByVal usePcName As Boolean, ByVal useCpu As Boolean, ByVal useHardDrive As Boolean, ByVal useMotherBoard As Boolean, ByVal useMacAddress As Boolean, ByVal useAlphabetMark As Boolean) As String
        ' When ghw's text equals q.fz.gbx(5060), ghy builds the key; otherwise gia does. Both are
        ' asked to use their caches.
        If ghw() = q.fz.gbx(5060) Then
            Return ghy(usePcName, useCpu, useHardDrive, useMotherBoard, useMacAddress, useAlphabetMark, True)
        Else
            Return gia(usePcName, useCpu, useHardDrive, useMotherBoard, useMacAddress, useAlphabetMark, True)
        End If
    End Function

    ''' <summary> Get Lincense Server(Software) Key. 加上字母標記</summary>
    ''' <returns>a string is Lincense Server product key. </returns>
    ''' <remarks></remarks>
    Friend Shared Function ghy(ByVal usePcName As Boolean, ByVal useCpu As Boolean, ByVal useHardDrive As Boolean, ByVal useMotherBoard As Boolean, ByVal useMacAddress As Boolean, ByVal useAlphabetMark As Boolean, ByVal useCache As Boolean) As String
        ' Follows the same six-group scheme as ghu. It differs only in its cache field gev and in
        ' taking the motherboard group from gjb.
        SyncLock gdz
            ' Uses the same 29-character minimum as ghu, because ghz reads groups up to offset 28.
            If useCache AndAlso Not gev Is Nothing AndAlso gev.Length >= 29 Then
                Return ghz(gev, usePcName, useCpu, useHardDrive, useMotherBoard, useMacAddress, useAlphabetMark)
            End If

            Dim sKey As String = ""
            If useMacAddress = True Then
                ' The MAC group begins the key without a leading separator, so its first
                ' assignment replaces sKey rather than appending.
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(giz())) '
                sKey = aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                sKey = q.fz.gbx(5052)
            End If
            If (usePcName) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(gis())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                ' The fallback bytes 6 and 7 come from the encoded four-group-or-fixed prefix.
                ' They therefore change whenever the MAC group or q.fz.gbx(5052) changes.
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(6).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(7).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useCpu) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(giu())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(15).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(7).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useHardDrive) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(git())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(2).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(14).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useMotherBoard) Then
                ' The motherboard source here is gjb, where ghu uses gjd and gia uses gjc. So the
                ' three builders give different motherboard groups for the same machine.
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(gjb())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(1).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(9).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useAlphabetMark) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(gja())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048))
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(6).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(8).ToString(q.fz.gbx(5048))
            End If

            ' The result is not stored in gev, so the cache check above depends on gev being set
            ' elsewhere.
            Return sKey
        End SyncLock
    End Function
    ''' <summary>
    ''' Re-masks a cached key against a set of flags. Each enabled slot copies its four characters
    ''' from p_Key at a fixed offset. Each disabled slot is recomputed from the text built so far,
    ''' exactly as in the builders. p_Key must therefore hold at least 29 characters.
    ''' </summary>
    Friend Shared Function ghz(ByVal p_Key As String, _
     ByVal usePcName As Boolean, ByVal useCpu As Boolean, ByVal useHardDrive As Boolean, ByVal useMotherBoard As Boolean, ByVal useMacAddress As Boolean, ByVal useAlphabetMark As Boolean) As String

        Dim sKey As String = ""
        If useMacAddress = True Then
            ' Copying four characters assumes each formatted byte pair in p_Key takes exactly four
            ' characters. The separator is then supplied again rather than copied.
            sKey = p_Key.Substring(0, 4) & q.fz.gbx(884)
        Else
            sKey = q.fz.gbx(5052)
        End If
        If (usePcName) Then
            ' Offsets step by five, one four-character group plus one separator. So the groups sit
            ' at 0, 5, 10, 15, 20 and 25.
            sKey = sKey & p_Key.Substring(5, 4) & q.fz.gbx(884)
        Else
            ' Because derived groups depend on the text before them, they are recomputed rather
            ' than copied. A key cached with one set of flags thus yields groups matching this
            ' call's flags.
            Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
            sKey = sKey & aResultBytes(6).ToString(q.fz.gbx(5048))
            sKey = sKey & aResultBytes(7).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
        End If
        If (useCpu) Then
            sKey = sKey & p_Key.Substring(10, 4) & q.fz.gbx(884)
        Else
            Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
            sKey = sKey & aResultBytes(15).ToString(q.fz.gbx(5048))
            sKey = sKey & aResultBytes(7).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
        End If
        If (useHardDrive) Then
            sKey = sKey & p_Key.Substring(15, 4) & q.fz.gbx(884)
        Else
            Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
            sKey = sKey & aResultBytes(2).ToString(q.fz.gbx(5048))
            sKey = sKey & aResultBytes(14).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
        End If
        If (useMotherBoard) Then
            sKey = sKey & p_Key.Substring(20, 4) & q.fz.gbx(884)
        Else
            Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
            sKey = sKey & aResultBytes(1).ToString(q.fz.gbx(5048))
            sKey = sKey & aResultBytes(9).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
        End If
        If (useAlphabetMark) Then
            ' The last group is copied without a trailing separator, matching the builders' final
            ' group.
            sKey = sKey & p_Key.Substring(25, 4)
        Else
            Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
            sKey = sKey & aResultBytes(6).ToString(q.fz.gbx(5048))
            sKey = sKey & aResultBytes(8).ToString(q.fz.gbx(5048))
        End If

        Return sKey
    End Function
    ''' <summary>
    ''' Follows the same six-group scheme as ghu. It differs in its cache field gew, in taking the
    ''' CPU group from giv and in taking the motherboard group from gjc.
    ''' </summary>
    Friend Shared Function gia(ByVal usePcName As Boolean, ByVal useCpu As Boolean, ByVal useHardDrive As Boolean, ByVal useMotherBoard As Boolean, ByVal useMacAddress As Boolean, ByVal useAlphabetMark As Boolean, ByVal useCache As Boolean) As String
        SyncLock gdz
            If useCache AndAlso Not gew Is Nothing AndAlso gew.Length >= 29 Then
                ghz(gew, usePcName, useCpu, useHardDrive, useMotherBoard, useMacAddress, useAlphabetMark)
            End If
            Dim sKey As String = ""
            ' From here on the key is always built from the source strings, with the same byte
            ' positions as ghu.
            If useMacAddress = True Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(giz())) '
                sKey = aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                sKey = q.fz.gbx(5052)
            End If
            If (usePcName) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(gis())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(6).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(7).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useCpu) Then
                ' CPU bytes come from giv here, where ghu and ghy use giu.
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(giv())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(15).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(7).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useHardDrive) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(git())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(2).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(14).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useMotherBoard) Then
                ' Motherboard bytes come from gjc, the third of the three motherboard sources used
                ' across the builders.
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(gjc())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            Else
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(1).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(9).ToString(q.fz.gbx(5048)) & q.fz.gbx(884)
            End If
            If (useAlphabetMark) Then
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(gja())) '
                sKey = sKey & aResultBytes(3).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(11).ToString(q.fz.gbx(5048))
            Else
                ' The fallback alphabet-mark group uses bytes 6 and 8 of the full five-group
                ' prefix. No separator follows it.
                Dim aResultBytes() As Byte = q.fz.gbu(System.Text.Encoding.Unicode.GetBytes(sKey)) '
                sKey = sKey & aResultBytes(6).ToString(q.fz.gbx(5048))
                sKey = sKey & aResultBytes(8).ToString(q.fz.gbx(5048))
            End If

            ' Returns the freshly built key; gew is not updated here.
            Return sKey
        End SyncLock
    End Function

End Class
End Namespace
