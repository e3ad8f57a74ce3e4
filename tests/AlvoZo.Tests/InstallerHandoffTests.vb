''' <summary>Job 2: the key or licence file that the installer leaves under HKLM.</summary>
<Collection("stand-in")>
Public Class InstallerHandoffTests

    Private ReadOnly _server As StandInServer

    Public Sub New(server As StandInServer)
        _server = server
    End Sub

    <Fact>
    Public Sub KeyOfAnotherProduct_ShownMaskedAndWordedApart_ThenConsumedAndNotTriedAgain()
        Using p As New TestProduct(_server.Url)
            ' The key has another product's prefix and is given in lower case. In the expected
            ' mask the prefix is put in upper case and the key shows only its last four
            ' characters, RSTV.
            p.SetHandoff("PendingLicenseKey", "other-abcde-fgh12-jkmnp-qrstv")
            Dim status As String = Nothing, closeText As String = Nothing

            Assert.False(StartUp(p.Manager, status, closeText))
            Assert.Equal("The license key given to the installer (OTHER-*****-*****-*****-*RSTV) is not a Test Product key (" &
                         p.Config.ProductCode.ToUpperInvariant() & "-...). Please ask for the correct key.", p.Manager.InstallerKeyProblem)
            Assert.StartsWith(p.Manager.InstallerKeyProblem, status)
            Assert.Contains("No trial of", status)
            ' A wrong-product key is removed from the installer's values once it has been read.
            Assert.Null(p.Handoff("PendingLicenseKey"))

            ' The same value left again is not tried again.
            p.SetHandoff("PendingLicenseKey", "other-abcde-fgh12-jkmnp-qrstv")
            ' The same value is written again, and a fresh manager over the same config is
            ' started. It must not report the key, so a value once tried is remembered apart from
            ' the manager object.
            Dim nextStart As New LicenseManager(p.Config)
            StartUp(nextStart, status, closeText)
            Assert.Null(nextStart.InstallerKeyProblem)
        End Using
    End Sub

    <Fact>
    Public Sub KeyRefusedByTheServer_ProblemCarriesItsMessage()
        Using p As New TestProduct(_server.Url)
            p.SetHandoff("PendingLicenseKey", p.Key)
            Dim status As String = Nothing, closeText As String = Nothing

            Assert.False(StartUp(p.Manager, status, closeText))
            Assert.Equal("The license key given to the installer (" & p.Config.ProductCode.ToUpperInvariant() &
                         "-*****-*****-*****-*RSTV) could not be used: No license with this key was found for '" &
                         p.Config.ProductCode & "'.", p.Manager.InstallerKeyProblem)
        End Using
    End Sub

    <Fact>
    Public Sub KeyWithTheServerUnreachable_TriedAgainAtTheNextStart()
        Using p As New TestProduct(StandInServer.Unreachable)
            p.SetHandoff("PendingLicenseKey", p.Key)
            Dim status As String = Nothing, closeText As String = Nothing

            ' With the server unreachable, start-up still succeeds on the offline trial, which is
            ' at its full 30 days. The key is kept so that the next start can try it again.
            Assert.True(StartUp(p.Manager, status, closeText))
            Assert.Contains("could not be activated because the license server was not reachable", status)
            Assert.Contains("offline trial, 30 day(s) left", status)
            Assert.Equal(p.Key, p.Handoff("PendingLicenseKey"))
        End Using
    End Sub

    <Fact>
    Public Sub QuotedMissingFile_ReportedAndKept_UnusableFile_ReportedWithItsReasonAndNotTriedAgain()
        Using p As New TestProduct(_server.Url)
            Dim missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".c2wlic")
            ' The path is wrapped in quotes. The problem must name it without them, and a missing
            ' file is kept for a later start.
            p.SetHandoff("PendingLicenseFile", """" & missing & """")
            Dim status As String = Nothing, closeText As String = Nothing

            Assert.False(StartUp(p.Manager, status, closeText))
            Assert.Equal("The license file given to the installer was not found: " & missing, p.Manager.InstallerKeyProblem)
            Assert.NotNull(p.Handoff("PendingLicenseFile"))

            ' "{}" is a file that exists but is not a license, so this time the reason is given.
            ' The value is removed, and a third start must not report it again.
            File.WriteAllText(missing, "{}")
            Try
                Dim nextStart As New LicenseManager(p.Config)
                Assert.False(StartUp(nextStart, status, closeText))
                Assert.Equal("The license file given to the installer (" & Path.GetFileName(missing) &
                             ") could not be used: This is not a AlvoZo license file.", nextStart.InstallerKeyProblem)
                Assert.Null(p.Handoff("PendingLicenseFile"))
                Dim third As New LicenseManager(p.Config)
                StartUp(third, status, closeText)
                Assert.Null(third.InstallerKeyProblem)
            Finally
                File.Delete(missing)
            End Try
        End Using
    End Sub

End Class
