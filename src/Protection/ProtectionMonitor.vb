Imports IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG

Namespace Global.Protection

    ''' <summary>
    ''' The licence sections LicenseGate runs the engine for.
    ''' </summary>
    Friend Enum ProtectionSection
        DefaultLicense
        KeyString
    End Enum

    ''' <summary>
    ''' Takes a section through the engine's follow-up after a run, as AppLicense does after
    ''' DeserializeLicense. LicenseGate calls Register, Validate and Complete in that order under
    ''' the engine lock, so Register has nothing to note: Validate processes the licence state
    ''' (LicenseReaded once, then InvalidLicense), and Complete reports a changed licence after a
    ''' key string was applied.
    ''' </summary>
    Friend Class ProtectionMonitor

        Private Shared ReadOnly instance As New ProtectionMonitor()

        Friend Shared Function GetInstance() As ProtectionMonitor
            Return instance
        End Function

        Friend Sub Register(ByVal section As ProtectionSection)
        End Sub

        Friend Sub Validate(ByVal section As ProtectionSection)
            AppLicense.ProcessLicense()
        End Sub

        Friend Sub Complete(ByVal section As ProtectionSection)
            If section = ProtectionSection.KeyString Then AppLicense.RaiseLicenseChanged()
        End Sub

    End Class

End Namespace
