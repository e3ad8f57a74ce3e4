' Shows the license status and lets the user activate, transfer or release a product license
' through a LicenseManager passed in by the caller. The constructor lays the form out from the
' manager's config and status, and ShowStatus then colors the status box and decides which buttons
' are usable. Every key edit re-runs UpdateKeyButtons, so button availability always follows the
' typed key. Long operations go through Busy(True) and then Busy(False), which reloads the status
' from the manager. Closing returns OK or Cancel depending on whether a license was activated here
' or continuing was allowed.
Imports System.Text.RegularExpressions

''' <summary>
''' The activation / status window. Closing it (or choosing
''' "Continue trial") carries on.
''' </summary>
Public Class ActivationForm
    ''' <summary>
    ''' Stays Nothing when the designer constructor is used, so methods that can run during design
    ''' must check it first.
    ''' </summary>
    Private ReadOnly _manager As LicenseManager
    Private ReadOnly _allowContinue As Boolean
    ''' <summary>
    ''' Set by any successful activation or import and cleared by either release; it decides both
    ''' the close button's label and the dialog result.
    ''' </summary>
    Private _activated As Boolean
    ''' <summary>
    ''' Only a fully Licensed status fills this; the transfer buttons stay enabled only while the
    ''' typed key matches it.
    ''' </summary>
    Private _currentKey As String   ' new-format key of the active license, if any

    ''' <summary>Parameterless constructor for the form designer.</summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' If allowContinue is true, closing counts as OK even without a license.
    ''' </summary>
    Friend Sub New(manager As LicenseManager, status As LicenseStatus, allowContinue As Boolean)
        InitializeComponent()
        _manager = manager
        _allowContinue = allowContinue

        Text = manager.Config.ProductName & " - License"
        lblTitle.Text = manager.Config.ProductName
        txtKey.MaxLength = 64
        If manager.LegacyActivator IsNot Nothing Then
            lblKeyHelp.Text = "Enter your license key (new AlvoZo key or existing LicenseSpring key):"
        End If

        ' Show the compiled product logo as the window icon.
        Dim logo = LoadLogo()
        If logo IsNot Nothing Then Icon = logo

        ' Hiding the transfer group moves up only lblBusy and btnClose, so those two must sit
        ' below the group. For example, a group 100 high removes 108 from the layout.
        If Not manager.Config.ShowTransferOptions Then
            Dim removed = grpTransfer.Height + 8
            grpTransfer.Visible = False
            lblBusy.Top -= removed
            btnClose.Top -= removed
            ClientSize = New Size(ClientSize.Width, ClientSize.Height - removed)
        End If

        ' The help button must exist before ShowStatus runs, because FitStatusLabel moves every
        ' control below the status box and the new button has to move with them.
        AddHelpButton()
        ShowStatus(status)
    End Sub

    Private Sub AddHelpButton()
        Dim btnHelp As New Button With {.Name = "btnHelp"}
        btnHelp.Text = "Help"
        btnHelp.Size = btnClose.Size
        ' Puts the help button one button width to the left of Close with a 10 pixel gap, on the
        ' same row and with the same anchoring.
        btnHelp.Location = New Point(btnClose.Left - btnClose.Width - 10, btnClose.Top)
        btnHelp.Anchor = btnClose.Anchor
        btnHelp.TabIndex = btnClose.TabIndex + 1
        btnHelp.UseVisualStyleBackColor = True
        AddHandler btnHelp.Click, AddressOf btnHelp_Click
        Controls.Add(btnHelp)

        ' Keeps the busy text from running under the help button, with a floor of 80 pixels.
        lblBusy.Width = Math.Max(80, btnHelp.Left - lblBusy.Left - 6)
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs)
        Dim crLf = Environment.NewLine
        Dim config = _manager.Config
        Dim text = "ACTIVATE (with internet)" & crLf &
            "Type or paste the license key from your purchase e-mail and click Activate online." & crLf & crLf &
            "ACTIVATE (no internet on this computer)" & crLf &
            "1. Type the key and click Save request file." & crLf &
            "2. On a computer with internet, upload that file at " & config.PortalUrl & " and download the license file." & crLf &
            "3. Back here, click Import license file and choose it." & crLf & crLf

        ' Transfer instructions are listed only when the transfer group is actually shown.
        If config.ShowTransferOptions Then
            text &= "MOVE THE LICENSE TO ANOTHER COMPUTER" & crLf &
                "On this computer type its license key and click Release (online)." & crLf &
                "Without internet use Release (offline) and enter the code it shows at " & config.PortalUrl & "." & crLf &
                "Then activate the same key on the new computer." & crLf & crLf
        End If

        text &= "GOOD TO KNOW" & crLf &
            "- After activation the license works without internet." & crLf &
            "- Activating a new key replaces the previous license of this product on this computer." & crLf &
            "- Keep your license key private; it is in your purchase e-mail if you need it again." & crLf &
            "- Problems? Contact us through alvozo.com and include the message shown above."

        MessageBox.Show(Me, text, config.ProductName & " - License help", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' With no owner window, topmost keeps the license prompt from being hidden behind other
        ' windows.
        If Owner Is Nothing Then TopMost = True
        txtKey.Focus()
    End Sub

    Private Shared Function LoadLogo() As Icon
        ' Any failure to read or parse the embedded icon gives Nothing, and the form keeps its
        ' default icon.
        Try
            Using stream = GetType(ActivationForm).Assembly.GetManifestResourceStream("AlvoZo.Licensing.logo.ico")
                If stream Is Nothing Then Return Nothing
                Return New Icon(stream)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub ShowStatus(status As LicenseStatus)
        lblStatus.Text = status.Message
        FitStatusLabel()
        ' Both licensed states get one color pair, both trial states a second, and every other
        ' state a third.
        Select Case status.State
            Case LicenseState.Licensed, LicenseState.LegacyLicensed
                lblStatus.BackColor = Color.FromArgb(231, 246, 236)
                lblStatus.ForeColor = Color.FromArgb(30, 107, 55)
            Case LicenseState.Trial, LicenseState.LocalTrial
                lblStatus.BackColor = Color.FromArgb(232, 238, 252)
                lblStatus.ForeColor = Color.FromArgb(29, 63, 143)
            Case Else
                lblStatus.BackColor = Color.FromArgb(253, 236, 234)
                lblStatus.ForeColor = Color.FromArgb(138, 31, 31)
        End Select

        ' A LegacyLicensed status leaves this Nothing, so a legacy license can never be released
        ' from this form.
        _currentKey = If(status.State = LicenseState.Licensed AndAlso status.License IsNot Nothing,
                         status.License.LicenseKey, Nothing)

        ' "Continue trial" is offered only before any activation in this window, only when
        ' continuing is allowed and only for a LocalTrial state.
        If Not _activated AndAlso _allowContinue AndAlso status.State = LicenseState.LocalTrial Then
            btnClose.Text = "Continue trial"
        Else
            btnClose.Text = "Close"
        End If
        UpdateKeyButtons()
    End Sub

    Private Sub UpdateKeyButtons()
        ' Guard: _manager is not set when the designer constructor is used.
        If _manager Is Nothing OrElse UseWaitCursor Then Return
        Dim key = LicenseManager.NormalizeKey(txtKey.Text)
        Dim newFormat = LicenseManager.IsNewFormatKey(key)
        ' Legacy keys are checked on the raw trimmed text and must be four hyphen-separated groups
        ' of four letters or digits, e.g. "AB12-CD34-EF56-GH78".
        Dim legacyFormat = _manager.LegacyActivator IsNot Nothing AndAlso
            Regex.IsMatch(txtKey.Text.Trim().ToUpperInvariant(), "^[A-Z0-9]{4}(-[A-Z0-9]{4}){3}$")
        btnActivate.Enabled = newFormat OrElse legacyFormat
        ' Offline request and import work only with new-format keys, while online activation also
        ' accepts legacy keys.
        grpOffline.Enabled = newFormat
        grpTransfer.Enabled = _manager.Config.ShowTransferOptions AndAlso _currentKey IsNot Nothing AndAlso
            String.Equals(key, _currentKey, StringComparison.OrdinalIgnoreCase)
        btnRelease.Enabled = grpTransfer.Enabled
        btnReleaseOffline.Enabled = grpTransfer.Enabled
    End Sub

    Private Sub txtKey_TextChanged(sender As Object, e As EventArgs) Handles txtKey.TextChanged
        UpdateKeyButtons()
    End Sub

    ''' <summary>
    ''' Grows the status box (and shifts the rows below it) so a
    ''' long message is never cut off. No-op for short text.
    ''' </summary>
    Private Sub FitStatusLabel()
        ' Measures the wrapped text at the label's inner width, minus 4 for a margin, with
        ' unlimited height.
        Dim textSize = TextRenderer.MeasureText(lblStatus.Text, lblStatus.Font,
            New Size(lblStatus.Width - lblStatus.Padding.Horizontal - 4, Integer.MaxValue),
            TextFormatFlags.WordBreak)
        ' The box is never shorter than 52. grow can be negative, so a shorter message shrinks the
        ' box and pulls the rows below it back up. Example: text 70 high with vertical padding 10
        ' gives 86; on a 52-high label, grow is 34.
        Dim newHeight = Math.Max(52, textSize.Height + lblStatus.Padding.Vertical + 6)
        Dim grow = newHeight - lblStatus.Height
        If grow = 0 Then Return
        lblStatus.Height = newHeight
        For Each control As Control In Controls
            ' Only controls whose top is strictly below the status box's top are moved, so
            ' controls on the same row stay put.
            If control IsNot lblStatus AndAlso control.Top > lblStatus.Top Then
                control.Top += grow
            End If
        Next
        ClientSize = New Size(ClientSize.Width, ClientSize.Height + grow)
    End Sub

    Private Sub Busy(isBusy As Boolean, Optional text As String = "")
        UseWaitCursor = isBusy
        lblBusy.Text = text
        ' The help button and the link are not in this list, so they stay usable while an
        ' operation runs.
        For Each c As Control In New Control() {btnActivate, btnSaveRequest, btnImport, btnRelease, btnReleaseOffline, btnClose, txtKey}
            c.Enabled = Not isBusy
        Next
        ' Finishing any operation reloads the status from the manager, which also resets the close
        ' label and the key buttons.
        If Not isBusy Then ShowStatus(_manager.DisplayStatus())
    End Sub

    Private Sub ShowResult(result As OperationResult)
        If result.Success Then
            ' An import counts as well, so Close will then return OK.
            _activated = True
            MessageBox.Show(Me, result.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            Dim networkNote = If(result.IsNetworkError,
                Environment.NewLine & Environment.NewLine & "Tip: without internet, use the offline steps below.", "")
            MessageBox.Show(Me, result.Message & networkNote, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub btnSaveRequest_Click(sender As Object, e As EventArgs) Handles btnSaveRequest.Click
        Dim key = LicenseManager.NormalizeKey(txtKey.Text)
        ' An offline request needs a new-format key, since legacy keys have no offline path here.
        If Not LicenseManager.IsNewFormatKey(key) Then
            MessageBox.Show(Me, "Enter your license key above first.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtKey.Focus()
            Return
        End If
        Using dialog As New SaveFileDialog
            dialog.Title = "Save activation request"
            dialog.Filter = "Activation request (*.c2wreq)|*.c2wreq"
            ' The suggested name is the upper-case product code, a hyphen, the machine name and
            ' the request extension.
            dialog.FileName = _manager.Config.ProductCode.ToUpperInvariant() & "-" & MachineId.GetMachineName() & OfflineActivation.RequestExtension
            dialog.OverwritePrompt = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The request is written only after the user confirms a file name. Cancelling leaves
            ' nothing written and nothing changed.
            Dim result = _manager.SaveOfflineRequest(key, dialog.FileName)
            If result.Success Then
                MessageBox.Show(Me, "Request file saved:" & Environment.NewLine & dialog.FileName &
                    Environment.NewLine & Environment.NewLine &
                    "2. Copy it to a computer with internet and upload it at:" & Environment.NewLine &
                    _manager.Config.PortalUrl & Environment.NewLine & Environment.NewLine &
                    "3. Bring back the downloaded .c2wlic file and click ""Import license file"".",
                    Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ShowResult(result)
            End If
        End Using
    End Sub

    Private Sub lnkPortal_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkPortal.LinkClicked
        Try
            ' If the shell cannot open the address, the catch puts it on the clipboard instead so
            ' the user can paste it.
            Process.Start(New ProcessStartInfo(_manager.Config.PortalUrl) With {.UseShellExecute = True})
        Catch ex As Exception
            Clipboard.SetText(_manager.Config.PortalUrl)
            MessageBox.Show(Me, "The address was copied to the clipboard:" & Environment.NewLine & _manager.Config.PortalUrl, Text)
        End Try
    End Sub

    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        Using dialog As New OpenFileDialog
            dialog.Title = "Import license file"
            dialog.Filter = "License file (*.c2wlic)|*.c2wlic|All files (*.*)|*.*"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim result = _manager.ImportLicenseFile(dialog.FileName)
            ' Busy(True) is never called for an import; Busy(False) is used only to reload the
            ' status and re-enable the controls.
            Busy(False)
            ShowResult(result)
        End Using
    End Sub

    ''' <summary>
    ''' Async Sub handlers cannot pass exceptions to a caller, so every exception becomes a failed
    ''' result and Busy(False) always runs afterwards.
    ''' </summary>
    Private Async Sub btnActivate_Click(sender As Object, e As EventArgs) Handles btnActivate.Click
        Busy(True, "Contacting the license server...")
        Dim result As OperationResult
        Try
            result = Await _manager.ActivateOnlineAsync(txtKey.Text)
        Catch ex As Exception
            result = OperationResult.Fail("Activation failed: " & ex.Message, Nothing, False)
        End Try
        Busy(False)
        ShowResult(result)
        If result.Success Then
            ' Clearing the key fires TextChanged, which turns the activate and offline buttons off
            ' again until a new key is typed.
            txtKey.Clear()
        End If
    End Sub

    Private Sub btnReleaseOffline_Click(sender As Object, e As EventArgs) Handles btnReleaseOffline.Click
        Dim crLf = Environment.NewLine
        If MessageBox.Show(Me,
            "The license will be removed from this computer now and you will get a release code." & crLf &
            "Enter the code at " & _manager.Config.PortalUrl & " to free the activation." & crLf & crLf &
            "Continue?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' Both variables are read after the call as the released key and the machine ID; a Nothing
        ' release code is shown as "no license on this computer".
        Dim releasedKey As String = Nothing, machineId As String = Nothing
        Dim releaseCode = _manager.ReleaseOffline(releasedKey, machineId)
        ' Reset before Busy(False) so the refreshed status can offer "Continue trial" again.
        _activated = False
        Busy(False)
        If releaseCode Is Nothing Then
            MessageBox.Show(Me, "There is no license on this computer.", Text)
            Return
        End If

        Dim details = "Machine ID:  " & machineId & crLf & "Release code:  " & releaseCode
        ' A clipboard failure is ignored on purpose; the details are still shown in the message
        ' below.
        Try : Clipboard.SetText(details) : Catch : End Try
        MessageBox.Show(Me, "The license was removed from this computer." & crLf & crLf &
            "License key:  " & LicenseManager.MaskKey(releasedKey) & crLf &
            details & crLf & crLf &
            "The machine ID and release code were copied to the clipboard. Enter them, together with your license key" & crLf &
            "(ask your IT administrator if you do not have it), at:" & crLf &
            _manager.Config.PortalUrl & crLf & "(section ""Release a license"").",
            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Async Sub btnRelease_Click(sender As Object, e As EventArgs) Handles btnRelease.Click
        If MessageBox.Show(Me, "Release the license from this computer?" & Environment.NewLine &
                           _manager.Config.ProductName & " will stop working here until it is activated again.",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Busy(True, "Releasing the license...")
        Dim result As OperationResult
        Try
            result = Await _manager.DeactivateOnlineAsync()
        Catch ex As Exception
            result = OperationResult.Fail("Release failed: " & ex.Message, Nothing, False)
        End Try
        ' Reset even when the release fails, so Close returns OK afterwards only if continuing is
        ' allowed.
        _activated = False
        Busy(False)
        If result.Success Then
            MessageBox.Show(Me, result.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            Dim networkNote = If(result.IsNetworkError,
                Environment.NewLine & Environment.NewLine & "Without internet, use ""Release (offline)"".", "")
            MessageBox.Show(Me, result.Message & networkNote, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Cancel is returned only when nothing was activated here and continuing without a license
        ' is not allowed.
        DialogResult = If(_activated OrElse _allowContinue, DialogResult.OK, DialogResult.Cancel)
        Close()
    End Sub
End Class
