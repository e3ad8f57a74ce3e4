Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Hands out free trial time without a server: OfflineTrialDays in total,
''' counted from the first run. The start date is kept in HKCU under a
''' GUID-shaped key and in a hidden file, mirrored, so a missing or
''' differing copy ends the trial.
''' </summary>
Friend NotInheritable Class LocalTrial
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns whole trial days left. It returns 0 when the trial is off, either copy is
    ''' missing or differs, the clock was set back, or anything throws. The very first run
    ''' writes both copies and returns the full allowance.
    ''' </summary>
    Public Shared Function DaysLeft(config As LicenseConfig, nowUtc As DateTimeOffset) As Integer
        If config.OfflineTrialDays <= 0 Then Return 0
        Try
            Dim r As DateTimeOffset? = ReadRegistry(config)
            Dim f As DateTimeOffset? = ReadFile(config)

            If Not r.HasValue AndAlso Not f.HasValue Then
                WriteRegistry(config, nowUtc)
                WriteFile(config, nowUtc)
                Return config.OfflineTrialDays
            End If

            ' Only one copy is present, so the trial ends rather than rebuilding the missing
            ' one.
            If Not r.HasValue OrElse Not f.HasValue Then
                Return 0                                   ' tampered — one surviving copy
            End If

            ' Both copies are written from the same nowUtc, so they normally match exactly. A
            ' one-minute gap is still accepted.
            If Math.Abs((r.Value - f.Value).TotalMinutes) > 1 Then
                Return 0                                   ' tampered — copies disagree
            End If

            Dim started = r.Value
            ' A clock up to one day behind the start date is tolerated. Anything earlier ends
            ' the trial.
            If nowUtc < started.AddDays(-1) Then Return 0  ' clock pushed back
            ' Only whole days elapsed count, and the result never goes below 0. For example, a
            ' 14-day trial started 3.5 days ago gives floor 3, so 11 days are left.
            Return Math.Max(config.OfflineTrialDays - CInt(Math.Floor((nowUtc - started).TotalDays)), 0)
        Catch
            Return 0
        End Try
    End Function

    Private Shared Function Hidden(config As LicenseConfig) As String
        Using sha = SHA256.Create()
            ' The key name depends on the product code and the machine id. It stays the same
            ' across runs but differs per product and machine. The first 16 bytes of the
            ' SHA-256 hash make the GUID.
            Dim bytes = sha.ComputeHash(Encoding.UTF8.GetBytes("c2w-trial|" & config.ProductCode & "|" & MachineId.GetId()))
            Return "{" & New Guid(bytes.Take(16).ToArray()).ToString().ToUpperInvariant() & "}"
        End Using
    End Function

    Private Shared Function RegPath(config As LicenseConfig) As String
        Return "Software\Classes\CLSID\" & Hidden(config)
    End Function

    Private Shared Function FilePath(config As LicenseConfig) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                            "Microsoft",
                            Hidden(config).Trim("{"c, "}"c) & ".dat")
    End Function

    ' the stored value is base64 of the 8-byte ticks value XOR'd with a
    ' constant, so it is not just a readable date to hand-edit.
    Private Shared Function Encode(d As DateTimeOffset) As String
        Return Convert.ToBase64String(BitConverter.GetBytes(d.UtcTicks Xor &H3C5A3C5A3C5A3C5AL))
    End Function

    Private Shared Function Decode(s As String) As DateTimeOffset?
        Try
            Dim bytes = Convert.FromBase64String(s.Trim())
            ' A value that is not 8 bytes, is not base64, or holds ticks out of range reads as
            ' absent. That then counts as a missing copy.
            If bytes.Length <> 8 Then Return Nothing
            Return New DateTimeOffset(BitConverter.ToInt64(bytes, 0) Xor &H3C5A3C5A3C5A3C5AL, TimeSpan.Zero)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function ReadRegistry(config As LicenseConfig) As DateTimeOffset?
        Using key = Registry.CurrentUser.OpenSubKey(RegPath(config), False)
            Dim s = TryCast(key?.GetValue(String.Empty), String)
            If String.IsNullOrEmpty(s) Then Return Nothing
            Return Decode(s)
        End Using
    End Function

    Private Shared Sub WriteRegistry(config As LicenseConfig, d As DateTimeOffset)
        Using key = Registry.CurrentUser.CreateSubKey(RegPath(config))
            key.SetValue(String.Empty, Encode(d))
        End Using
    End Sub

    Private Shared Function ReadFile(config As LicenseConfig) As DateTimeOffset?
        Dim p = FilePath(config)
        If Not IO.File.Exists(p) Then Return Nothing
        Return Decode(IO.File.ReadAllText(p))
    End Function

    Private Shared Sub WriteFile(config As LicenseConfig, d As DateTimeOffset)
        Dim p = FilePath(config)
        ' The directory is created first because WriteAllText does not create folders.
        IO.Directory.CreateDirectory(Path.GetDirectoryName(p))
        IO.File.WriteAllText(p, Encode(d))
        File.SetAttributes(p, FileAttributes.Hidden)
    End Sub
End Class
