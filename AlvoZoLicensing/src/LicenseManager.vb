Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks

''' <summary>
''' Validates the licence, activates/deactivates online and also starts the
''' free trial. One instance per product is enough; the constructor takes the
''' product's <see cref="LicenseConfig"/>.
''' </summary>
Public Class LicenseManager

    Private ReadOnly _client As LicenseApiClient

    ''' <summary>Set when the license given by the installer could not be used; shown once.</summary>
    Private _installerProblem As String

    ''' <summary>
    ''' The problem with the license handed over by the installer, or Nothing.
    ''' </summary>
    Public ReadOnly Property InstallerKeyProblem As String
        Get
            Return _installerProblem
        End Get
    End Property

    ''' <summary>
    ''' The settings of the running product (set in the constructor).
    ''' </summary>
    Public ReadOnly Property Config As LicenseConfig

    ''' <summary>
    ''' Optional check in the product environment: returns True if the user
    ''' already has a valid license that is not in the new format (e.g. the
    ''' legacy LicenseSpring solution) and the program may run on it.
    ''' </summary>
    Public Property LegacyLicenseCheck As Func(Of Boolean)

    ''' <summary>
    ''' Optional legacy activator. It receives the entered key (trimmed, e.g. a
    ''' legacy LicenseSpring key) and returns <c>Nothing</c> if the activation
    ''' succeeded, or a short error message on an error. With this, the
    ''' activation window can handle both the new format AlvoZo keys and
    ''' the legacy ones in one place.
    ''' </summary>
    Public Property LegacyActivator As Func(Of String, String)

    ''' <summary>
    ''' Optional: the text shown on the start and information screen when the
    ''' user already has a valid legacy ("old program") license. When set,
    ''' this is what the user sees instead of a "not activated" warning.
    ''' Return <c>Nothing</c> if there is currently no usable legacy license
    ''' (see <see cref="DisplayStatus"/>).
    ''' </summary>
    Public Property LegacyStatusText As Func(Of String)

    ''' <summary>
    ''' The status the rest of the program should show: a valid legacy
    ''' ("old program") license counts as a <see cref="LicenseState.LegacyLicensed"/>
    ''' state unless the program can already run on its own license. Safe to call
    ''' even before activation; this is what the start form / About box
    ''' should render.
    ''' </summary>
    Public Function DisplayStatus() As LicenseStatus
        Dim status = CheckLicense()
        ' The program's own usable license always wins over the legacy text.
        If status.CanRun OrElse LegacyStatusText Is Nothing Then
            Return status
        End If
        Dim legacyText As String = Nothing
        Try
            ' A failing legacy status callback is treated as "no legacy license".
            legacyText = LegacyStatusText.Invoke()
        Catch
        End Try
        If String.IsNullOrEmpty(legacyText) Then Return status

        Return New LicenseStatus() With {
            .State = LicenseState.LegacyLicensed,
            .Message = Config.ProductName & ": running on your existing license (LicenseSpring), " & legacyText & "." &
                       Environment.NewLine & "You can enter a new AlvoZo license key below at any time."
        }
    End Function

    ''' <summary>
    ''' Products already validated in this session, so that the check and
    ''' its dialogs run only once per session.
    ''' </summary>
    Private Shared ReadOnly _validThisSession As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(config As LicenseConfig)
        ' The config is required. Every check reads the product code, key and name from it.
        If config Is Nothing Then Throw New ArgumentNullException(NameOf(config))
        Me.Config = config
        _client = New LicenseApiClient(config)
    End Sub

