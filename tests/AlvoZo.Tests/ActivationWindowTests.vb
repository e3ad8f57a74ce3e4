Imports System.Reflection
Imports System.Text.Json

''' <summary>Jobs 4, 6, 7, 8, 12, 13 and 14: the activation window and what its buttons call.</summary>
<Collection("stand-in")>
Public Class ActivationWindowTests

    Private ReadOnly _server As StandInServer

    Public Sub New(server As StandInServer)
        _server = server
    End Sub

    ''' <summary>
    ''' This builds a Drive step that only acts on the activation window, because OnWindow returns
    ''' False for any other form. It types the key and then queues the button click through Later.
    ''' Whatever message box or file dialog the click opens then runs from the message loop, so the
    ''' timer keeps ticking and the next steps can reach it.
    ''' </summary>
    Private Shared Function TypeKeyAndClick(key As String, button As String) As Func(Of Form, Boolean)
        Return OnWindow(Sub(w)
                            Ctl(Of TextBox)(w, "txtKey").Text = key
                            Dim target = Ctl(Of Button)(w, button)
                            Later(target, AddressOf target.PerformClick)
                        End Sub)
    End Function

    <Fact>
    Public Sub ActivateOnline_KeyRefusedByTheServer_ShowsItsMessage()
        Using p As New TestProduct(_server.Url)
            Drive(Function() p.Manager.ShowActivationWindow(Nothing),
                  TypeKeyAndClick(p.Key, "btnActivate"),
                  OnMessage(Sub(text) Assert.Equal("No license with this key was found for '" & p.Config.ProductCode & "'.", text)),
                  CloseWindow())
            Assert.Equal(LicenseState.NotActivated, p.Manager.CheckLicense().State)
        End Using
    End Sub

    <Fact>
    Public Sub ActivateOnline_ServerUnreachable_ShowsTheNetworkMessageWithTheOfflineTip()
        ' Unreachable gives a loopback port that was free a moment ago, so the connection itself
        ' fails. That failure must give the network wording, with the offline tip at its end.
        Using p As New TestProduct(StandInServer.Unreachable)
            Drive(Function() p.Manager.ShowActivationWindow(Nothing),
                  TypeKeyAndClick(p.Key, "btnActivate"),
                  OnMessage(Sub(text)
                                Assert.StartsWith("Could not reach the license server.", text)
                                Assert.EndsWith("Tip: without internet, use the offline steps below.", text)
                            End Sub),
                  CloseWindow())
        End Using
    End Sub

    <Fact>
    Public Async Function ActivateOnline_EmptyAndForeignInputRefusedBeforeAnyCall_LegacyKeyGoesToTheLegacyActivator() As Task
        ' The server is unreachable throughout, so each expectation here is about input handled
        ' before any request is sent. " - _ " holds only separators and blanks and counts as no
        ' key at all.
        Using p As New TestProduct(StandInServer.Unreachable)
            Dim empty = Await p.Manager.ActivateOnlineAsync(" - _ ")
            Assert.Equal("Please enter a license key.", empty.Message)

            ' Four groups of four with no product prefix is refused as bad_format while no
            ' LegacyActivator is set. It is not reported as a network error, since nothing was
            ' sent.
            Dim foreign = Await p.Manager.ActivateOnlineAsync("abcd-1234-efgh-5678")
            Assert.Equal("bad_format", foreign.ErrorCode)
            Assert.False(foreign.IsNetworkError)

            Dim given As String = Nothing
            ' A LegacyActivator returns Nothing to accept a key, or the text of its refusal. Here
            ' it accepts keys that end in 5678.
            p.Manager.LegacyActivator = Function(k)
                                            given = k
                                            Return If(k.EndsWith("5678"), Nothing, "Unknown legacy key.")
                                        End Function
            ' The key reaches the activator with its outer blanks trimmed, and the activator's
            ' acceptance makes the result a success.
            Dim legacy = Await p.Manager.ActivateOnlineAsync("  abcd-1234-efgh-5678 ")
            Assert.True(legacy.Success)
            Assert.Equal("abcd-1234-efgh-5678", given)
            ' A refusal from the activator comes back as legacy_error, carrying the activator's
            ' own text as the message.
            Dim refused = Await p.Manager.ActivateOnlineAsync("abcd-1234-efgh-0000")
            Assert.Equal("legacy_error", refused.ErrorCode)
            Assert.Equal("Unknown legacy key.", refused.Message)
        End Using
    End Function

    <Fact>
    Public Sub SaveRequestFile_WritesTheRequestForThisComputer()
        Using p As New TestProduct(_server.Url)
            ' A unique temp name keeps runs apart, and the Finally deletes the file even when an
            ' assertion fails.
            Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".c2wreq")
            Try
                ' The key is typed in lower case, but the saved request must hold p.Key, which is
                ' in upper case. The request's key is therefore expected in upper case.
                Drive(Function() p.Manager.ShowActivationWindow(Nothing),
                      TypeKeyAndClick(p.Key.ToLowerInvariant(), "btnSaveRequest"),
                      OnFileDialog(file),
                      OnMessage(Sub(text) Assert.StartsWith("Request file saved:" & Environment.NewLine & file, text)),
                      CloseWindow())

                Dim request = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(IO.File.ReadAllText(file))
                Assert.Equal("c2wreq-1", request("format"))
                Assert.Equal(p.Key, request("license_key"))
                Assert.Equal(MachineId.GetId(), request("machine_id"))
                Assert.Equal(Environment.MachineName, request("machine_name"))
                Assert.Equal(p.Config.ProductCode, request("product"))
                ' "2.1" is the version TestProduct gives every config. The edition is empty
                ' because IsBeta is left unset in this test.
                Assert.Equal("2.1", request("app_version"))
                Assert.Equal("", request("edition"))
                Assert.InRange(DateTimeOffset.Parse(request("created")), DateTimeOffset.UtcNow.AddMinutes(-1), DateTimeOffset.UtcNow)
            Finally
                IO.File.Delete(file)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SaveOfflineRequest_RefusesAKeyInTheWrongFormat_MarksABetaBuild()
        Using p As New TestProduct(_server.Url, Sub(c) c.IsBeta = True)
            Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".c2wreq")
            Try
                ' A key in the legacy shape cannot make an offline request. It must be refused
                ' without the file being created.
                Dim refused = p.Manager.SaveOfflineRequest("abcd-1234-efgh-5678", file)
                Assert.Equal("bad_format", refused.ErrorCode)
                Assert.False(IO.File.Exists(file))

                ' A leading "License key:" label and blanks in place of dashes must still give
                ' p.Key. In the request, "fghl2" must come out as the FGH12 of p.Key.
                Assert.True(p.Manager.SaveOfflineRequest("License key: " & p.Config.ProductCode & " abcde fghl2 jkmnp qrstv", file).Success)
                Dim request = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(IO.File.ReadAllText(file))
                Assert.Equal(p.Key, request("license_key"))
                ' Setting IsBeta on the config marks the request's edition as "beta".
                Assert.Equal("beta", request("edition"))
            Finally
                IO.File.Delete(file)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PortalLink_WithoutABrowser_CopiesTheAddressAndSaysSo()
        Using p As New TestProduct(_server.Url)
            Drive(Function() p.Manager.ShowActivationWindow(Nothing),
                  OnWindow(Sub(w)
                               Ctl(Of TextBox)(w, "txtKey").Text = p.Key
                               Dim link = Ctl(Of LinkLabel)(w, "lnkPortal")
                               ' OnLinkClicked is protected, so it is invoked through reflection
                               ' with the label's first link, just as a click would raise it.
                               ' Later keeps the message box it leads to outside the tick.
                               Later(link, Sub() GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).
                                   Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))}))
                           End Sub),
                  OnMessage(Sub(text)
                                Assert.Equal("The address was copied to the clipboard:" & Environment.NewLine & p.Config.PortalUrl, text)
                                Assert.Equal(p.Config.PortalUrl, Clipboard.GetText())
                            End Sub),
                  CloseWindow())
        End Using
    End Sub

    <Fact>
    Public Sub ImportLicenseFile_FileThatFailsVerification_ReportedAndNotStored()
        Using p As New TestProduct(_server.Url)
            Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".c2wlic")
            ' The text comes from StatusTests and, going by this test's name, is built to fail
            ' verification. The expected message says so, and LoadText must then find nothing
            ' stored for the product.
            IO.File.WriteAllText(file, StatusTests.AlteredLicenseText(p.Config.ProductCode))
            Try
                Drive(Function() p.Manager.ShowActivationWindow(Nothing),
                      TypeKeyAndClick(p.Key, "btnImport"),
                      OnFileDialog(file),
                      OnMessage(Sub(text) Assert.Equal("The license file is damaged or has been modified.", text)),
                      CloseWindow())
                Assert.Null(LicenseFile.LoadText(p.Config.ProductCode))
            Finally
                IO.File.Delete(file)
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub Help_ShowsTheTransferPartOnlyWithTransferOptions(showTransfer As Boolean)
        ' Both values of ShowTransferOptions are run. The activation and portal parts of the help
        ' must be there each time, and the transfer part only when the option is on.
        Using p As New TestProduct(_server.Url, Sub(c) c.ShowTransferOptions = showTransfer)
            Drive(Function() p.Manager.ShowActivationWindow(Nothing),
                  OnWindow(Sub(w) Later(w, AddressOf Ctl(Of Button)(w, "btnHelp").PerformClick)),
                  OnMessage(Sub(text)
                                Assert.StartsWith("ACTIVATE (with internet)", text)
                                Assert.Contains("upload that file at " & p.Config.PortalUrl, text)
                                Assert.Equal(showTransfer, text.Contains("MOVE THE LICENSE TO ANOTHER COMPUTER"))
                            End Sub),
                  CloseWindow())
        End Using
    End Sub

    <Fact>
    Public Sub KeyBox_EnablesActivateAndTheOfflineGroupForKeysItCanUse()
        Using p As New TestProduct(_server.Url)
            ' An activator is set so that keys in the legacy shape count as usable. It is never
            ' called, since no button is clicked.
            p.Manager.LegacyActivator = Function(k) "not used"
            Drive(Function() p.Manager.ShowActivationWindow(Nothing),
                  OnWindow(Sub(w)
                               Dim key = Ctl(Of TextBox)(w, "txtKey")
                               Dim activate = Ctl(Of Button)(w, "btnActivate")
                               Dim offline = Ctl(Of GroupBox)(w, "grpOffline")
                               ' With the box empty, neither Activate nor the offline group may be
                               ' enabled.
                               Assert.False(activate.Enabled)
                               Assert.False(offline.Enabled)

                               ' A new-format key, even behind a lower-case label and with an
                               ' underscore as a separator, enables Activate and the offline
                               ' group. The transfer group stays disabled.
                               key.Text = "license key: " & p.Config.ProductCode & " abcde_fgh12 jkmnp qrstv"
                               Assert.True(activate.Enabled)
                               Assert.True(offline.Enabled)
                               Assert.False(Ctl(Of GroupBox)(w, "grpTransfer").Enabled)

                               ' A legacy key can only be activated online, so only Activate is
                               ' enabled.
                               key.Text = "abcd-1234-efgh-5678"
                               Assert.True(activate.Enabled)
                               Assert.False(offline.Enabled)

                               ' "abcd-1234" fits neither shape, so Activate is disabled again.
                               key.Text = "abcd-1234"
                               Assert.False(activate.Enabled)
                           End Sub),
                  CloseWindow())
        End Using
    End Sub

    <Fact>
    Public Sub WindowOptions_NoTransferRowShrinksTheWindow_ALongStatusGrowsItsBox()
        Dim heights As New List(Of Integer)
        ' The window is opened once with the transfer row and once without it. heights(0) is the
        ' height with the row shown.
        For Each showTransfer In {True, False}
            Using p As New TestProduct(_server.Url, Sub(c) c.ShowTransferOptions = showTransfer)
                Drive(Function() p.Manager.ShowActivationWindow(Nothing),
                      OnWindow(Sub(w)
                                   Assert.Equal(showTransfer, Ctl(Of GroupBox)(w, "grpTransfer").Visible)
                                   heights.Add(w.ClientSize.Height)
                               End Sub),
                      CloseWindow())
            End Using
        Next
        ' Hiding the transfer row must take exactly 88 pixels off the client height.
        Assert.Equal(88, heights(0) - heights(1))

        Using p As New TestProduct(_server.Url)
            Dim status As New LicenseStatus() With {
                .State = LicenseState.NotActivated,
                .Message = String.Join(" ", Enumerable.Repeat("This status is too long for the box.", 30))}
            Drive(Function() p.Manager.ShowActivationWindow(Nothing, status),
                  OnWindow(Sub(w)
                               ' grow is how far the label grew past its base height of 52. The
                               ' close button must move down from 414 by the same amount. The
                               ' window must grow from heights(0) by that amount too, which makes
                               ' the default config the one with the transfer row shown.
                               Dim grow = Ctl(Of Label)(w, "lblStatus").Height - 52
                               Assert.True(grow > 0)
                               Assert.Equal(414 + grow, Ctl(Of Button)(w, "btnClose").Top)
                               Assert.Equal(heights(0) + grow, w.ClientSize.Height)
                           End Sub),
                  CloseWindow())
        End Using
    End Sub

End Class
