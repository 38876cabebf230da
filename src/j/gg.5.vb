Imports ZaltaLor
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG

Namespace Global.j
Partial Friend Class gg
    Inherits LicenseProvider

    Shared Sub New()
        gdz = New Object()
        gfa = New Object()
        gen = ""
        ' The record key is LicenseCrypto's key (cut from the hidden seed) and the IV is cut from the key.
        gel = Protection.LicenseCrypto.GetKey()
        gem = q.fz.gbu(gel)
    End Sub

    ''' <summary>
    ''' Entry for LicenseManager.Validate and IsValid: the engine with no licence data.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        Return GetLicense(context, type, instance, allowExceptions, False, False, False, "", "", Nothing, False, False, False)
    End Function

    ''' <summary>
    ''' The engine. The first call reads the licence record from the registry, the assembly and
    ''' drive folders and the common data folder, as gha does, and marks the licence read. Only a
    ''' licence the engine has validated (AppLicense.IsLicenseValid) gets an answer; otherwise the
    ''' result is Nothing, which LicenseManager turns into a LicenseException. With a valid licence
    ''' getString leaves the request code and keyString's options in LicenseGate.LicenseString,
    ''' applyKey takes keyString (Base64) as the licence data in force, and tryUpdate/update
    ''' encrypt data into LicenseCrypto.StateBytes.
    ''' </summary>
    Friend Overloads Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean,
                                         ByVal trial As Boolean, ByVal getString As Boolean, ByVal applyKey As Boolean,
                                         ByVal keyString As String, ByVal trialNumber As String, ByVal data As Byte(),
                                         ByVal reserved As Boolean, ByVal tryUpdate As Boolean, ByVal update As Boolean) As License
        SyncLock gfa
            If Not AppLicense.IsLicenseRead Then
                Dim info As gi = Nothing
                Try
                    Dim licenseName As String = gic(False)
                    ghe(info, Nothing, licenseName)
                    ghf(info, type, licenseName)
                    ghi(info, Nothing, licenseName)
                Catch ex As Exception
                End Try
                AppLicense.IsLicenseRead = True
            End If
        End SyncLock
        If Not AppLicense.IsLicenseValid Then
            Return Nothing
        End If
        Try
            If getString Then
                Protection.LicenseGate.LicenseString = ghx(True, True, True, True, True, True) & keyString
            End If
            If applyKey Then
                HEGKCDOHFJEHPDODCOGPOBHEDOOPFNNCDNPE = Convert.FromBase64String(keyString)
            End If
            If tryUpdate OrElse update Then
                Protection.LicenseCrypto.StateBytes = Protection.LicenseCrypto.Encrypt(data)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return AppLicense.License
    End Function

    ''' <summary>
    ''' The six licence-string options as "0"/"1" flags, in argument order.
    ''' </summary>
    Friend Shared Function BuildOptions(ByVal ParamArray options As Boolean()) As String
        Return String.Concat(options.Select(Function(o) If(o, "1", "0")))
    End Function

    ''' <summary>
    ''' Encryption under a key authorisation string: the key is the hash of the string and the IV
    ''' the hash of the key, as for the engine's own key.
    ''' </summary>
    Friend Class ShortCrypto
        Private ReadOnly key As Byte()

        Friend Sub New(ByVal keyString As String)
            key = q.fz.gbu(Text.Encoding.Unicode.GetBytes(keyString))
        End Sub

        Friend Function Encrypt(ByVal data As Byte()) As Byte()
            Dim algorithm As SymmetricAlgorithm = q.fz.gbt()
            algorithm.Mode = CipherMode.CBC
            Return algorithm.CreateEncryptor(key, q.fz.gbu(key)).TransformFinalBlock(data, 0, data.Length)
        End Function
    End Class

    ''' <summary>
    ''' Link time stamp of this assembly (PE header), which gha compares with one build's.
    ''' </summary>
    Friend Shared Function gga() As Integer
        Try
            Dim image As Byte() = File.ReadAllBytes(q.fz.gcb(GetType(gg).Assembly))
            Return BitConverter.ToInt32(image, BitConverter.ToInt32(image, 60) + 8)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ' Hardware sources for the request codes (WMI class and property are hidden strings).
    Private Shared Function gja() As String
        Return giw(q.fz.gbx(5152), q.fz.gbx(5156))
    End Function

    Private Shared Function gjb() As String
        Return giw(q.fz.gbx(5160), q.fz.gbx(5164))
    End Function

    Private Shared Function gjc() As String
        Return giw(q.fz.gbx(5160), q.fz.gbx(5168))
    End Function

    Private Shared Function gjd() As String
        Return giw(q.fz.gbx(5160), q.fz.gbx(5172))
    End Function

    Private Shared Function gjf() As String
        Return giw(q.fz.gbx(5176), q.fz.gbx(5180))
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CreateFileW", CharSet:=CharSet.Unicode)>
    Private Shared Function gim(ByVal fileName As String, ByVal access As UInteger, ByVal share As UInteger, ByVal security As IntPtr, ByVal creation As UInteger, ByVal flags As UInteger, ByVal template As IntPtr) As UInteger
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetFileSize")>
    Private Shared Function gik(ByVal handle As UInteger, ByVal sizeHigh As IntPtr) As UInteger
    End Function

    <DllImport("kernel32.dll", EntryPoint:="ReadFile")>
    Private Shared Function gil(ByVal handle As UInteger, ByVal buffer As Byte(), ByVal count As UInteger, ByRef read As UInteger, ByVal overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WriteFile")>
    Private Shared Function gio(ByVal handle As UInteger, ByVal buffer As Byte(), ByVal count As UInteger, ByRef written As UInteger, ByVal overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle")>
    Private Shared Function gip(ByVal handle As UInteger) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetModuleFileNameW", CharSet:=CharSet.Unicode)>
    Private Shared Function ghq(ByVal moduleHandle As IntPtr, ByVal fileName As Text.StringBuilder, ByVal size As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="EnableWindow")>
    Private Shared Function gho(ByVal window As IntPtr, ByVal enable As Boolean) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCurrentProcess")>
    Private Shared Function ghs() As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="TerminateProcess")>
    Private Shared Function ghr(ByVal process As IntPtr, ByVal exitCode As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Where the engine keeps its records: registry paths under HKEY_CURRENT_USER (gji, then gjk)
    ''' and the folder under the common data folder (gjl, with its separators).
    ''' </summary>
    Friend Class gh
        Friend Shared ReadOnly gji As String = "Software\ZaltaLor\"
        Friend Shared ReadOnly gjk As String = "Software\Wow6432Node\ZaltaLor\"
        Friend Shared ReadOnly gjl As String = Path.DirectorySeparatorChar & "ZaltaLor" & Path.DirectorySeparatorChar
    End Class

    ''' <summary>
    ''' Holds the timer a failed check starts; when it fires the program is closed.
    ''' </summary>
    Friend Class PBPLEKGLMBIOOAEJGHNHMBOLOLOACEEOCEMJ
        Friend Shared BKMHCBFBNOBKGALAOLBHDBHOGGEMGJEMBBDL As Threading.Timer

        Friend Sub PCCOHNLDJGCKCNPFAHHJBDKLOILGHHPAPJJE(ByVal state As Object)
            Try
                ghr(ghs(), 1)
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Holds the 500 ms timer gha starts once a record is loaded. Each tick raises the record
    ''' event; once nobody listens the timer stops.
    ''' </summary>
    Friend Class MOENJOGFPPIEKHCCOIIKABHKGJNLFCGNMKMH
        Friend Shared PEOKIMHFPMNNAEHOKLAGHBFDODJLCLJACIBA As Threading.Timer

        Friend Shared Sub BJGONLJFFCBEHAGICOEODHMNEBEBIGFLHIEB(ByVal state As Object)
            If Not RaiseNCNCPABNEMAPCLGHAOHGDLDONCOFCJOMGNAP() Then
                PEOKIMHFPMNNAEHOKLAGHBFDODJLCLJACIBA.Change(-1, -1)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Heartbeat of a session the server gly confirmed (ggw). Each beat sends byte 2, the nonce,
    ''' the session Guid, the session number and the id; a beat without a reply of status 0 stops
    ''' the heartbeat and counts as a failed check.
    ''' </summary>
    Friend Class MGFNGCNMMBKNCIGPHKIBMHNAIHPDEDPAJAMJ
        Friend Shared BICKCNIBHKCPECJMHFPADDEGCIABEJOFDPGI As MGFNGCNMMBKNCIGPHKIBMHNAIHPDEDPAJAMJ
        Friend OGIEBGIGPJAGOCKBPJIIDBNHHHMKFCMCFIKE As Threading.Timer
        Protected ReadOnly request As Byte()
        Protected ReadOnly server As String
        Protected ReadOnly license As gj

        Friend Sub New(ByVal nonce As UInt64, ByVal id As Byte(), ByVal session As Guid, ByVal number As Integer, ByVal server As String, ByVal interval As Integer, ByVal license As gj)
            Dim stream As New MemoryStream()
            Using writer As New BinaryWriter(stream)
                writer.Write(CByte(2))
                writer.Write(nonce)
                writer.Write(session.ToByteArray())
                writer.Write(number)
                writer.Write(id)
            End Using
            request = stream.ToArray()
            Me.server = server
            Me.license = license
        End Sub

        Friend Sub GFCKEOLPMPCIBGBAFJGJANDPHOHILHJCAJLO()
            If OGIEBGIGPJAGOCKBPJIIDBNHHHMKFCMCFIKE IsNot Nothing Then
                OGIEBGIGPJAGOCKBPJIIDBNHHHMKFCMCFIKE.Dispose()
                OGIEBGIGPJAGOCKBPJIIDBNHHHMKFCMCFIKE = Nothing
            End If
        End Sub

        Friend Sub FNJHDEDLANNCLPDEIBDNCDHIPBLFEGINHLHJ(ByVal state As Object)
            Dim reply As Byte() = New gk(server).goz(request)
            If reply Is Nothing OrElse reply.Length = 0 OrElse reply(0) <> 0 Then
                GFCKEOLPMPCIBGBAFJGJANDPHOHILHJCAJLO()
                ggu(license)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The same heartbeat over the WCF channel of ggy. Called with True (process exit) it sends a
    ''' closing beat (byte 3) and closes the channel.
    ''' </summary>
    Friend Class NNOBDDJBOKKJEGJBIECENPCBFODLKEOJHEPG
        Inherits MGFNGCNMMBKNCIGPHKIBMHNAIHPDEDPAJAMJ
        Friend Shared ELPBDOFEEONOOAPEHGJBACHBICCMAMBCKCOP As NNOBDDJBOKKJEGJBIECENPCBFODLKEOJHEPG
        Private ReadOnly channel As hKbV0NIkrxmjDtgaD7cJbeLP
        Private ReadOnly factory As ChannelFactory(Of hKbV0NIkrxmjDtgaD7cJbeLP)

        Friend Property OGDBCNHAJKBNFDBJINMPJDNILGPNCLMMMEEA As Threading.Timer
            Get
                Return OGIEBGIGPJAGOCKBPJIIDBNHHHMKFCMCFIKE
            End Get
            Set(ByVal value As Threading.Timer)
                OGIEBGIGPJAGOCKBPJIIDBNHHHMKFCMCFIKE = value
            End Set
        End Property

        Friend Sub New(ByVal nonce As UInt64, ByVal id As Byte(), ByVal session As Guid, ByVal number As Integer, ByVal server As String, ByVal interval As Integer, ByVal license As gj, ByVal channel As hKbV0NIkrxmjDtgaD7cJbeLP, ByVal factory As ChannelFactory(Of hKbV0NIkrxmjDtgaD7cJbeLP))
            MyBase.New(nonce, id, session, number, server, interval, license)
            Me.channel = channel
            Me.factory = factory
        End Sub

        Friend Sub MNENCLHJBAHOOHDBOOKFHCAPLEKMFGPJNNCJ()
            GFCKEOLPMPCIBGBAFJGJANDPHOHILHJCAJLO()
            Try
                factory.Close()
            Catch ex As Exception
            End Try
        End Sub

        Friend Sub KCMHGPOFJPBIGJEKCANGPLGJPEJLBJPHEBOD(ByVal state As Object)
            Dim closing As Boolean = TypeOf state Is Boolean AndAlso CBool(state)
            Dim beat As Byte() = CType(request.Clone(), Byte())
            If closing Then beat(0) = 3
            Dim reply As Byte() = Nothing
            Try
                reply = channel.EIGwTGOrLkVIf0FnPhJw9iR(beat)
            Catch ex As Exception
            End Try
            If closing Then
                MNENCLHJBAHOOHDBOOKFHCAPLEKMFGPJNNCJ()
            ElseIf reply Is Nothing OrElse reply.Length = 0 OrElse reply(0) <> 0 Then
                MNENCLHJBAHOOHDBOOKFHCAPLEKMFGPJNNCJ()
                ggu(license)
            End If
        End Sub
    End Class

End Class
End Namespace