#Region "Checking (no network)"

    ''' <summary>
    ''' Checks the locally saved license file: what does it allow to run here
    ''' now. The network is never needed here; everything is done with public
    ''' key verification on this computer.
    ''' </summary>
    Public Function CheckLicense() As LicenseStatus
        ' One instant is taken so that the clock guard, start date and expiry all judge the
        ' same moment.
        Dim now = DateTimeOffset.UtcNow

        ' Only a missing file gives NotActivated. EnsureLicensed offers the legacy check and
        ' the automatic trial only in that state, not for an invalid or expired file.
        Dim fileText = LicenseFile.LoadText(Config.ProductCode)
        If fileText Is Nothing Then
            Return New LicenseStatus() With {
                .State = LicenseState.NotActivated,
                .Message = Config.ProductName & " is not activated on this computer."
            }
        End If

        Dim err As String = Nothing
        Dim data = VerifyForThisComputer(fileText, err)
        If data Is Nothing Then
            Return New LicenseStatus() With {.State = LicenseState.Invalid, .Message = err}
        End If

        ' This runs after the signature checks and before the date checks. A clock that was
        ' set back therefore cannot make an expired or not-yet-started license look valid.
        If ClockGuard.IsClockTurnedBack(Config, now) Then
            Return New LicenseStatus() With {
                .State = LicenseState.Invalid, .License = data,
                .Message = "The computer date appears to have been set back. " &
                           "Please correct the date and time."
            }
        End If

        ' Whole UTC calendar days are compared. A license starting later today counts as
        ' started for the whole UTC day.
        If data.StartUtc IsNot Nothing AndAlso data.StartUtc.Value.UtcDateTime.Date > now.UtcDateTime.Date Then
            Return New LicenseStatus() With {
                .State = LicenseState.Invalid, .License = data,
                .Message = "This license is valid from " & data.StartUtc.Value.UtcDateTime.ToShortDateString() & "."
            }
        End If

        Dim days = data.DaysLeft(now)
        ' Zero days left still runs; only a negative count is expired.
        If days < 0 Then
            Return New LicenseStatus() With {
                .State = LicenseState.Expired, .License = data, .DaysLeft = days,
                .Message = If(data.IsTrial,
                    "The trial period of " & Config.ProductName & " has ended.",
                    "The license of " & Config.ProductName & " expired on " &
                    data.ExpirationUtc.Value.LocalDateTime.ToShortDateString() & ".")
            }
        End If

        ' The current time is remembered only when the license is accepted. The next check can
        ' then spot a clock set back before this moment.
        ClockGuard.Remember(Config, now)

        Return New LicenseStatus() With {
            .State = If(data.IsTrial, LicenseState.Trial, LicenseState.Licensed),
            .License = data, .DaysLeft = days,
            .Message = DescribeValid(data, days)
        }
    End Function

    Private Function DescribeValid(data As LicenseData, days As Integer) As String
        Dim kind = If(data.IsBeta, "beta license", "licensed")
        ' A perpetual license has no expiration date to read, so it returns before
        ' ExpirationUtc is used.
        If data.IsPerpetual Then
            Return Config.ProductName & ": " & If(data.IsBeta, "beta license, perpetual.", "perpetual license.")
        End If
        Dim exp = data.ExpirationUtc.Value.LocalDateTime.ToShortDateString()
        If data.IsTrial Then
            Return Config.ProductName & ": trial, " & days.ToString() & " day(s) left (until " & exp & ")."
        Else
            Return Config.ProductName & ": " & kind & ", valid until " & exp &
                   " (" & days.ToString() & " day(s) left)."
        End If
    End Function

    Private Function VerifyForThisComputer(text As String, ByRef err As String) As LicenseData
        ' The signature is verified first. The product, beta and machine checks read fields
        ' that can be trusted only after that.
        Dim data = LicenseFile.Verify(text, Config.PublicKeyPem, err)
        If data Is Nothing Then Return Nothing
        If Not String.Equals(data.Product, Config.ProductCode, StringComparison.OrdinalIgnoreCase) Then
            err = "This license file is for another product (" & data.ProductName & ")."
            Return Nothing
        End If
        ' A beta license is refused on a release build, but a normal license is accepted on a
        ' beta build.
        If data.IsBeta AndAlso Not Config.IsBeta Then
            err = "This is a beta key. It only works with the beta version of " & Config.ProductName & "."
            Return Nothing
        End If
        ' The file is bound to this computer's fingerprint, so a copied file is rejected. The
        ' comparison ignores case.
        If Not String.Equals(data.MachineId, MachineId.GetId(), StringComparison.OrdinalIgnoreCase) Then
            err = "This license file was issued for another computer (" & data.MachineName & ")."
            Return Nothing
        End If
        Return data
    End Function

    ''' <summary>
    ''' The verified local license for this computer, or Nothing if there is
    ''' none. Dates are not checked, so info screens can show the license and
    ''' it can be released even after it expired.
    ''' </summary>
    Public Function CurrentLicense() As LicenseData
        Dim fileText = LicenseFile.LoadText(Config.ProductCode)
        If fileText Is Nothing Then Return Nothing
        Dim err As String = Nothing
        Return VerifyForThisComputer(fileText, err)
    End Function

    ''' <summary>
    ''' Imports an ".lic" license file into the system: verification and
    ''' storing it, so the next start of the program will already find a
    ''' valid license. This is the offline way of activation.
    ''' </summary>
    Public Function ImportLicenseFile(filePath As String) As OperationResult
        Try
            Return StoreLicenseText(File.ReadAllText(filePath), "License file imported.")
        Catch ex As IOException
            Return OperationResult.Fail("The file could not be read: " & ex.Message)
        Catch ex As UnauthorizedAccessException
            Return OperationResult.Fail("The file could not be read: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a request file for offline activation: the user uploads it on
    ''' the portal and receives the license file in return. With this, this
    ''' computer does not need to reach the license server.
    ''' </summary>
    Public Function SaveOfflineRequest(licenseKey As String, filePath As String) As OperationResult
        Dim key = NormalizeKey(licenseKey)
        ' Only keys in the new format can make an offline request; legacy keys have no offline
        ' path here.
        If Not IsNewFormatKey(key) Then
            Return OperationResult.Fail("Please enter a valid license key first.", "bad_format")
        End If
        Try
            File.WriteAllText(filePath, OfflineActivation.CreateRequestText(Config, key))
            Return OperationResult.Ok("Request file saved. Upload it at " & Config.PortalUrl &
                                      " to get your license file.")
        Catch ex As IOException
            Return OperationResult.Fail("The file could not be saved: " & ex.Message)
        Catch ex As UnauthorizedAccessException
            Return OperationResult.Fail("The file could not be saved: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Releases the local license of the user (purely locally, no network):
    ''' the licence file is deleted, the release key is created. With this,
    ''' the seat can be freed on the portal even if this computer stays
    ''' switched off from then on.
    ''' </summary>
    ''' <param name="licenseKey">Output: the license key.</param>
    ''' <param name="machineIdText">Output: the fingerprint of the computer.</param>
    ''' <returns>The release key, or Nothing if there is no local license.</returns>
    Public Function ReleaseOffline(ByRef licenseKey As String, ByRef machineIdText As String) As String
        Dim data = CurrentLicense()
        If data Is Nothing Then Return Nothing

        ' The release code is built from the license data before the file is deleted. The
        ' ByRef outputs stay unchanged when there is no license.
        Dim code = OfflineActivation.DeactivationCode(data)
        licenseKey = data.LicenseKey
        machineIdText = data.MachineId

        LicenseFile.Delete(Config.ProductCode)
        ' Clears the session mark so a later EnsureLicensed in this process checks the disk
        ' again.
        ForgetSession()

        Return code
    End Function

    Private Sub RemoveLocalLicense()
        LicenseFile.Delete(Config.ProductCode)
        ForgetSession()
    End Sub

    ''' <summary>
    ''' The main entry point of the starting form: checks the licence and,
    ''' when it is not enough, leads the user through the installer handoff,
    ''' the legacy check, the automatic trial and the activation window.
    ''' </summary>
    ''' <remarks>
    ''' The flow:
    '''   1. A valid local license is enough to run; the server is only
    '''      asked in the background.
    '''   2. A license file or key handed over by the installer is imported
    '''      or activated first.
    '''   3. When not activated, the legacy license check runs before the trial.
    '''   4. When enabled, a trial is started; without network the local
    '''      trial is used as long as it has days left.
    '''   5. Otherwise the activation window is shown, where a key can be
    '''      entered.
    ''' Returns True if the program can run with a valid license (new
    ''' format, legacy or trial); False if the user must still enter a key.
    ''' </remarks>
    Public Function EnsureLicensed(owner As IWin32Window, ByRef message As String) As Boolean
        ' Already validated in this session: no dialog should appear again.
        SyncLock _validThisSession
            If _validThisSession.Contains(Config.ProductCode) Then
                message = Nothing
                Return True
            End If
        End SyncLock

        Dim status = CheckLicense()

        ' A license file or key handed over by the installer is imported or
        ' activated now. If the license is still not valid afterwards, the
        ' rest of the procedure follows.
        If Not status.CanRun AndAlso TryInstallerHandoff() Then
            status = CheckLicense()
        End If

        If status.CanRun Then
            ' Runs on the local license.
            WarnIfExpiringSoon(owner, status)
            MarkValid()
            ' If there is network, the state is synchronised in the background
            ' (renewal, revocation). On an offline machine it fails
            ' unnoticed, and the local state stays.
            FireAndForget(RefreshFromServerAsync())
            message = status.Message
            Return True
        End If

        ' No sufficient license. If the user has a legacy license, the
        ' program can run without any screen.
        If status.State = LicenseState.NotActivated AndAlso LegacyLicenseCheck IsNot Nothing Then
            Dim legacyOk = False
            Try
                legacyOk = LegacyLicenseCheck.Invoke()
            Catch ex As Exception
                ' If the check fails, the user can still activate with a license key.
            End Try

            If legacyOk Then
                MarkValid()
                message = Nothing
                Return True
            End If
        End If

        ' Not activated: a trial is started when turned on.
        If status.State = LicenseState.NotActivated AndAlso Config.AutoTrialEnabled Then
            Dim started = RunSync(Function() StartTrialAsync())
            If started.Success Then
                status = CheckLicense()
                If status.CanRun Then
                    If status.State = LicenseState.Trial Then
                        ShowInfo(owner, WithInstallerProblem(
                            "Welcome to " & Config.ProductName & "!" & Environment.NewLine & Environment.NewLine &
                            "Your free trial is active: " & status.DaysLeft.ToString() & " days." & Environment.NewLine &
                            "You can enter a license key at any time from the About/Help window."))
                    ElseIf _installerProblem IsNot Nothing Then
                        ShowInfo(owner, WithInstallerProblem(status.Message))
                    End If
                    MarkValid()
                    message = status.Message
                    Return True
                End If
            ElseIf started.IsNetworkError Then
                ' If the trial could not start because there is no network:
                ' the local trial is used as long as it has days left.
                Dim localDays = LocalTrial.DaysLeft(Config, DateTimeOffset.UtcNow)
                ' Zero local days is not enough; the offline trial needs at least one day
                ' left.
                If localDays > 0 Then
                    Dim localStatus As New LicenseStatus() With {
                        .State = LicenseState.LocalTrial, .DaysLeft = localDays,
                        .Message = WithInstallerProblem(
                            Config.ProductName & ": offline trial, " & localDays.ToString() &
                            " day(s) left. Connect to the internet or activate a license.")
                    }
                    If ShowActivationWindow(owner, localStatus, True) Then
                        status = CheckLicense()
                        If status.CanRun Then
                            MarkValid()
                            message = status.Message
                            Return True
                        End If
                    End If
                    ' No new license was entered: run on the local trial for now.
                    MarkValid()
                    message = localStatus.Message
                    Return True
                End If
            End If
            ' After a failed start, the server's message is shown. A network error with no
            ' local trial days also ends up here.
            status = New LicenseStatus() With {
                .State = LicenseState.NotActivated,
                .Message = If(started.Success, status.Message, started.Message)
            }
        End If

        ' No license, trial is not possible/is not allowed. If there was a
        ' problem with the license from the installer, the activation window
        ' receives a status which contains information about this.
        If _installerProblem IsNot Nothing Then
            status = New LicenseStatus() With {
                .State = status.State,
                .DaysLeft = status.DaysLeft,
                .License = status.License,
                .Message = WithInstallerProblem(status.Message)
            }
        End If

        ' The dialog result is not used; the license file on disk is checked again instead. A
        ' legacy activation writes no such file, which is why the legacy check is repeated
        ' below.
        ShowActivationWindow(owner, status, False)

        ' Did the user enter a good license, or get suitable trial status?
        Dim after = CheckLicense()
        If after.CanRun Then
            MarkValid()
            message = after.Message
            Return True
        End If

        ' A late legacy check: perhaps the legacy user still has a license the
        ' program accepts.
        If LegacyLicenseCheck IsNot Nothing Then
            ' Exceptions from the legacy check are treated as "no legacy license".
            Try
                If LegacyLicenseCheck.Invoke() Then
                    MarkValid()
                    message = Nothing
                    Return True
                End If
            Catch
            End Try
        End If

        ' The user is not activated. The program must be closed.
        message = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Show the activation window to enter the license key (one or more times)
    ''' or the trial start.
    ''' </summary>
    ''' <returns>True if the window was closed with OK.</returns>
    ''' <param name="allowContinue">When False, the window offers no way to
    ''' continue without activation.</param>
    Public Function ShowActivationWindow(owner As IWin32Window,
        Optional status As LicenseStatus = Nothing, Optional allowContinue As Boolean = True) As Boolean

        Using form As New ActivationForm(Me, If(status, DisplayStatus()), allowContinue)
            Return If(owner Is Nothing, form.ShowDialog(), form.ShowDialog(owner)) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Trying to read the installer's file or key. Returns True if the license was
    ''' detected and stored; _installerProblem is set if it was handed off but
    ''' could not be used.
    ''' </summary>
    Private Function TryInstallerHandoff() As Boolean
        Dim handoffFile = InstallerHandoff.GetPendingFile(Config)
        If handoffFile IsNot Nothing Then
            If File.Exists(handoffFile) Then
                Dim fileResult = ImportLicenseFile(handoffFile)
                ' The file is marked consumed whether the import worked or not, so a broken
                ' file is not retried at every start.
                InstallerHandoff.MarkConsumed(Config, handoffFile)
                If fileResult.Success Then Return True
                _installerProblem =
                    "The license file given to the installer (" & IO.Path.GetFileName(handoffFile) &
                    ") could not be used: " & fileResult.Message
            Else
                ' A missing file is not marked consumed, so this message comes back at every
                ' start until the handoff is cleared.
                _installerProblem = "The license file given to the installer was not found: " & handoffFile
            End If
        End If

        Dim handoffKey = InstallerHandoff.GetPendingKey(Config)
        ' A handed-over key is tried only if no handed-over file was imported. A successful
        ' file import has already returned.
        If handoffKey IsNot Nothing Then
            Dim result = RunSync(Function() ActivateOnlineAsync(handoffKey))
            ' The handoff is marked consumed when the activation succeeded
            ' (the next start simply finds the license file) and also when
            ' the server rejected it. On a network error it is tried again
            ' at the next program start.
            If result.Success OrElse Not result.IsNetworkError Then InstallerHandoff.MarkConsumed(Config, handoffKey)
            If Not result.Success Then
                ' The key is masked before it is shown, so only the prefix and the last four
                ' characters appear.
                Dim head = "The license key given to the installer (" & MaskKey(NormalizeKey(handoffKey)) & ") "
                If result.IsNetworkError Then
                    _installerProblem = head &
                        "could not be activated because the license server was not reachable. " &
                        "It will be tried again the next time " & Config.ProductName & " starts with internet."
                ElseIf result.ErrorCode = "wrong_product" Then
                    _installerProblem = head &
                        "is not a " & Config.ProductName & " key (" & Config.ProductCode.ToUpperInvariant() &
                        "-...). Please ask for the correct key."
                Else
                    _installerProblem = head & "could not be used: " & result.Message
                End If
            End If
            Return result.Success
        End If

        Return False
    End Function

    Private Function WithInstallerProblem(text As String) As String
        If String.IsNullOrEmpty(_installerProblem) Then Return text
        Return _installerProblem & Environment.NewLine & Environment.NewLine & text
    End Function

    ''' <summary>
    ''' Verifies the license text for this product and computer and stores
    ''' it. Shared by the online activation, the trial and the file import.
    ''' </summary>
    Private Function StoreLicenseText(text As String, successMessage As String) As OperationResult
        Dim err As String = Nothing
        Dim data = VerifyForThisComputer(text, err)
        ' Verification happens before saving, so a file for another product or computer never
        ' overwrites the license already stored.
        If data Is Nothing Then Return OperationResult.Fail(err, "invalid_file")

        Try
            ' Any save failure becomes a failed result, and the previous session mark is left
            ' as it was.
            LicenseFile.Save(Config.ProductCode, text)
        Catch ex As Exception
            Return OperationResult.Fail("The license could not be saved on this computer: " & ex.Message)
        End Try

        ' The new license replaces the previous one: the session mark is
        ' cleared so that the next check reads the new file.
        ForgetSession()

        Dim days = data.DaysLeft(DateTimeOffset.UtcNow)
        Return OperationResult.Ok(successMessage & " " & DescribeValid(data, days))
    End Function

    ''' <summary>
    ''' A few days before the expiration, a discreet reminder is given to
    ''' renewal, so that the user can act before the program gets locked.
    ''' </summary>
    Private Sub WarnIfExpiringSoon(owner As IWin32Window, status As LicenseStatus)
        ' The warning appears when DaysLeft is at most ExpirationWarningDays. With 14 warning
        ' days, 14 days left warns and 15 does not.
        If status.IsPerpetual OrElse status.DaysLeft > Config.ExpirationWarningDays Then Return
        Dim kind = If(status.State = LicenseState.Trial, "trial", "license")
        ShowInfo(owner,
            Config.ProductName & ": your " & kind & " expires in " & status.DaysLeft.ToString() & " day(s)." &
            Environment.NewLine & "You can enter a new license key from the About/Help window.")
    End Sub

#End Region

#Region "Helpers"

    Private Shared Function JsonText(root As JsonElement, name As String) As String
        Dim value As JsonElement
        ' A missing property, a non-object root, or a value that is not a string, including
        ' JSON null or a number, all give Nothing.
        If root.ValueKind = JsonValueKind.Object AndAlso
           root.TryGetProperty(name, value) AndAlso value.ValueKind = JsonValueKind.String Then
            Return value.GetString()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows a little message. When there is an owner window, it is modal
    ''' to it. When there is no owner, the dialog is created with its own
    ''' invisible "owner" form; this form must not get a taskbar button
    ''' (otherwise it also shows on the taskbar as an unwanted button).
    ''' </summary>
    Private Shared Sub ShowInfo(owner As IWin32Window, text As String)
        If owner IsNot Nothing Then
            MessageBox.Show(owner, text, "License", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Without an owner, the message box would have no window to come to the front with.
        ' This 1x1 form sits at -32000,-32000, is TopMost, has no border and no taskbar
        ' button. It lifts the message box above other applications without showing anything
        ' itself.
        Using dummy As New Form() With {
                .TopMost = True, .ShowInTaskbar = False,
                .FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual,
                .Location = New Drawing.Point(-32000, -32000), .Size = New Drawing.Size(1, 1)
            }
            dummy.Show()
            ' Activating the helper form first gives keyboard focus to the message box that
            ' follows.
            dummy.Activate()
            MessageBox.Show(dummy, text, "License", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

#End Region

#Region "Session"

    Private Sub MarkValid()
        ' The set is Shared across instances. It is also changed from the background sync, so
        ' every access is locked.
        SyncLock _validThisSession
            _validThisSession.Add(Config.ProductCode)
        End SyncLock
    End Sub

    Private Sub ForgetSession()
        SyncLock _validThisSession
            _validThisSession.Remove(Config.ProductCode)
        End SyncLock
    End Sub

#End Region

#Region "Key format helpers (shared among the product flows)"

    ''' <summary>
    ''' Masks the key so that only the product prefix and the last four
    ''' characters remain visible: e.g. UT3D-*****-*****-*****-*DSFJ.
    ''' </summary>
    Public Shared Function MaskKey(key As String) As String
        ' Null or empty gives "", never Nothing.
        If String.IsNullOrEmpty(key) Then Return ""
        Dim t = key.Trim()
        Dim i = t.IndexOf("-"c)
        ' With no dash, or fewer than five characters after the first dash, the whole key is
        ' starred. This keeps a short key from being shown almost in full.
        If i < 0 OrElse t.Length < i + 6 Then Return New String("*"c, t.Length)
        Dim chars = t.ToCharArray()
        ' Everything after the first dash is starred except dashes and the last four
        ' characters. Example: "UT3D-AAAAA-BBBBB-CCCCC-DSDSF" has its first dash at index 4
        ' and length 28. Positions 5 to 23 are masked, giving "UT3D-*****-*****-*****-*SDSF".
        For p = i + 1 To chars.Length - 5
            If chars(p) <> "-"c Then chars(p) = "*"c
        Next
        Return New String(chars)
    End Function

    ''' <summary>
    ''' Normalises a license key into canonical format: takes the first
    ''' non-empty line (the user may paste several lines from an e-mail),
    ''' removes a leading "License key:" label, upper-cases, turns whitespace,
    ''' underscores and dashes into the separator -, collapses repeated
    ''' separators and trims them at both ends. In the four segments after
    ''' the prefix, confusable letters (O, I, L) are replaced by digits.
    ''' </summary>
    Public Shared Function NormalizeKey(key As String) As String
        If key Is Nothing Then Return ""
        ' If every line is blank, the original text is kept and goes on to the label removal
        ' and trimming below.
        For Each one In key.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If one.Trim() <> "" Then
                key = one
                Exit For
            End If
        Next
        key = Regex.Replace(key, "^\s*license\s*key\s*:?\s*", "", RegexOptions.IgnoreCase)
        ' The class covers whitespace, underscores and the Unicode hyphen and dash characters
        ' U+2010 to U+2015. The plain ASCII "-" is not in it; runs of that character are
        ' collapsed on the next step.
        Dim k = Regex.Replace(key.Trim().ToUpperInvariant(), "[\s_\u2010-\u2015]+", "-")
        ' Repeated separators are collapsed so that no empty segments remain.
        k = Regex.Replace(k, "-{2,}", "-").Trim("-"c)
        Dim parts = k.Split("-"c)
        If parts.Length = 5 Then
            For j = 1 To 4
                parts(j) = parts(j).Replace("O"c, "0"c).Replace("I"c, "1"c).Replace("L"c, "1"c)
            Next
            k = String.Join("-", parts)
        End If
        Return k
    End Function

    ''' <summary>
    ''' Does the key have the new format of this licensing. After the product
    ''' prefix only Crockford base32 characters are allowed, so this also
    ''' distinguishes legacy keys in other formats (here it will return False).
    ''' </summary>
    Public Shared Function IsNewFormatKey(normalizedKey As String) As Boolean
        ' The check is for a prefix of 2 to 8 letters or digits followed by four groups of
        ' five base32 characters. The prefix is not compared with this product's code here. A
        ' key for another product is caught by the server or by the product check on the
        ' returned file.
        Return Regex.IsMatch(normalizedKey, "^[A-Z0-9]{2,8}(-[0-9A-HJKMNP-TV-Z]{5}){4}$")
    End Function

#End Region

#Region "Asynchronous/Synchronous"

    ''' <summary>
    ''' The method is blocked until the asynchronous operation ends.
    ''' </summary>
    Friend Shared Function RunSync(Of T)(work As Func(Of Task(Of T))) As T
        ' Task.Run moves the work to the thread pool, so awaits inside it do not try to resume
        ' on a blocked UI thread, which would deadlock. GetAwaiter().GetResult() rethrows the
        ' original exception instead of an AggregateException.
        Return Task.Run(work).GetAwaiter().GetResult()
    End Function

    Private Shared Sub FireAndForget(t As Task)
        ' Reading Exception marks the fault as observed, so a failed background sync does not
        ' raise an unobserved task exception. This continuation runs only when the task
        ' faults.
        t.ContinueWith(Sub(x)
                           Dim observed = x.Exception
                       End Sub,
                       TaskContinuationOptions.OnlyOnFaulted)
    End Sub

#End Region

#Region "Online activation, trial, deactivation"

    ''' <summary>
    ''' Activates the license key online and stores the signed license file
    ''' the server returns. Keys that are not in the new format go to
    ''' <see cref="LegacyActivator"/> when it is set.
    ''' </summary>
    Public Async Function ActivateOnlineAsync(licenseKey As String) As Task(Of OperationResult)
        Dim key = NormalizeKey(licenseKey)
        ' Input that is empty after normalisation, for example only whitespace or dashes, is
        ' rejected before any call.
        If key = "" Then Return OperationResult.Fail("Please enter a license key.")

        ' A legacy key goes to the legacy activator (the other vendor's,
        ' e.g. LicenseSpring's, own activation path) and does not go into
        ' the new activation flow.
        If Not IsNewFormatKey(key) Then
            If LegacyActivator Is Nothing Then
                Return OperationResult.Fail(
                    "This does not look like a " & Config.ProductName & " license key " &
                    "(expected " & Config.ProductCode.ToUpperInvariant() & "-XXXXX-XXXXX-XXXXX-XXXXX).",
                    "bad_format")
            End If

            ' The legacy activator gets the raw input, only trimmed. Upper-casing and letter
            ' substitution would alter a key in another format. It runs on the thread pool so
            ' a blocking legacy call does not freeze the caller.
            Dim legacyError = Await Task.Run(Function() LegacyActivator.Invoke(licenseKey.Trim())).ConfigureAwait(False)
            ' A legacy activation stores no file in the new format, so CheckLicense still
            ' reports not activated afterwards.
            If legacyError Is Nothing Then Return OperationResult.Ok("License activated.")
            Return OperationResult.Fail(legacyError, "legacy_error")
        End If

        Dim result = Await _client.ActivateAsync(key).ConfigureAwait(False)
        If Not result.Success Then Return OperationResult.Fail(result.ErrorMessage, result.ErrorCode, result.IsNetworkError)

        Return StoreLicenseText(result.LicenseFileText, "License activated.")
    End Function

    ''' <summary>
    ''' Starts the trial period on the server and stores the trial license
    ''' file. Without network it comes back as a network error.
    ''' </summary>
    Public Async Function StartTrialAsync() As Task(Of OperationResult)
        Dim result = Await _client.StartTrialAsync(False).ConfigureAwait(False)
        If Not result.Success Then
            Return OperationResult.Fail(result.ErrorMessage, result.ErrorCode, result.IsNetworkError)
        End If

        Return StoreLicenseText(result.LicenseFileText, "Trial started.")
    End Function

    ''' <summary>
    ''' Deactivates the current license seat online: after this, the license can be
    ''' activated on another computer. On the server the seat is freed, and the local
    ''' license file is deleted. The license key is taken from the local license file.
    ''' </summary>
    Public Async Function DeactivateOnlineAsync() As Task(Of OperationResult)
        Dim data = CurrentLicense()
        ' The key comes from the verified local file. With no file there is nothing to release
        ' and no call is made.
        If data Is Nothing Then Return OperationResult.Fail("There is no license on this computer.")

        Dim result = Await _client.DeactivateAsync(data.LicenseKey).ConfigureAwait(False)

        ' not_activated: the seat is already free on the server (e.g. an earlier
        ' attempt whose answer was lost); the local file is removed anyway.
        If result.Success OrElse result.ErrorCode = "not_activated" Then
            ' "not_activated" means the seat is already free on the server, so the local file
            ' is removed as if the release had succeeded.
            LicenseFile.Delete(Config.ProductCode)
            ForgetSession()
            Return OperationResult.Ok("The license was released from this computer. " &
                                      "You can now activate it on another computer.")
        End If

        Return OperationResult.Fail(result.ErrorMessage, result.ErrorCode, result.IsNetworkError)
    End Function

    ''' <summary>
    ''' After the server revoked or suspended the license and the local file
    ''' was removed: asks the server for a trial license for this computer
    ''' and stores it if it verifies.
    ''' </summary>
    Private Async Function RestoreAfterRemovalAsync() As Task
        Dim result = Await _client.StartTrialAsync(True).ConfigureAwait(False)
        If result.Success AndAlso result.LicenseFileText IsNot Nothing Then
            Dim err As String = Nothing
            ' The replacement is saved only if it verifies for this product and computer, so a
            ' bad answer never lands on disk.
            If VerifyForThisComputer(result.LicenseFileText, err) IsNot Nothing Then
                LicenseFile.Save(Config.ProductCode, result.LicenseFileText)
            End If
        End If
    End Function

    ''' <summary>
    ''' Synchronisation with the server: validates this computer's locally
    ''' saved license. On <c>license_revoked</c> or <c>license_suspended</c>
    ''' the local file is removed; on <c>license_expired</c>,
    ''' <c>license_not_started</c> or changed dates the license is activated
    ''' again to get an updated file; when the seat is not activated on this
    ''' computer, it is claimed again.
    ''' </summary>
    ''' <returns>True if the local license was removed or is no longer valid
    ''' after the update, False otherwise (including no answer, e.g. no
    ''' network, or no license present).</returns>
    Public Async Function RefreshFromServerAsync() As Task(Of Boolean)
        Dim current = CurrentLicense()
        If current Is Nothing Then Return False

        Dim result = Await _client.ValidateAsync(current.LicenseKey).ConfigureAwait(False)
        ' No answer, a failed call or a non-object body leaves the local license untouched and
        ' counts as "nothing changed".
        If Not result.Success OrElse result.Json.ValueKind <> JsonValueKind.Object Then Return False

        Dim reason = JsonText(result.Json, "reason")
        If reason = "license_revoked" OrElse reason = "license_suspended" Then
            RemoveLocalLicense()
            ' True is returned even when no replacement trial could be stored.
            Await RestoreAfterRemovalAsync().ConfigureAwait(False)
            Return True
        End If

        ' Activation status on this computer
        Dim status As JsonElement = Nothing
        ' Only a JSON literal true counts. A missing property, a null value or any other value
        ' leaves this False.
        Dim activatedHere = result.Json.TryGetProperty("activated_on_this_machine", status) AndAlso
                          status.ValueKind = JsonValueKind.True

        ' Date mismatch check
        If reason = "license_expired" OrElse reason = "license_not_started" OrElse (reason Is Nothing AndAlso activatedHere) Then
            ' Dates are compared as the raw strings, and a missing value on either side counts
            ' as "". So a license without an expiration date on both sides is not a mismatch.
            Dim dateMismatch = Not String.Equals(If(JsonText(result.Json, "expiration_date"), ""), If(current.ExpirationDate, ""), StringComparison.Ordinal) OrElse
                               Not String.Equals(If(JsonText(result.Json, "start_date"), ""), If(current.StartDate, ""), StringComparison.Ordinal)

            ' When the server reports the license as valid and active here, a new file is
            ' fetched only if its dates differ from the local copy. When it reports expired or
            ' not started, a new file is fetched only if the local copy still lets the program
            ' run, which means the local copy is out of date.
            If If(reason Is Nothing, dateMismatch, CheckLicense().CanRun) Then
                Dim act = Await _client.ActivateAsync(current.LicenseKey).ConfigureAwait(False)
                If act.Success AndAlso act.LicenseFileText IsNot Nothing Then
                    Dim err As String = Nothing
                    If VerifyForThisComputer(act.LicenseFileText, err) IsNot Nothing Then
                        LicenseFile.Save(Config.ProductCode, act.LicenseFileText)
                        ' The fresh file may itself be expired or not yet started. True is
                        ' returned in that case so the caller knows the program should no
                        ' longer run.
                        Return Not CheckLicense().CanRun
                    End If
                End If
            End If
        ElseIf result.Json.TryGetProperty("activated_on_this_machine", status) AndAlso status.ValueKind = JsonValueKind.False Then
            ' Not activated on this computer: claim the seat again
            Dim act = Await _client.ActivateAsync(current.LicenseKey).ConfigureAwait(False)
            If act.Success AndAlso act.LicenseFileText IsNot Nothing Then
                Dim err As String = Nothing
                If VerifyForThisComputer(act.LicenseFileText, err) IsNot Nothing Then
                    LicenseFile.Save(Config.ProductCode, act.LicenseFileText)
                    ' Reports no loss without checking the dates of the file just saved.
                    Return False
                End If
            ElseIf Not act.IsNetworkError Then
                ' The server refused the activation (revoked, suspended, seat taken, etc.):
                ' remove the local license and try to recover.
                RemoveLocalLicense()
                Await RestoreAfterRemovalAsync().ConfigureAwait(False)
                Return True
            End If
        End If

        Return False
    End Function

#End Region

End Class
