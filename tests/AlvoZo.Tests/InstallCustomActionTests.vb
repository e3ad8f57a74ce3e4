''' <summary>Job 15: the custom action run in its host, Mono's installutil.</summary>
Public Class InstallCustomActionTests

    <Fact>
    Public Sub AfterInstall_WritesTheManifestIntoEachYearFrom2025_StoppingAtTheFirstMissingYear()
        Dim appData = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim bundle = Path.Combine(appData, "Autodesk", "ApplicationPlugins", "REVtoWIN.bundle")
        ' 2027 is left out on purpose. The manifest must reach 2025 and 2026, and the gap must
        ' stop the walk before 2028.
        For Each folder In {"2025", "2026", "2028"}
            Directory.CreateDirectory(Path.Combine(bundle, folder))
        Next
        Try
            ' installutil reads an argument that starts with "/" as an option: the path is relative.
            Dim host As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe InstallCustomAction.dll") With {
                .UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
            ' The custom action finds the plugin bundle through APPDATA. Pointing it at the temp
            ' folder keeps the run off the real profile.
            host.EnvironmentVariables("APPDATA") = appData
            ' MONO_IOMAP=all lets Mono map the backslash paths the action builds onto this file
            ' system.
            host.EnvironmentVariables("MONO_IOMAP") = "all"
            Using installutil = Process.Start(host)
                installutil.WaitForExit()
                Assert.Equal(0, installutil.ExitCode)
            End Using

            Assert.True(File.Exists(Path.Combine(bundle, "2025", "AlvoZo.addin")))
            ' The manifest must name the DLL under its own year's folder, given as a backslash
            ' path built from APPDATA.
            Assert.Contains("<Assembly>" & appData & "\Autodesk\ApplicationPlugins\REVtoWIN.bundle\2026\AlvoZo\Contents\REV2WIN.dll</Assembly>",
                            File.ReadAllText(Path.Combine(bundle, "2026", "AlvoZo.addin")))
            Assert.False(File.Exists(Path.Combine(bundle, "2028", "AlvoZo.addin")))
        Finally
            Directory.Delete(appData, True)
        End Try
    End Sub

End Class
