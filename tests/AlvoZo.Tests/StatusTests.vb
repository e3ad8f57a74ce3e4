''' <summary>Jobs 3, 9, 10 and 11: the licence status, and what stays behind the licence.</summary>
<Collection("stand-in")>
Public Class StatusTests

    Private ReadOnly _server As StandInServer

    Public Sub New(server As StandInServer)
        _server = server
    End Sub

    ''' <summary>An envelope of the right format whose signature does not fit its payload.</summary>
    Friend Shared Function AlteredLicenseText(productCode As String) As String
        ' The payload is real JSON with a key of the new format under the upper-cased product
        ' code, so every check before the signature passes.
        Dim payload = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(
            "{""license_key"":""" & productCode.ToUpperInvariant() & "-ABCDE-FGH12-JKMNP-QRSTV"",""product"":""" & productCode & """}"))
        ' The signature has 256 bytes, all set to 1, so it does not fit the payload.
        Dim signature = Convert.ToBase64String(Enumerable.Repeat(CByte(1), 256).ToArray())
        ' The format tag "c2wlic-1" lets Verify get as far as the signature check.
        Return "{""format"":""c2wlic-1"",""payload"":""" & payload & """,""signature"":""" & signature & """}"
    End Function

    <Fact>
    Public Sub WithoutFile_NotActivated_ALegacyLicenceTextIsShownInstead()
        Using p As New TestProduct(_server.Url)
            Dim status = p.Manager.CheckLicense()
            Assert.Equal(LicenseState.NotActivated, status.State)
            Assert.Equal("Test Product is not activated on this computer.", status.Message)
            ' With no file, there is no current licence.
            Assert.Null(p.Manager.CurrentLicense())

            ' LegacyStatusText is a delegate that DisplayStatus calls when no licence file is
            ' active. Its text is put into the "existing license" message.
            p.Manager.LegacyStatusText = Function() "valid until 31.12.2027"
            Dim shown = p.Manager.DisplayStatus()
            ' DisplayStatus reports LegacyLicensed, while CheckLicense alone still reports
            ' NotActivated.
            Assert.Equal(LicenseState.LegacyLicensed, shown.State)
            Assert.StartsWith("Test Product: running on your existing license (LicenseSpring), valid until 31.12.2027.", shown.Message)
        End Using
    End Sub

    <Fact>
    Public Sub StoredFileThatFailsVerification_Invalid_AFailingLegacyTextLeavesThat()
        Using p As New TestProduct(_server.Url)
            ' The altered envelope is saved under the product code, so CheckLicense finds it and
            ' fails to verify it.
            LicenseFile.Save(p.Config.ProductCode, AlteredLicenseText(p.Config.ProductCode))
            ' CStr(Nothing) is Nothing, so Trim throws NullReferenceException. The test shows the
            ' exception is caught and the Invalid status is kept.
            p.Manager.LegacyStatusText = Function() CStr(Nothing).Trim()

            Dim status = p.Manager.DisplayStatus()
            Assert.Equal(LicenseState.Invalid, status.State)
            Assert.Equal("The license file is damaged or has been modified.", status.Message)
            Assert.Null(p.Manager.CurrentLicense())
        End Using
    End Sub

    <Fact>
    Public Async Function ReleaseOnline_WithoutLicence_RefusedAndTheTransferRowStaysDisabled() As Task
        Using p As New TestProduct(_server.Url)
            ' Drive opens the activation window and applies the scripted steps in order: first it
            ' inspects the controls, then it closes the window.
            Drive(Function() p.Manager.ShowActivationWindow(Nothing),
                  OnWindow(Sub(w)
                               Ctl(Of TextBox)(w, "txtKey").Text = p.Key
                               ' Even with a key typed in, the transfer group and both release
                               ' buttons stay disabled while no licence is stored.
                               Assert.False(Ctl(Of GroupBox)(w, "grpTransfer").Enabled)
                               Assert.False(Ctl(Of Button)(w, "btnRelease").Enabled)
                               Assert.False(Ctl(Of Button)(w, "btnReleaseOffline").Enabled)
                           End Sub),
                  CloseWindow())

            ' An online release without a licence is refused before any server call matters.
            Dim result = Await p.Manager.DeactivateOnlineAsync()
            Assert.False(result.Success)
            Assert.Equal("There is no license on this computer.", result.Message)
        End Using
    End Function

    <Fact>
    Public Sub ReleaseOffline_WithoutLicence_GivesNoCode()
        Using p As New TestProduct(_server.Url)
            Dim key = "unchanged", machine = "unchanged"
            ' Without a licence, ReleaseOffline returns Nothing and leaves both ByRef outputs
            ' untouched.
            Assert.Null(p.Manager.ReleaseOffline(key, machine))
            Assert.Equal("unchanged", key)
            Assert.Equal("unchanged", machine)
        End Using
    End Sub

    <Fact>
    Public Async Function BackgroundSync_WithoutLicence_ReportsNoChange() As Task
        Using p As New TestProduct(_server.Url)
            ' False means the sync changed nothing, and the state stays NotActivated.
            Assert.False(Await p.Manager.RefreshFromServerAsync())
            Assert.Equal(LicenseState.NotActivated, p.Manager.CheckLicense().State)
        End Using
    End Function

End Class
