' Manages the application's license state through shared members only: reading it lazily, storing
' new license data and raising events when it is processed or changed. The License property and
' both SetTrialLicense overloads hand data to the current LicenseContext and then call
' ProcessLicense. ProcessLicense raises LicenseReaded once, invokes marked methods found by
' reflection, and then raises InvalidLicense. Both InvalidLicense and LicenseChanged hold their
' raise for a 2-second retry timer while no handler is attached, so a subscriber that arrives late
' still gets one call. The shared lock object gdy guards the timer fields and the lazy read.
Imports ZaltaLor
Imports MLMDBBase.AppBase
Imports iRing.Utilities.License
Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports iRing.Utilities.Security
Imports iRing.Aegis.Base
Imports System.Reflection
Imports System.Xml.Serialization
Imports iRing.Utilities.IO

Namespace Global.IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG
Friend Class AppLicense


    ''' <summary>
    ''' Created once in the shared constructor, and the License property returns this same instance.
    ''' </summary>
    Private Shared m_License As DMJHBPBOCLIPMNFDCIHCKLDLBMHPALMKDFPC
    ''' <summary>
    ''' License 是否有效
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared IsLicenseValid As Boolean

    ''' <summary>
    ''' 已嘗試讀取過 License
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared IsLicenseRead As Boolean

#Region "敬請別任意更動下方這段程式"

    '--------------請勿任意更動下方程式---------------敬請感謝
    '可由軟體自行檢查 License 狀態的設計者
    Friend Shared InvalidLicenseTimer As Threading.Timer

    Friend Shared LicenseChangedTimer As Threading.Timer

    Friend Delegate Sub LicenseEventHandler()

    Friend Shared Event InvalidLicense As LicenseEventHandler

    Friend Shared Event LicenseReaded As LicenseEventHandler

    ''' <summary>
    ''' Set before LicenseReaded is raised, so a handler that calls back into ProcessLicense skips
    ''' the reflection scan instead of repeating it.
    ''' </summary>
    Friend Shared LicenseReadedRaised As Boolean
    Public Delegate Sub LicenseChangedEventHandler()
    Public Shared Event LicenseChanged As LicenseChangedEventHandler

    ''' <summary>
    ''' With a handler attached, any pending retry timer is stopped and the event is raised at once.
    ''' Without one, a timer is started, first firing after 2000 ms and then every 2000 ms, until a
    ''' tick finds a handler. Repeated calls with no handler reuse the existing timer.
    ''' </summary>
    Friend Shared Sub RaiseLicenseChanged()
        SyncLock gdy
            If LicenseChangedEvent Is Nothing Then
                If LicenseChangedTimer Is Nothing Then
                    LicenseChangedTimer = _
                        New Threading.Timer(AddressOf LicenseChangedTimer_Tick, Nothing, 1000 * 2, 1000 * 2)
                End If
            Else
                If Not LicenseChangedTimer Is Nothing Then
                    ' Change(-1, -1) disables both the due time and the period, so no further
                    ' ticks are scheduled before the field is cleared.
                    LicenseChangedTimer.Change(-1, -1)
                    LicenseChangedTimer = Nothing
                End If

                RaiseEvent LicenseChanged()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ticks that find no handler do nothing and leave the timer running. The first tick that finds
    ''' a handler stops the timer and raises the event a single time.
    ''' </summary>
    Friend Shared Sub LicenseChangedTimer_Tick(ByVal state As Object)
        SyncLock gdy
            ' The timer check guards against a tick that was already queued when
            ' RaiseLicenseChanged cleared the timer, which would otherwise raise the event twice.
            If Not LicenseChangedEvent Is Nothing AndAlso Not LicenseChangedTimer Is Nothing Then
                LicenseChangedTimer.Change(-1, -1)
                LicenseChangedTimer = Nothing

                RaiseEvent LicenseChanged()
            End If
        End SyncLock
    End Sub

#End Region

