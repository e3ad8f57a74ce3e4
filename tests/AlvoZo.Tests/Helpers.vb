Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.ExceptionServices

' Windows Forms under Mono wants one UI thread: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A product code of the test's own, with its manager; Dispose removes what the module keeps for
''' it (licence files, the HKCU key, the offline trial's two copies and the installer's HKLM key).
''' </summary>
Friend NotInheritable Class TestProduct
    Implements IDisposable

    Public ReadOnly Config As LicenseConfig
    Public ReadOnly Manager As LicenseManager

    Public Sub New(serverUrl As String, Optional configure As Action(Of LicenseConfig) = Nothing)
        Config = New LicenseConfig("t" & Guid.NewGuid().ToString("N").Substring(0, 6), "Test Product", "2.1")
        Config.ServerBaseUrl = serverUrl
        configure?.Invoke(Config)
        Manager = New LicenseManager(Config)
    End Sub

    ''' <summary>A key in the new format whose prefix is this product's code.</summary>
    Public ReadOnly Property Key As String
        Get
            Return Config.ProductCode.ToUpperInvariant() & "-ABCDE-FGH12-JKMNP-QRSTV"
        End Get
    End Property

    ''' <summary>Where the installer leaves its handoff values.</summary>
    Public ReadOnly Property InstallerKey As String
        Get
            Return "SOFTWARE\AlvoZo\" & Config.ProductCode
        End Get
    End Property

    ''' <summary>Calls one of LocalTrial's private shared members with one argument.</summary>
    Private Shared Function CallLocalTrial(name As String, argument As Object) As String
        Dim trial = GetType(LicenseManager).Assembly.GetType("AlvoZo.Licensing.LocalTrial")
        Return CStr(trial.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {argument}))
    End Function

    ''' <summary>The offline trial's registry key or file (LocalTrial.RegPath / FilePath).</summary>
    Public Function TrialPath(name As String) As String
        Return CallLocalTrial(name, Config)
    End Function

    ''' <summary>A trial start as LocalTrial stores it (LocalTrial.Encode).</summary>
    Public Shared Function TrialMark(started As DateTimeOffset) As String
        Return CallLocalTrial("Encode", started)
    End Function

    Public Sub SetTrial(registryStart As DateTimeOffset, fileStart As DateTimeOffset)
        Using key = Registry.CurrentUser.CreateSubKey(TrialPath("RegPath"))
            key.SetValue("", TrialMark(registryStart))
        End Using
        Directory.CreateDirectory(Path.GetDirectoryName(TrialPath("FilePath")))
        File.WriteAllText(TrialPath("FilePath"), TrialMark(fileStart))
    End Sub

    Public Sub SetHandoff(name As String, value As String)
        Using key = Registry.LocalMachine.CreateSubKey(InstallerKey)
            key.SetValue(name, value)
        End Using
    End Sub

    Public Function Handoff(name As String) As String
        Using key = Registry.LocalMachine.OpenSubKey(InstallerKey)
            Return TryCast(key?.GetValue(name), String)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        LicenseFile.Delete(Config.ProductCode)
        Registry.CurrentUser.DeleteSubKeyTree("Software\AlvoZo\Licensing\" & Config.ProductCode, False)
        Registry.CurrentUser.DeleteSubKeyTree(TrialPath("RegPath"), False)
        File.Delete(TrialPath("FilePath"))
        Registry.LocalMachine.DeleteSubKeyTree(InstallerKey, False)
    End Sub
End Class

''' <summary>The licence server stand-in (stubs/LicenseServer), started once on a free loopback port, shared by the test classes.</summary>
Public NotInheritable Class StandInServer
    Implements IDisposable

    Private ReadOnly _process As Process
    Public ReadOnly Url As String

    Public Sub New()
        Dim prefix = "http://127.0.0.1:" & FreePort() & "/"
        Url = prefix & "wp-json/obvolix/v1"
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenseServer.exe")
        _process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & prefix) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Its first line comes once it listens.
        _process.StandardOutput.ReadLine()
    End Sub

    ''' <summary>A loopback address where nothing listens: the server cannot be reached.</summary>
    Public Shared ReadOnly Property Unreachable As String
        Get
            Return "http://127.0.0.1:" & FreePort() & "/v1"
        End Get
    End Property

    Friend Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
        _process.Dispose()
    End Sub
End Class

<CollectionDefinition("stand-in")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInServer)
End Class

''' <summary>
''' Works modal windows from a Windows Forms timer, whose ticks run inside their modal loop.
''' </summary>
Friend Module Ui

    ''' <summary>
    ''' The one thread that shows every window of the test run: Windows Forms under Mono posts the
    ''' continuations of the window's awaits to the thread that first used it.
    ''' </summary>
    Private ReadOnly UiWork As New Concurrent.BlockingCollection(Of Action)()
    Private ReadOnly UiThread As Threading.Thread = StartUiThread()

    Private Function StartUiThread() As Threading.Thread
        Dim thread As New Threading.Thread(Sub()
                                               For Each work In UiWork.GetConsumingEnumerable()
                                                   work()
                                               Next
                                           End Sub) With {.IsBackground = True}
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start()
        Return thread
    End Function

    ''' <summary>
    ''' Calls open on the UI thread, where it shows a modal window; meanwhile each step in turn is
    ''' tried on the ticks with the newest open form until it returns True. A failed step, or a step
    ''' not done in 30 seconds, closes the windows and fails the test.
    ''' </summary>
    Public Function Drive(Of T)(open As Func(Of T), ParamArray steps As Func(Of Form, Boolean)()) As T
        Dim done = 0
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim result As T, seen = ""
        Using finished As New Threading.ManualResetEventSlim()
            UiWork.Add(
                Sub()
                    Dim giveUp = DateTime.UtcNow.AddSeconds(30)
                    Using timer As New Timer() With {.Interval = 50}
                        AddHandler timer.Tick,
                            Sub()
                                Dim forms = Application.OpenForms.Cast(Of Form)().ToArray()
                                If forms.Length = 0 Then Return
                                seen = String.Join(", ", forms.Select(Function(f) f.GetType().Name))
                                Try
                                    If done < steps.Length AndAlso steps(done)(forms.Last()) Then done += 1
                                Catch ex As Exception
                                    failure = ExceptionDispatchInfo.Capture(ex)
                                End Try
                                If failure IsNot Nothing OrElse DateTime.UtcNow > giveUp Then
                                    For Each f In forms.Reverse() : f.Close() : Next
                                End If
                            End Sub
                        timer.Start()
                        Try
                            result = open()
                        Catch ex As Exception
                            failure = ExceptionDispatchInfo.Capture(ex)
                        End Try
                    End Using
                    finished.Set()
                End Sub)
            finished.Wait()
        End Using
        failure?.Throw()
        Assert.True(done = steps.Length, "Step " & (done + 1) & " of " & steps.Length & " was not reached; open: " & seen)
        Return result
    End Function

    ''' <summary>A step on the activation window.</summary>
    Public Function OnWindow(work As Action(Of Form)) As Func(Of Form, Boolean)
        Return Function(f)
                   If TypeOf f IsNot ActivationForm Then Return False
                   work(f)
                   Return True
               End Function
    End Function

    ''' <summary>A step on a message box: its text is checked, then OK is pressed.</summary>
    Public Function OnMessage(check As Action(Of String)) As Func(Of Form, Boolean)
        Return Function(f)
                   Dim textField = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                   If textField Is Nothing Then Return False
                   check(CStr(textField.GetValue(f)))
                   f.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                   Return True
               End Function
    End Function

    ''' <summary>A step on a Mono file dialog: types the file name and presses Open / Save.</summary>
    Public Function OnFileDialog(fileName As String) As Func(Of Form, Boolean)
        Return Function(f)
                   Dim nameBox = AllControls(f).OfType(Of ComboBox)().FirstOrDefault(
                       Function(c) c.DropDownStyle = ComboBoxStyle.DropDown AndAlso c.GetType() Is GetType(ComboBox))
                   If nameBox Is Nothing OrElse TypeOf f Is ActivationForm Then Return False
                   nameBox.Text = fileName
                   Dim accept = CType(f.AcceptButton, Button)
                   Later(accept, AddressOf accept.PerformClick)
                   Return True
               End Function
    End Function

    ''' <summary>
    ''' Does the work from the message loop, after the tick: a dialog that it opens would otherwise
    ''' run inside the tick, and the timer would not tick again until it closed.
    ''' </summary>
    Public Sub Later(control As Control, work As MethodInvoker)
        control.BeginInvoke(work)
    End Sub

    ''' <summary>Closes the activation window with its Close / Continue trial button.</summary>
    Public Function CloseWindow() As Func(Of Form, Boolean)
        Return OnWindow(Sub(w) Ctl(Of Button)(w, "btnClose").PerformClick())
    End Function

    Public Function Ctl(Of TControl As Control)(form As Form, name As String) As TControl
        Return CType(form.Controls.Find(name, True).Single(), TControl)
    End Function

    Private Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' Runs EnsureLicensed; gives its result, the window's status text and the caption of its close
    ''' button, which it presses.
    ''' </summary>
    Public Function StartUp(manager As LicenseManager, ByRef status As String, ByRef closeText As String,
                            Optional ByRef message As String = Nothing) As Boolean
        Dim shownStatus As String = Nothing, shownClose As String = Nothing, returned As String = Nothing
        Dim result = Drive(Function() manager.EnsureLicensed(Nothing, returned),
            OnWindow(Sub(w)
                         shownStatus = Ctl(Of Label)(w, "lblStatus").Text
                         shownClose = Ctl(Of Button)(w, "btnClose").Text
                         Ctl(Of Button)(w, "btnClose").PerformClick()
                     End Sub))
        status = shownStatus : closeText = shownClose : message = returned
        Return result
    End Function

End Module
