' Sends form-encoded POST requests to the licensing server and turns each reply into an ApiResult.
' Each public method builds a field dictionary from its arguments, the config and MachineId
' values, then passes it to PostAsync. PostAsync appends the endpoint name to the configured base
' URL, applies a per-request timeout, and hands the status and body to ParseResponse. All
' instances share one static HttpClient, so the config is the only per-instance state. HTTP
' request failures, cancellations and unparseable bodies come back as ApiResult values rather than
' as exceptions.
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading

''' <summary>Outcome of one call to the licensing server.</summary>
Public Class ApiResult
    ''' <summary>The server accepted the request.</summary>
    Public Property Success As Boolean

    ''' <summary>Top-level <c>license_file</c> string of a successful response.</summary>
    Public Property LicenseFileText As String

    ''' <summary><c>code</c> of the error response on failure (or transport keywords).</summary>
    Public Property ErrorCode As String

    ''' <summary><c>message</c> of the error response on failure.</summary>
    Public Property ErrorMessage As String

    ''' <summary>Transport-level failure: show "cannot reach the server /
    ''' check the proxy" and let the caller offer the offline flow.</summary>
    Public Property IsNetworkError As Boolean

    ''' <summary>Raw response body, for endpoint-specific fields.</summary>
    Public Property Json As JsonElement
End Class