#Region "處理 License 事件 - 敬請保持原狀，請勿任意更動"

    Friend Shared Sub ProcessLicense()

        ' The reflection scan runs only on the first call, but the InvalidLicense step below runs
        ' on every call.
        If LicenseReadedRaised = False Then
            LicenseReadedRaised = True
            RaiseEvent LicenseReaded()

            Dim FromName = iRing.EAGLFNHPHGHPCCCFGHAKCAGCEBLADGKDGAAECAAKFFAAOHKDJNKEEFIGOEGDGFGMCMOCAAKHIOEPNKJ.FOENPJFMAAGMLABAKNFNKIMNPNNNOOMC.Dmb69oh9f7W86aq2(&H7D0)
            Dim FromValue = iRing.METHPMGLLOJEFFNIEGLMAOEMMMHBHNLFELAII(IMEGMGFIHHCMHENNKGAP.ALGGCAONBADGECGLENLFOJOHAOBFFCMBPMAIC0409.dJjUb9Uwioh, FromName)

            Try

                ' Only types whose own attributes include one whose type name equals FromName and
                ' whose Feature equals FromValue are searched further.
                For Each t In GetType(iRing.EAGLFNHPHGHPCCCFGHAKCAGCEBLADGKDGAAECAAKFFAAOHKDJNKEEFIGOEGDGFGMCMOCAAKHIOEPNKJ.FOENPJFMAAGMLABAKNFNKIMNPNNNOOMC).Assembly.GetTypes()

                    Dim attributes As Object() = t.GetCustomAttributes(False) 'true 表示屬性繼承

                    Dim IsAttribute As Boolean = False
                    For i As Integer = 0 To attributes.Length - 1
                        If attributes(i).GetType.FullName = FromName AndAlso CType(attributes(i), System.Reflection.ObfuscationAttribute).Feature = FromValue Then
                            IsAttribute = True
                            Exit For
                        End If
                    Next

                    If IsAttribute = False Then
                        Continue For
                    End If

                    ' GetMethods returns only public members. Matching methods are invoked with no
                    ' target and no arguments, which suits static parameterless methods. A method
                    ' with two matching attributes is invoked twice.
                    Dim mifs As MethodInfo() = t.GetMethods()

                    For Each mif As MethodInfo In mifs
                        attributes = mif.GetCustomAttributes(False) 'true 表示屬性繼承

                        For i As Integer = 0 To attributes.Length - 1
                            If attributes(i).GetType.FullName = FromName AndAlso CType(attributes(i), System.Reflection.ObfuscationAttribute).Feature = FromValue Then
                                mif.Invoke(Nothing, New Object() {})
                            End If
                        Next

                    Next

                Next

            Catch

            End Try
        End If

        '開啟檢查 License 狀態的 Timer
        SyncLock gdy
            ' The same handler-or-retry timer pattern as RaiseLicenseChanged, applied to
            ' InvalidLicense.
            If Not InvalidLicenseEvent Is Nothing Then
                If Not InvalidLicenseTimer Is Nothing Then
                    InvalidLicenseTimer.Change(-1, -1)
                    InvalidLicenseTimer = Nothing
                End If

                RaiseEvent InvalidLicense()
            ElseIf InvalidLicenseTimer Is Nothing Then
                InvalidLicenseTimer = _
                    New Threading.Timer(AddressOf InvalidLicenseTimer_Tick, Nothing, 1000 * 2, 1000 * 2)
            End If
        End SyncLock
    End Sub

    Friend Shared Sub InvalidLicenseTimer_Tick(ByVal state As Object)
        SyncLock gdy
            If Not InvalidLicenseEvent Is Nothing AndAlso Not InvalidLicenseTimer Is Nothing Then

                InvalidLicenseTimer.Change(-1, -1)
                InvalidLicenseTimer = Nothing

                RaiseEvent InvalidLicense()
            End If
        End SyncLock
    End Sub

