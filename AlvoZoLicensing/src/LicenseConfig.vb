''' <summary>
''' Configuration for the licensing module. Each AlvoZo product constructs one
''' <see cref="LicenseConfig"/> (product code, name, version) and passes it to the
''' shared licensing services.
''' </summary>
Public Class LicenseConfig

    ''' <summary>Public key that verifies the signature on <c>.c2wlic</c>
    ''' files. Embedded so the app does not need to read the PEM from disk.</summary>
    Public Const DefaultPublicKeyPem As String =
        "-----BEGIN PUBLIC KEY-----" & vbLf &
        "MIIBIjANBgkqhkiG9w0BAQEFAAOCAQ8AMIIBCgKCAQEAtnH2cJ6MRkA07K4fELIN" & vbLf &
        "1GPOUpVrEV9oHDsUJ0hZVBNBZv1cfpt4/WiAWezZghkXHdr2I7NNIHzLdvncxX0d" & vbLf &
        "jLcsaYZzNrl17fyzC6DjgH9eMQjBzDsKO+Km9F2lKgZGX8vPjuFnifNOVGMM2IKi" & vbLf &
        "iD2bOBy9S2MUcH8EYiRwRGbP8KanOOFgvRmu6F3w8qPw326MBFHKpdJaG9hBs3+s" & vbLf &
        "hnvmIOPmyYGwmoDTR2aWJfF7FHF06fKvvm4eFX9mTXUf2YChyqnlkcfsdtIUMcR7" & vbLf &
        "AOi9lidgxp4VTC6jKj0+vqqxQNHQSZUrl0eUOg1NpvaniqRrBY9C6WeO+p+j4crk" & vbLf &
        "NwIDAQAB" & vbLf &
        "-----END PUBLIC KEY-----"

    ''' <summary>
    ''' PostAsync trims a trailing slash before appending the endpoint name, so the base works with
    ''' or without one.
    ''' </summary>
    Public Const DefaultServerBaseUrl As String = "https://licensing.alvozo.example/wp-json/obvolix/v1"
    Public Const DefaultPortalUrl As String = "https://licensing.alvozo.example/activate/"

    Public Property ProductCode As String
    Public Property ProductName As String
    Public Property AppVersion As String = ""
    Public Property ServerBaseUrl As String = DefaultServerBaseUrl
    Public Property PortalUrl As String = DefaultPortalUrl
    Public Property PublicKeyPem As String = DefaultPublicKeyPem
    Public Property ExpirationWarningDays As Integer = 15
    Public Property AutoTrialEnabled As Boolean = True
    ' Beta/preview build; the API receives the resulting edition.
    Public Property IsBeta As Boolean = False
    ''' <summary>
    ''' Non-beta builds send an empty edition. The field itself is always posted.
    ''' </summary>
    Friend ReadOnly Property Edition As String
        Get
            Return If(IsBeta, "beta", "")
        End Get
    End Property
    Public Property OfflineTrialDays As Integer = 30
    ''' <summary>
    ''' Slack that ClockGuard allows below its stored mark before reporting a turned-back clock.
    ''' </summary>
    Public Property ClockToleranceHours As Integer = 48
    Public Property ShowTransferOptions As Boolean = True
    ''' <summary>
    ''' Applies per request, to both send and body read. The shared HttpClient's own timeout is
    ''' infinite.
    ''' </summary>
    Public Property TimeoutSeconds As Integer = 20

    Public Sub New(productCode As String, productName As String, Optional appVersion As String = "")
        ' " Draft " becomes "draft", so registry paths and the posted product field do not vary
        ' with case or spacing. A productCode of Nothing throws here.
        Me.ProductCode = productCode.Trim().ToLowerInvariant()
        Me.ProductName = productName
        Me.AppVersion = appVersion
    End Sub

    ''' <summary>
    ''' Per-user key under HKCU that holds the clock mark and the consumed-fingerprint list.
    ''' </summary>
    Friend ReadOnly Property UserRegistryPath As String
        Get
            Return "Software\AlvoZo\Licensing\" & ProductCode
        End Get
    End Property

    ''' <summary>
    ''' HKLM key that the installer writes the pending key or file path to.
    ''' </summary>
    Friend ReadOnly Property InstallerRegistryPath As String
        Get
            Return "SOFTWARE\AlvoZo\" & ProductCode
        End Get
    End Property

End Class
