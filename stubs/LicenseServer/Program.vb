' STAND-IN for the AlvoZo licensing server, for local runs and tests only; not the real server.
' It always refuses: it holds no key pair, signs nothing and never answers with a license_file.
' Usage: LicenseServer.exe http://127.0.0.1:8790/
' Answers POST .../activate, .../trial, .../deactivate and .../validate (the last path segment
' decides) with a 4xx status and a JSON body {"code": ..., "message": ...}.
Module Program

    ''' <summary>The form fields each endpoint needs, as LicenseApiClient posts them.</summary>
    Private ReadOnly RequiredFields As New Dictionary(Of String, String()) From {
        {"activate", {"license_key", "machine_id", "product"}},
        {"trial", {"product", "machine_id"}},
        {"deactivate", {"license_key", "machine_id"}},
        {"validate", {"license_key", "machine_id"}}
    }

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("License server stand-in (always refuses) listening on " & args(0))
        Do
            Dim context = listener.GetContext()
            Try
                Dim path = context.Request.Url.AbsolutePath.TrimEnd("/"c)
                Dim endpoint = path.Substring(path.LastIndexOf("/"c) + 1)
                Dim fields As Specialized.NameValueCollection
                Using reader As New IO.StreamReader(context.Request.InputStream, Encoding.UTF8)
                    fields = Web.HttpUtility.ParseQueryString(reader.ReadToEnd())
                End Using
                Dim code As String = Nothing, message As String = Nothing
                Dim status = Refuse(context.Request.HttpMethod, endpoint, fields, code, message)

                Dim body = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(
                    New Dictionary(Of String, String) From {{"code", code}, {"message", message}}))
                context.Response.StatusCode = status
                context.Response.ContentType = "application/json; charset=utf-8"
                context.Response.ContentLength64 = body.Length
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
                Console.WriteLine(context.Request.HttpMethod & " " & path & " -> " & status & " " & code)
            Catch ex As Exception
                Console.WriteLine(context.Request.HttpMethod & " " & context.Request.Url.AbsolutePath & " failed: " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>Works out the refusal for one request: its status, code and message.</summary>
    Private Function Refuse(method As String, endpoint As String, fields As Specialized.NameValueCollection,
                            ByRef code As String, ByRef message As String) As Integer
        If method <> "POST" Then
            code = "method_not_allowed" : message = "Only POST is answered."
            Return 405
        End If
        If Not RequiredFields.ContainsKey(endpoint) Then
            code = "unknown_endpoint" : message = "There is no endpoint '" & endpoint & "'."
            Return 404
        End If
        For Each name In RequiredFields(endpoint)
            If String.IsNullOrEmpty(fields(name)) Then
                code = "missing_field" : message = "The field '" & name & "' is required."
                Return 400
            End If
        Next

        Select Case endpoint
            Case "activate"
                Dim prefix = fields("license_key").Split("-"c)(0)
                If Not String.Equals(prefix, fields("product"), StringComparison.OrdinalIgnoreCase) Then
                    code = "wrong_product"
                    message = "This license key (" & prefix.ToUpperInvariant() & "-...) is not for the product '" & fields("product") & "'."
                    Return 403
                End If
                code = "license_not_found" : message = "No license with this key was found for '" & fields("product") & "'."
                Return 404
            Case "trial"
                code = "trial_not_available"
                message = "No trial of '" & fields("product") & "' is available for this computer (" &
                          If(fields("machine_name"), fields("machine_id")) & ")."
                Return 403
            Case Else
                code = "license_not_found" : message = "No license with this key was found."
                Return 404
        End Select
    End Function

End Module
