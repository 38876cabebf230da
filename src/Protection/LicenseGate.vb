' Fetches and applies license strings through LicenseEngine.GetLicense and records each step with
' ProtectionMonitor. Each fetch or apply holds the LicenseEngine.gdz lock for the whole sequence:
' reset the shared LicenseString, call the engine, register, validate and complete a monitor
' section, then read the result. The two message helpers show text looked up through
' CryptoProvider.gbx and return False.
Imports ZaltaLor
Namespace Global.Protection

    Class LicenseGate

#Region "LOCKED LICENSE INFORMATION / EXPIRY DATES / KEYS"

        ''' <summary>
        ''' Shared output slot: both GetLicenseString overloads empty it and return what it holds
        ''' after the engine call, reading and writing it only under LicenseEngine.gdz.
        ''' </summary>
        Friend Shared LicenseString As String = ""

        ''' <summary>
        ''' Always returns False once the message has been shown.
        ''' </summary>
        Public Shared Function ShowUpgradeMessage() As Boolean
            LicenseEngine.ShowMessage(CryptoProvider.gbx(5784))
            Return False
        End Function

        Public Shared Function ShowLicenceProblemMessage() As Boolean
            LicenseEngine.ShowMessage(CryptoProvider.gbx(5788))
            Return False
        End Function

#End Region

#Region "GET DEFAULT INFORMATION"

        Public Shared Function GetLicenseString() As String

            SyncLock LicenseEngine.gdz

                ' Reset so a call that sets nothing returns an empty string rather than a value
                ' left by an earlier call.
                LicenseString = String.Empty
                Call New LicenseEngine().GetLicense(Nothing, GetType(XWC4), Nothing, True, False, True, False, "", "", Nothing, False, False, False)

                ' Register, Validate and Complete run in that order for DefaultLicense whether or
                ' not the engine produced a string.
                ProtectionMonitor.GetInstance().Register(ProtectionSection.DefaultLicense)
                ProtectionMonitor.GetInstance().Validate(ProtectionSection.DefaultLicense)
                ProtectionMonitor.GetInstance().Complete(ProtectionSection.DefaultLicense)

                Return LicenseString

            End SyncLock

        End Function

        ''' <summary>
        ''' Follows the same sequence as the parameterless overload, except that the engine's string
        ''' argument is built by LicenseEngine.BuildOptions from the six flags, passed in the order
        ''' declared here.
        ''' </summary>
        Public Shared Function GetLicenseString(ByVal add_license_that_prevent_ecd_upgrade As Boolean _
                                               , ByVal add_license_that_disables_all_crash_dump_reports As Boolean _
                                               , ByVal add_license_that_no_dump_reports_are_compulsory As Boolean _
                                               , ByVal add_license_that_disables_prompts_for_all_dumps As Boolean _
                                               , ByVal add_license_that_disables_all_logging_on_crash_and_now_dumps_set As Boolean _
                                               , ByVal add_license_that_disables_email_from_reports_if_empty_dumps As Boolean _
                                                    ) As String

            SyncLock LicenseEngine.gdz

                LicenseString = String.Empty
                Call New LicenseEngine().GetLicense(Nothing, GetType(XWC4), Nothing, True, False, True, False, LicenseEngine.BuildOptions(add_license_that_prevent_ecd_upgrade,
                                                                                             add_license_that_disables_all_crash_dump_reports,
                                                                                             add_license_that_no_dump_reports_are_compulsory,
                                                                                             add_license_that_disables_prompts_for_all_dumps,
                                                                                             add_license_that_disables_all_logging_on_crash_and_now_dumps_set,
                                                                                             add_license_that_disables_email_from_reports_if_empty_dumps), "", Nothing, False, False, False)

                ProtectionMonitor.GetInstance().Register(ProtectionSection.DefaultLicense)
                ProtectionMonitor.GetInstance().Validate(ProtectionSection.DefaultLicense)
                ProtectionMonitor.GetInstance().Complete(ProtectionSection.DefaultLicense)

                Return LicenseString

            End SyncLock

        End Function


        Public Shared Function ApplyKeyString(ByVal KeyStringInformation As String) As Boolean

            SyncLock LicenseEngine.gdz

                ' A Nothing result returns False before the KeyString section is registered, so
                ' the monitor records only successful applies.
                If New LicenseEngine().GetLicense(Nothing, GetType(XWC4), Nothing, True, False, False, True, KeyStringInformation, "", Nothing, False, False, False) Is Nothing Then
                    Return False
                End If

                ProtectionMonitor.GetInstance().Register(ProtectionSection.KeyString)
                ProtectionMonitor.GetInstance().Validate(ProtectionSection.KeyString)
                ProtectionMonitor.GetInstance().Complete(ProtectionSection.KeyString)
                Return True

            End SyncLock

        End Function

#End Region

        ''' <summary>
        ''' Instances hold no state; every member shown is Shared.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class

End Namespace
