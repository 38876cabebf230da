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
    ''' DeserializeLicense: Register notes the section, Validate processes the licence state
    ''' (LicenseReaded once, then InvalidLicense), and Complete reports a changed licence after a
    ''' key string was applied.
    ''' </summary>
    Friend Class ProtectionMonitor

        Private Shared ReadOnly instance As New ProtectionMonitor()
        Private ReadOnly registered As New HashSet(Of ProtectionSection)

        Friend Shared Function GetInstance() As ProtectionMonitor
            Return instance
        End Function

        Friend Sub Register(ByVal section As ProtectionSection)
            SyncLock registered
                registered.Add(section)
            End SyncLock
        End Sub

        Friend Sub Validate(ByVal section As ProtectionSection)
            If registered.Contains(section) Then AppLicense.ProcessLicense()
        End Sub

        Friend Sub Complete(ByVal section As ProtectionSection)
            SyncLock registered
                If registered.Remove(section) AndAlso section = ProtectionSection.KeyString Then AppLicense.RaiseLicenseChanged()
            End SyncLock
        End Sub

    End Class

End Namespace
