''' <summary>Jobs 1 and 5: the start-up gate, the server trial and the offline trial it falls back on.</summary>
<Collection("stand-in")>
Public Class StartupTests

    Private ReadOnly _server As StandInServer

    ''' <summary>
    ''' xUnit injects the shared StandInServer because of the Collection attribute.
    ''' </summary>
    Public Sub New(server As StandInServer)
        _server = server
    End Sub

    <Fact>
    Public Sub ServerRefusesTrial_WindowShowsItsMessageWithClose_AndTheProductMayNotRun()
        ' The server at this URL refuses a trial for the test product code.
        Using p As New TestProduct(_server.Url)
            Dim status As String = Nothing, closeText As String = Nothing, message As String = Nothing
            ' StartUp returns whether the product may run and fills in the window status, the
            ' close button text and the message shown to the user.
            Dim licensed = StartUp(p.Manager, status, closeText, message)

            Assert.False(licensed)
            ' A refusal puts no message in the message output; its text appears only in the
            ' status.
            Assert.Null(message)
            Assert.StartsWith("No trial of '" & p.Config.ProductCode & "' is available", status)
            Assert.Equal("Close", closeText)
        End Using
    End Sub

    <Fact>
    Public Sub ServerUnreachable_OfflineTrialWithContinueTrial_AndTheProductRuns()
        ' When the server cannot be reached, start-up falls back on the offline trial.
        Using p As New TestProduct(StandInServer.Unreachable)
            Dim status As String = Nothing, closeText As String = Nothing, message As String = Nothing
            Dim licensed = StartUp(p.Manager, status, closeText, message)

            Assert.True(licensed)
            ' A first run starts a full 30-day trial.
            Assert.StartsWith("Test Product: offline trial, 30 day(s) left.", status)
            Assert.Equal(status, message)
            Assert.Equal("Continue trial", closeText)
            ' The first run keeps the start in both copies.
            Assert.True(File.Exists(p.TrialPath("FilePath")))
            ' The trial start is kept both in a file and under a registry key.
            Assert.NotNull(Registry.CurrentUser.OpenSubKey(p.TrialPath("RegPath")))
        End Using
    End Sub

    <Fact>
    Public Sub OfflineTrial_CountsWholeDaysFromTheStoredStart()
        Using p As New TestProduct(StandInServer.Unreachable)
            ' The trial started 10.5 days ago, which counts as 10 whole days, so 30 - 10 = 20 days
            ' are left.
            Dim started = DateTimeOffset.UtcNow.AddDays(-10.5)
            ' Both stored copies are given the same start, so they agree.
            p.SetTrial(started, started)
            Dim status As String = Nothing, closeText As String = Nothing

            Assert.True(StartUp(p.Manager, status, closeText))
            Assert.StartsWith("Test Product: offline trial, 20 day(s) left.", status)
        End Using
    End Sub

    <Theory>
    <InlineData("removed copy")>
    <InlineData("altered copy")>
    <InlineData("clock before the start")>
    Public Sub OfflineTrial_Ends(cause As String)
        Using p As New TestProduct(StandInServer.Unreachable)
            Dim now = DateTimeOffset.UtcNow
            ' Each case makes the offline trial refuse. A deleted file with the registry copy kept
            ' is one. Two copies whose starts lie two days apart is another. A stored start three
            ' days ahead of the current clock is the third.
            Select Case cause
                Case "removed copy"
                    p.SetTrial(now, now)
                    File.Delete(p.TrialPath("FilePath"))
                Case "altered copy"
                    p.SetTrial(now, now.AddDays(-2))
                Case Else
                    p.SetTrial(now.AddDays(3), now.AddDays(3))
            End Select

            Dim status As String = Nothing, closeText As String = Nothing
            Assert.False(StartUp(p.Manager, status, closeText))
            ' When the offline trial fails, the status explains that the server was unreachable,
            ' and the product may not run.
            Assert.StartsWith("Could not reach the license server.", status)
            Assert.Equal("Close", closeText)
        End Using
    End Sub

    <Theory>
    <InlineData(503, "{""code"":""busy"",""message"":""Try again later.""}", "busy", True)>
    <InlineData(200, "<html>Blocked by the proxy</html>", "bad_response", True)>
    <InlineData(403, "[""refused""]", "http_403", False)>
    Public Async Function ServerAnswers_5xxAndNonJsonCountAsUnreachable_OtherRefusalsDoNot(
            status As Integer, body As String, code As String, network As Boolean) As Task
        ' The one-shot HttpListener on a free port answers exactly one request with the given
        ' status and body.
        Dim port = StandInServer.FreePort()
        Using listener As New Net.HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            ' GetContext blocks on a worker thread until StartTrialAsync sends its request.
            Dim answer = Task.Run(Sub()
                                      Dim context = listener.GetContext()
                                      Dim bytes = Text.Encoding.UTF8.GetBytes(body)
                                      context.Response.StatusCode = status
                                      context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                      context.Response.Close()
                                  End Sub)
            ' The base URL ends in /v1, and the request path is appended by the manager.
            Using p As New TestProduct("http://127.0.0.1:" & port & "/v1")
                Dim result = Await p.Manager.StartTrialAsync()
                ' Awaiting the listener task makes sure the request was served and lets any error
                ' in the handler fail the test.
                Await answer
                Assert.False(result.Success)
                ' A JSON body supplies its own code, such as "busy". A non-JSON 200 reply becomes
                ' "bad_response". A 403 without a code object becomes "http_403". Only the 5xx
                ' answer and the non-JSON answer count as network errors.
                Assert.Equal(code, result.ErrorCode)
                Assert.Equal(network, result.IsNetworkError)
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function ServerTrial_RefusedByTheServer_StoresNothing() As Task
        Using p As New TestProduct(_server.Url)
            Dim result = Await p.Manager.StartTrialAsync()

            Assert.False(result.Success)
            Assert.False(result.IsNetworkError)
            Assert.Equal("trial_not_available", result.ErrorCode)
            Assert.StartsWith("No trial of '" & p.Config.ProductCode & "' is available", result.Message)
            ' After a refused trial the licence state stays NotActivated, which shows nothing was
            ' written.
            Assert.Equal(LicenseState.NotActivated, p.Manager.CheckLicense().State)
        End Using
    End Function

End Class
