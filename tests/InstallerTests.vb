''' <summary>
''' The library's installer as the installer tools run it, logging to Mono's local event log.
''' </summary>
Public Class InstallerTests

    <Fact>
    Public Sub InstallAndUninstallLogTheirTryAtTheComRegistration()
        Dim lLogs As String = Path.Combine(Path.GetTempPath(), "eventlog_" & Guid.NewGuid().ToString("N"))
        Dim lLibrary As String = New Uri(GetType(BExApplication).Assembly.CodeBase).LocalPath
        Dim lOldType As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")
        Try
            ' Install through Mono's installutil, run by this process's runtime; it takes an
            ' argument beginning with "/" for an option, so the library is named from its folder.
            Dim lStart As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName, _
                                               """" & Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), "installutil.exe") & """ " & Path.GetFileName(lLibrary))
            lStart.WorkingDirectory = Path.GetDirectoryName(lLibrary)
            lStart.UseShellExecute = False
            lStart.RedirectStandardOutput = True
            lStart.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & lLogs
            Using lInstallUtil As Process = Process.Start(lStart)
                lInstallUtil.StandardOutput.ReadToEnd()
                lInstallUtil.WaitForExit()
                Assert.Equal(0, lInstallUtil.ExitCode)
            End Using

            ' Mono's installutil runs Install for /u as well, so the uninstall is run here as the
            ' tool runs it: each RunInstaller type of the assembly, with a context and a state.
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & lLogs)
            For Each lType As Type In GetType(BExApplication).Assembly.GetTypes().Where(Function(t) t.GetCustomAttributes(GetType(ComponentModel.RunInstallerAttribute), False).Length > 0)
                Using lInstaller As Installer = CType(Activator.CreateInstance(lType), Installer)
                    lInstaller.Context = New InstallContext()
                    lInstaller.Uninstall(New Hashtable())
                End Using
            Next

            Dim lEntries As EventLogEntry()
            Using lLog As New EventLog("Application")
                lEntries = lLog.Entries.Cast(Of EventLogEntry)().Where(Function(e) e.Source = "BExAnalyzer").ToArray()
            End Using
            Assert.Equal(4, lEntries.Length)
            Assert.Equal(EventLogEntryType.Information, lEntries(0).EntryType)
            Assert.StartsWith("Trying to Register " & lLibrary & " (", lEntries(0).Message)
            Assert.Equal(EventLogEntryType.Error, lEntries(1).EntryType)
            Assert.Equal(1, lEntries(1).InstanceId)
            Assert.Equal("Registration of BEXAPI did not succeed", lEntries(1).Message.Trim())
            Assert.StartsWith("Trying to UnRegister " & GetType(BExApplication).Assembly.Location & " (", lEntries(2).Message)
            Assert.Equal(EventLogEntryType.Error, lEntries(3).EntryType)
            Assert.Equal("Un-Registering of BEXAPI did not succeed", lEntries(3).Message.Trim())
        Finally
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", lOldType)
            If Directory.Exists(lLogs) Then Directory.Delete(lLogs, True)
        End Try
    End Sub

End Class
