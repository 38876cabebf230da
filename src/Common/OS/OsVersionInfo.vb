' Builds plain-text diagnostic reports about the running application, the host machine and the
' loaded modules. The private constructor blocks instances, and the shared constructor runs
' license validation the first time the type is touched, before either report method runs.
' GetInformation produces the full report with application, system and module sections;
' ComputerInformation repeats only the machine and process lines. Both read live values at call
' time, so two calls differ in date, working set and running time.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports ZaltaLor.Common.Math
Imports System.Text
Imports System.Globalization

Namespace Common.OS

    <LicenseProvider(GetType(j.gg))> _
    Public NotInheritable Class OSVersionInfo
        Private Sub New()
            MyBase.New()
        End Sub

        Shared Sub New()
            ' LicenseManager.Validate throws a LicenseException when no valid license is granted,
            ' so a failure here surfaces as a type initialization error on first use.
            LicenseManager.Validate(GetType(OSVersionInfo))
        End Sub


        Public Shared Function GetInformation() As String
            ' GetEntryAssembly returns Nothing when unmanaged code started the process, and the
            ' FullName and Location reads below need a non-Nothing assembly.
            Dim entry_assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
            Dim currentProcess As Process = Process.GetCurrentProcess()
            Dim output As New StringBuilder
            With output
                .AppendLine("Application:")
                .AppendLine(entry_assembly.FullName)
                .AppendLine(String.Format("Build Type: {0}", "Generic"))

                .AppendLine("")
                .AppendLine("System:")
                .AppendLine("")
                .AppendLine(String.Format("Location: {0}", entry_assembly.Location))
                ' The "O" format gives a culture-independent ISO 8601 round-trip timestamp ending
                ' in Z for UTC.
                .AppendLine(String.Format("Start date: {0}", Date.UtcNow.ToString("O", CultureInfo.InvariantCulture)))

                .AppendLine(String.Format("User Name: {0}", Environment.UserName))
                .AppendLine(String.Format("Computer Name: {0}", Environment.MachineName))
                .AppendLine(String.Format("Operating System: {0}", Environment.OSVersion.ToString()))

                .AppendLine(String.Format("Language: {0}", CultureInfo.CurrentCulture.Name))
                .AppendLine(String.Format("Processor Count: {0}", Environment.ProcessorCount.ToString))
                .AppendLine(String.Format("Working Set: {0}", NumberFormats.ValueToByteString(Environment.WorkingSet)))
                .AppendLine(String.Format("Framework Version: {0}", Environment.Version.ToString))
                ' Process.StartTime is local time, so it is subtracted from Date.Now rather than
                ' Date.UtcNow; a run of just over a day prints like 1.02:03:04.5000000.
                .AppendLine(String.Format("Total Running Time: {0}", (Date.Now - System.Diagnostics.Process.GetCurrentProcess.StartTime).ToString))
                .AppendLine("")

                'Output assembly versions
                .AppendLine("Assemblies:")
                .AppendLine("")
                ' Each module adds one line. A missing file adds a "File not found" line instead,
                ' and any other exception leaves that module out without stopping the loop.
                For Each mdl As ProcessModule In currentProcess.Modules
                    Try
                        .AppendLine(String.Format("{0}, FileVersion: {1}, Time: {2}", mdl.FileName, mdl.FileVersionInfo.FileVersion, NumberFormats.ValueToByteString(mdl.ModuleMemorySize)))
                    Catch ex As System.IO.FileNotFoundException
                        .AppendLine(String.Format("{0}: File not found", mdl.ToString()))
                    Catch ex As Exception
                        'Some virtual assemblies read by Process.Modules returns exception
                    End Try
                Next
                .AppendLine("")
                .AppendLine("Application:")
            End With

            Return output.ToString()
        End Function


        Public Shared Function ComputerInformation() As String
            Dim entry_assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
            Dim currentProcess As Process = Process.GetCurrentProcess()
            Dim output As New StringBuilder
            With output
                .AppendLine(String.Format("Start date: {0}", Date.UtcNow.ToString("O", CultureInfo.InvariantCulture)))
                .AppendLine(String.Format("User Name: {0}", Environment.UserName))
                .AppendLine(String.Format("Machine Name: {0}", Environment.MachineName))
                .AppendLine(String.Format("Operating System: {0}", Environment.OSVersion.ToString()))

                .AppendLine(String.Format("Language: {0}", CultureInfo.CurrentCulture.Name))
                .AppendLine(String.Format("Processor Count: {0}", Environment.ProcessorCount.ToString))
                .AppendLine(String.Format("Working Set: {0}", NumberFormats.ValueToByteString(Environment.WorkingSet)))
                .AppendLine(String.Format("Framework Version: {0}", Environment.Version.ToString))
                .AppendLine(String.Format("Total Running Time: {0}", (Date.Now - System.Diagnostics.Process.GetCurrentProcess.StartTime).ToString))
            End With
            Return output.ToString
        End Function

    End Class

End Namespace