''' <summary>
''' HTTPS client for the product-facing endpoints.
''' </summary>
Public Class LicenseApiClient

    ''' <summary>
    ''' Supplies the base URL, the timeout and the product, version and edition fields sent with
    ''' each request.
    ''' </summary>
    Private ReadOnly _config As LicenseConfig

    ' One process-wide HttpClient, system proxy aware. Its timeout is left at
    ' infinity so TimeoutSeconds is the SOLE timeout knob, applied per request
    ' below.
    Private Shared ReadOnly _http As HttpClient = CreateHttpClient()

    Public Sub New(config As LicenseConfig)
        _config = config
    End Sub

    Private Shared Function CreateHttpClient() As HttpClient
        ' Requests go through the system default proxy with the current user's default
        ' credentials, so proxies that need Windows authentication can be passed. Gzip and deflate
        ' responses are decompressed before parsing.
        Dim handler As New HttpClientHandler() With {
            .UseProxy = True,
            .Proxy = WebRequest.DefaultWebProxy,
            .DefaultProxyCredentials = CredentialCache.DefaultCredentials,
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        }
        Dim client = New HttpClient(handler) With {
            .Timeout = Timeout.InfiniteTimeSpan
        }
        client.DefaultRequestHeaders.UserAgent.ParseAdd("AlvoZo-Licensing/1.0")
        Return client
    End Function

    ''' <summary>
    ''' The key is trimmed before sending, so a Nothing key throws NullReferenceException before any
    ''' request is made.
    ''' </summary>
    Public Function ActivateAsync(licenseKey As String) As Task(Of ApiResult)
        Return PostAsync("activate", New Dictionary(Of String, String) From {
            {"license_key", licenseKey.Trim()},
            {"machine_id", MachineId.GetId()},
            {"machine_name", MachineId.GetMachineName()},
            {"product", _config.ProductCode},
            {"app_version", _config.AppVersion},
            {"edition", _config.Edition}
        })
    End Function

    ''' <summary>
    ''' The flag is sent as "1" or "0" because form fields carry only strings.
    ''' </summary>
    Public Function StartTrialAsync(Optional restoreOnly As Boolean = False) As Task(Of ApiResult)
        Return PostAsync("trial", New Dictionary(Of String, String) From {
            {"product", _config.ProductCode},
            {"machine_id", MachineId.GetId()},
            {"machine_name", MachineId.GetMachineName()},
            {"app_version", _config.AppVersion},
            {"edition", _config.Edition},
            {"restore_only", If(restoreOnly, "1", "0")}
        })
    End Function

    Public Function DeactivateAsync(licenseKey As String) As Task(Of ApiResult)
        Return PostAsync("deactivate", New Dictionary(Of String, String) From {
            {"license_key", licenseKey.Trim()},
            {"machine_id", MachineId.GetId()}
        })
    End Function

    Public Function ValidateAsync(licenseKey As String) As Task(Of ApiResult)
        Return PostAsync("validate", New Dictionary(Of String, String) From {
            {"license_key", licenseKey.Trim()},
            {"machine_id", MachineId.GetId()}
        })
    End Function

    ''' <summary>
    ''' A 2xx response counts as success even when license_file is missing or is not a string. In
    ''' that case LicenseFileText stays Nothing, and callers must check it.
    ''' </summary>
    Private Shared Function ParseResponse(ok As Boolean, status As Integer, body As String) As ApiResult
        Dim result As New ApiResult()
        Try
            Using doc = JsonDocument.Parse(body)
                ' Cloning lets the element outlive the JsonDocument, which is disposed at End
                ' Using.
                Dim root = doc.RootElement.Clone()
                result.Json = root
                If ok Then
                    result.Success = True
                    Dim licenseFile As JsonElement
                    If root.ValueKind = JsonValueKind.Object AndAlso
                       root.TryGetProperty("license_file", licenseFile) AndAlso
                       licenseFile.ValueKind = JsonValueKind.String Then
                        result.LicenseFileText = licenseFile.GetString()
                    End If
                Else
                    Dim code As JsonElement, message As JsonElement
                    Dim isObj = (root.ValueKind = JsonValueKind.Object)
                    ' If the body has no string "code", the status is used instead. For example, a
                    ' 404 with a JSON body of {} gives ErrorCode "http_404" and the generic
                    ' message.
                    result.ErrorCode = If(isObj AndAlso root.TryGetProperty("code", code) AndAlso
                                          code.ValueKind = JsonValueKind.String,
                                          code.GetString(), "http_" & status.ToString())
                    result.ErrorMessage = If(isObj AndAlso root.TryGetProperty("message", message) AndAlso
                                             message.ValueKind = JsonValueKind.String,
                                             message.GetString(),
                                             "The license server returned an error (" & status.ToString() & ").")
                    ' Rate limiting and server errors are flagged as network errors so the caller
                    ' can offer the offline flow. For example, 503 gives True and 403 gives False.
                    result.IsNetworkError = (status = 429 OrElse status >= 500)
                End If
            End Using
        Catch ex As JsonException
            ' A body that is not JSON, such as a proxy's HTML page, is treated as a network
            ' failure even when the status was 2xx.
            result.Success = False
            result.IsNetworkError = True
            result.ErrorCode = "bad_response"
            result.ErrorMessage = "Unexpected answer from the license server (" & status.ToString() &
                                   "). A proxy or firewall may be blocking it."
        End Try
        Return result
    End Function

    Private Async Function PostAsync(endpoint As String,
                                     fields As Dictionary(Of String, String)) As Task(Of ApiResult)
        ' Trimming avoids a double slash. For example, a base ending in "/v1/" becomes
        ' ".../v1/activate".
        Dim url = _config.ServerBaseUrl.TrimEnd("/"c) & "/" & endpoint
        ' With the default completion option, PostAsync reads the whole body under this token, so
        ' TimeoutSeconds limits the full exchange. A value of 0 cancels at once and gives
        ' network_error.
        Using cts As New CancellationTokenSource(TimeSpan.FromSeconds(_config.TimeoutSeconds))
            Try
                Using content As New FormUrlEncodedContent(fields)
                    Using response = Await _http.PostAsync(url, content, cts.Token).ConfigureAwait(False)
                        Dim body = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                        ' Non-2xx statuses do not throw here. IsSuccessStatusCode chooses the
                        ' branch in ParseResponse.
                        Return ParseResponse(response.IsSuccessStatusCode, CInt(response.StatusCode), body)
                    End Using
                End Using
            Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse
                  TypeOf ex Is TaskCanceledException OrElse TypeOf ex Is OperationCanceledException
                ' A timeout raises a cancellation exception, so it ends here with the same message
                ' as an unreachable server.
                Return New ApiResult() With {
                    .Success = False,
                    .IsNetworkError = True,
                    .ErrorCode = "network_error",
                    .ErrorMessage =
                        "Could not reach the license server. Check the internet connection " &
                        "or proxy, or use offline activation."
                }
            End Try
        End Using
    End Function

End Class
