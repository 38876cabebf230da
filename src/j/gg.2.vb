' Saves one license text, produced by license.glo(gel, gem), to several places so a copy survives
' if others are lost: HKCU registry keys, the owner assembly's folder, a lettered folder under
' Documents and under each qualifying drive root, and a file under CommonApplicationData. ghj
' drives the writes and calls ghk to pick a lettered folder under a given root. Every write step
' has its own empty Catch, so a failure in one place never stops the later ones.
Imports ZaltaLor
Imports System.IO

Imports System.Management
Imports System.Reflection
Imports System.Security
Imports System.Text

Imports System.Security.Cryptography

Imports iRing.Utilities

Namespace Global.j
Partial Friend Class gg
    Inherits System.ComponentModel.LicenseProvider



    Friend Shared Sub ghj(ByRef license As gi, ByVal ownerType As Type, ByVal writeBase As Boolean, ByVal name As String)

        ' keyName falls back to gfg when name is Nothing or empty, and names the registry subkey,
        ' the folder files and the CommonApplicationData file.
        Dim keyName As String
        keyName = gfg
        If (name IsNot Nothing) AndAlso (name.Length > 0) Then keyName = name


        ' When writeBase is True, the same text is also stored under a subkey built from gfh,
        ' before the keyName copy.
        If writeBase = True Then

            Try

                Dim rootPath As String
                Dim subPath As String
                Dim rootKey As Microsoft.Win32.RegistryKey
                Dim licenseKey As Microsoft.Win32.RegistryKey

                rootPath = gg.gh.gji
                subPath = gfh & q.fz.gbx(2436)
                rootKey = Microsoft.Win32.Registry.CurrentUser
                licenseKey = rootKey.OpenSubKey(rootPath & subPath, False)


                ' The key is opened read-only first and created only if missing, then reopened
                ' writable so SetValue works either way.
                If licenseKey Is Nothing Then
                    rootKey = Microsoft.Win32.Registry.CurrentUser
                    licenseKey = rootKey.CreateSubKey(rootPath & subPath)
                End If

                rootKey = Microsoft.Win32.Registry.CurrentUser
                licenseKey = rootKey.OpenSubKey(rootPath & subPath, True)

                If licenseKey IsNot Nothing Then
                    Dim licenseText As String
                    licenseText = license.glo(gel, gem)
                    licenseKey.SetValue(q.fz.gbx(4968), licenseText)
                    licenseKey.Close()
                End If

            Catch

            End Try

        End If

        Try

            Dim rootPath As String
            Dim subPath As String
            Dim rootKey As Microsoft.Win32.RegistryKey
            Dim licenseKey As Microsoft.Win32.RegistryKey

            rootPath = gg.gh.gji
            subPath = keyName & q.fz.gbx(2436)
            rootKey = Microsoft.Win32.Registry.CurrentUser
            licenseKey = rootKey.OpenSubKey(rootPath & subPath, False)

            If licenseKey Is Nothing Then
                rootKey = Microsoft.Win32.Registry.CurrentUser
                licenseKey = rootKey.CreateSubKey(rootPath & subPath)
            End If

            rootKey = Microsoft.Win32.Registry.CurrentUser
            licenseKey = rootKey.OpenSubKey(rootPath & subPath, True)

            If licenseKey IsNot Nothing Then
                Dim licenseText As String
                licenseText = license.glo(gel, gem)
                licenseKey.SetValue(q.fz.gbx(4968), licenseText)
                licenseKey.Close()
            End If

        Catch

        End Try


        Try

            ' Writes only when the path from gcb is non-empty and names an existing file; gie
            ' receives that file's directory.
            If q.fz.gcb(ownerType.Assembly).ToString.Length > 0 Then
                If System.IO.File.Exists(q.fz.gcb(ownerType.Assembly).ToString) = True Then

                    gg.gie(Path.GetDirectoryName(q.fz.gcb(ownerType.Assembly).ToString), keyName, license.glo(gel, gem))

                End If
            End If

        Catch
        End Try


        Try

            Dim letter As Integer

            ' Derives the starting letter from keyName's first UTF-8 byte: any byte above 26 keeps
            ' its low four bits, then 64 is added, giving 64 to 79. For "Lic", 76 And 15 = 12,
            ' plus 64 = 76. An empty keyName makes index 0 throw, so the outer Catch skips the
            ' Documents and drive writes.
            letter = System.Text.Encoding.UTF8.GetBytes(keyName)(0)
            letter = letter And 255
            If letter > 26 Then letter = letter And 15
            letter = letter + 64

            Dim licenseText As String
            licenseText = license.glo(gel, gem)

            gg.ghk(System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments), keyName, licenseText, letter)

            '寫入所有可用磁盤
            Dim drives As System.IO.DriveInfo()
            drives = System.IO.DriveInfo.GetDrives

            ' Only ready drives whose format and uppercased type string match the two gbx values
            ' get a copy; a failing drive is skipped.
            For Each drive As IO.DriveInfo In drives
                Try

                    If drive.IsReady = True Then
                        If drive.DriveFormat = q.fz.gbx(4972) Then
                            If drive.DriveType.ToString.ToUpper = q.fz.gbx(4976) Then

                                gg.ghk(drive.Name, keyName, licenseText, letter)

                            End If
                        End If
                    End If

                Catch
                End Try
            Next

        Catch
        End Try

        '文件形式 - 公用註冊表
        Try
            Dim stream As FileStream

            ' FileMode.Create truncates an existing file; the text is written as UTF-16 bytes with
            ' no byte-order mark.
            stream = New FileStream(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & gg.gh.gjl & keyName, FileMode.Create, FileAccess.ReadWrite)
            Dim bytes As Byte()
            bytes = System.Text.Encoding.Unicode.GetBytes(license.glo(gel, gem))
            stream.Write(bytes, 0, bytes.Length)

            stream.Close()
        Catch
        End Try


    End Sub


    Private Shared Sub ghk(ByVal root As String, ByVal name As String, ByVal data As String, ByVal start As Integer)

        Try

            Dim letter As Byte
            letter = start

            '遍历 A-Z 文件夹
            For index As Integer = 0 To 25

                ' The letter is incremented before use and wraps from 90 ('Z') to 65 ('A'), so the
                ' 26 passes try each letter once, starting one after start; start 76 tries 'M'
                ' first and 'L' last.
                letter = letter + 1
                If letter > 90 Then letter = 65

                Dim folders As String()
                folders = System.IO.Directory.GetDirectories(root, System.Text.Encoding.ASCII.GetString({letter}) & q.fz.gbx(2908))

                If (folders IsNot Nothing) AndAlso (folders.Length > 0) Then

                    Try
                        ' Only the first matching folder is used; success ends the loop, while a
                        ' throw from gie moves on to the next letter.
                        gg.gie(folders(0), name, data)
                        Exit For

                    Catch
                    End Try

                End If

            Next

        Catch
        End Try

    End Sub
End Class

End Namespace
