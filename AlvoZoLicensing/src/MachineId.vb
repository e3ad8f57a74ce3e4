Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' One stable fingerprint per Windows install: a hash of the machine GUID
''' every install carries, so the raw GUID never leaves the machine.
''' </summary>
Public NotInheritable Class MachineId
    ''' <summary>
    ''' The id is computed once per process and reused after that.
    ''' </summary>
    Private Shared _cached As String

    Private Sub New()
    End Sub

    Public Shared Function GetId() As String
        If _cached IsNot Nothing Then Return _cached

        Dim raw = ReadMachineGuid()
        ' In this fallback, renaming the machine or changing its processor count yields a
        ' different id.
        If String.IsNullOrEmpty(raw) Then
            ' no readable machine GUID; fall back on facts of this
            ' machine that are stable
            raw = Environment.MachineName & "|" & Environment.ProcessorCount.ToString() &
                  "|" & Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        End If

        Using sha = SHA256.Create()
            ' Trimming and upper-casing make the id independent of the GUID's case and
            ' spacing. The result is 64 uppercase hex characters.
            _cached = BitConverter.ToString(sha.ComputeHash(
                Encoding.UTF8.GetBytes("AlvoZo|" & raw.Trim().ToUpperInvariant()))).Replace("-", "")
        End Using
        Return _cached
    End Function

    Public Shared Function GetMachineName() As String
        Return Environment.MachineName
    End Function

    Private Shared Function ReadMachineGuid() As String
        ' The 64-bit view is tried first so a 32-bit process still reaches the native key. The
        ' 32-bit view is the second attempt.
        For Each view In {RegistryView.Registry64, RegistryView.Registry32}
            Try
                Using hive = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)
                    Using key = hive.OpenSubKey("SOFTWARE\Microsoft\Cryptography", False)
                        Dim v = TryCast(key?.GetValue("MachineGuid"), String)
                        If Not String.IsNullOrWhiteSpace(v) Then Return v
                    End Using
                End Using
            Catch
                ' a hive we cannot read is simply not this id's source
            End Try
        Next
        ' Nothing here makes GetId use the fallback facts.
        Return Nothing
    End Function
End Class