#End Region

    ''' <summary>
    ''' 取得 License
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property License() As DMJHBPBOCLIPMNFDCIHCKLDLBMHPALMKDFPC
        Get

            SyncLock gdy

                '若尚未讀取過 License，則讀取並處理
                If Not (IsLicenseValid OrElse IsLicenseRead) Then
                    ' Runs only while both flags are False. Nothing in this class sets either
                    ' flag, so they depend on code outside it.
                    LicenseManager.CurrentContext.DeserializeLicense(GetType(DMJHBPBOCLIPMNFDCIHCKLDLBMHPALMKDFPC), _
                                          Nothing, True, False, _
                                          False, False, _
                                          "", "", Nothing, _
                                          False, False, _
                                          False)
                    ' ProcessLicense takes gdy again. A nested SyncLock on the same thread does
                    ' not block, because Monitor locks can be re-entered.
                    ProcessLicense()
                End If

                Return m_License
            End SyncLock

        End Get
    End Property

    ''' <summary>
    ''' Reads the file and passes the path on, so the update file below is also written.
    ''' </summary>
    Public Shared Sub SetLicense(ByVal licensePath As String)
        SetLicense(ReadLicenseFromFile(licensePath), licensePath)
    End Sub
    ''' <summary>
    ''' With no path, only the temporary license file is written and the update file is skipped.
    ''' </summary>
    Public Shared Sub SetLicense(ByVal licenseData As Byte())
        SetLicense(licenseData, Nothing)
    End Sub
    Public Shared Sub SetLicense(ByVal licenseData As Byte(), ByVal licensePath As String)
        Try
            Dim context As LicenseContext = LicenseManager.CurrentContext
            If context IsNot Nothing Then
                ' Stores the data as a Base64 string under the license type's saved key. Any
                ' failure is ignored so that the file writes below still run.
                context.SetSavedLicenseKey(GetType(DMJHBPBOCLIPMNFDCIHCKLDLBMHPALMKDFPC), Convert.ToBase64String(licenseData))
            End If
        Catch
        End Try

        Dim tempFilePath As String = CommonPath.TempFolder_License

        Try
            Dim tempLicensePath As String = LicensePath_Temp(tempFilePath)
            WriteLicenseToFile(tempLicensePath, licenseData)

            ' The update file has two lines: the original path, then Base64 of the zipped license
            ' bytes.
            If licensePath IsNot Nothing Then
                Dim tempUpdateLicensePath As String = LicenseUpdatePath_Temp(tempFilePath)
                File.WriteAllLines(tempUpdateLicensePath, New String() {licensePath, Convert.ToBase64String(Zip(licenseData))})
            End If


        Catch
            ' Any failure in the writes above triggers a second attempt at a fallback path. That
            ' second attempt also runs when the temporary file was written and only the update
            ' file failed.
            Try

                Dim licensePath1 As String = LicensePath_1(tempFilePath)
                WriteLicenseToFile(licensePath1, licenseData)

            Catch
            End Try
        End Try

    End Sub
    '取得目前執行中的授權碼
    Public Shared Function GetLicense() As Byte()

        Return HEGKCDOHFJEHPDODCOGPOBHEDOOPFNNCDNPE

    End Function

    ''' <summary>
    ''' Passes number in the position where the License property passes an empty string, and passes
    ''' True where that call passes False. ProcessLicense then raises the events.
    ''' </summary>
    Public Shared Sub SetTrialLicense(ByVal number As String)

        SyncLock gdy

            Dim context As LicenseContext

            context = LicenseManager.CurrentContext
            context.DeserializeLicense(GetType(DMJHBPBOCLIPMNFDCIHCKLDLBMHPALMKDFPC), _
                                          Nothing, True, True, _
                                          False, False, _
                                          "", number, Nothing, _
                                          False, False, _
                                          False)

            '檢查並處理 License
            ProcessLicense()
        End SyncLock

    End Sub

    ''' <summary>
    ''' 設定試用授權
    ''' </summary>
    ''' <param name="licenseData"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetTrialLicense(ByVal licenseData As Byte())

        SyncLock gdy

            Dim context As LicenseContext

            context = LicenseManager.CurrentContext
            ' Identical to the number overload, except the raw bytes go in the data position and
            ' the number position is left empty.
            context.DeserializeLicense(GetType(DMJHBPBOCLIPMNFDCIHCKLDLBMHPALMKDFPC), _
                                          Nothing, True, True, _
                                          False, False, _
                                          "", "", licenseData, _
                                          False, False, _
                                          False)

            '檢查並處理 License
            ProcessLicense()
        End SyncLock
    End Sub

    ''' <summary>
    ''' All state is shared, so creating an instance has no effect.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Starts every flag as False and leaves both timers absent, so the first read or event begins
    ''' from a clean state.
    ''' </summary>
    Shared Sub New()
        InvalidLicenseTimer = Nothing
        LicenseChangedTimer = Nothing
        LicenseReadedRaised = False

        m_License = New DMJHBPBOCLIPMNFDCIHCKLDLBMHPALMKDFPC
        IsLicenseValid = False
        IsLicenseRead = False

    End Sub

End Class
End Namespace
