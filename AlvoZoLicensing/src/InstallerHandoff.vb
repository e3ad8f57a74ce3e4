Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Reads the one-shot activation secret the installer drops at
''' <c>HKLM\SOFTWARE\&lt;vendor&gt;\&lt;product&gt;</c>. The value is consumed by
''' a successful activation, cleared, and recorded (fingerprint only, under the
''' per-user key) so a leftover registry entry is never re-activated. A
''' machine-scoped secret with a per-user consumed marker and cleanup is
''' intentional.
''' </summary>
Friend NotInheritable Class InstallerHandoff

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the value is missing or blank, or when its fingerprint is already in
    ''' this user's consumed list.
    ''' </summary>
    Public Shared Function GetPendingKey(config As LicenseConfig) As String
        Dim value = ReadMachineValue(config, "PendingLicenseKey")
        If String.IsNullOrWhiteSpace(value) OrElse WasConsumed(config, value) Then Return Nothing
        Return value.Trim()
    End Function

    Public Shared Function GetPendingFile(config As LicenseConfig) As String
        Dim value = ReadMachineValue(config, "PendingLicenseFile")
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        ' Removes surrounding double quotes so a quoted path can be opened as a file path.
        value = value.Trim().Trim(""""c)
        If WasConsumed(config, value) Then Return Nothing
        Return value
    End Function

    ''' <summary>
    ''' The per-user record is written first. Deleting the machine values needs write access to HKLM
    ''' and may fail, but the value is still never picked up again for this user.
    ''' </summary>
    Public Shared Sub MarkConsumed(config As LicenseConfig, value As String)
        If String.IsNullOrEmpty(value) Then Return
        Try
            Using key = Registry.CurrentUser.CreateSubKey(config.UserRegistryPath)
                Dim existing = TryCast(key.GetValue("consumed"), String())
                ' Fingerprints are appended without de-duplication. A repeated value only adds an
                ' extra entry, which IndexOf still matches.
                Dim list As New List(Of String)(If(existing, Array.Empty(Of String)()))
                list.Add(Fingerprint(value))
                key.SetValue("consumed", list.ToArray(), RegistryValueKind.MultiString)
            End Using
        Catch
        End Try
        ' Clear the one-shot values so they are not re-read.
        Try
            ' A 32-bit installer writes through the WOW6432Node redirect and a 64-bit one does
            ' not, so both views are cleared.
            For Each view In {RegistryView.Registry64, RegistryView.Registry32}
                Using lm = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)
                    Using key = lm.OpenSubKey(config.InstallerRegistryPath, True)
                        If key Is Nothing Then Continue For
                        For Each valueName In {"PendingLicenseKey", "PendingLicenseFile"}
                            ' A value is deleted only while it still matches the consumed one
                            ' (trimmed and unquoted, as handed out), ignoring case. A different
                            ' pending value written later is kept.
                            If String.Equals(TryCast(key.GetValue(valueName), String)?.Trim().Trim(""""c), value,
                                             StringComparison.OrdinalIgnoreCase) Then
                                key.DeleteValue(valueName, False)
                            End If
                        Next
                    End Using
                End Using
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Read errors count as not consumed.
    ''' </summary>
    Private Shared Function WasConsumed(config As LicenseConfig, value As String) As Boolean
        Try
            Using key = Registry.CurrentUser.OpenSubKey(config.UserRegistryPath, False)
                Dim list = TryCast(key?.GetValue("consumed"), String())
                Return list IsNot Nothing AndAlso Array.IndexOf(list, Fingerprint(value)) >= 0
            End Using
        Catch
            Return False
        End Try
    End Function

    Private Shared Function ReadMachineValue(config As LicenseConfig, name As String) As String
        ' The 64-bit view wins when both views hold a non-blank value.
        For Each view In {RegistryView.Registry64, RegistryView.Registry32}
            Try
                Using lm = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)
                    Using key = lm.OpenSubKey(config.InstallerRegistryPath, False)
                        Dim raw = TryCast(key?.GetValue(name), String)
                        If Not String.IsNullOrWhiteSpace(raw) Then Return raw
                    End Using
                End Using
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Private Shared Function Fingerprint(value As String) As String
        Using sha = SHA256.Create()
            ' The value is trimmed and upper-cased before hashing, so "abc-123 " and "ABC-123"
            ' share one fingerprint.
            Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes(value.Trim().ToUpperInvariant()))
            ' Keeps the first 24 hex characters, which are 96 of the 256 hash bits.
            Return BitConverter.ToString(hash).Replace("-", "").Substring(0, 24)
        End Using
    End Function

End Class
