Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
''' The path for machines without internet access: the activation request
''' file and the deactivation code. Pure data here.
''' </summary>
Public NotInheritable Class OfflineActivation
    ''' <summary>Extension of the activation request file.</summary>
    Public Const RequestExtension As String = ".c2wreq"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The activation request as indented JSON. The machine id is
    ''' included in the clear: it is a hash.
    ''' </summary>
    Public Shared Function CreateRequestText(config As LicenseConfig, licenseKey As String) As String
        ' The key is trimmed and upper-cased so the request does not depend on how it was
        ' typed. The created time is UTC with an invariant format to the second.
        Dim request = New Dictionary(Of String, String) From {
            {"format", "c2wreq-1"},
            {"license_key", licenseKey.Trim().ToUpperInvariant()},
            {"machine_id", MachineId.GetId()},
            {"machine_name", MachineId.GetMachineName()},
            {"product", config.ProductCode},
            {"app_version", config.AppVersion},
            {"edition", config.Edition},
            {"created", DateTimeOffset.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture)}
        }
        Return JsonSerializer.Serialize(request,
            New JsonSerializerOptions With {.WriteIndented = True})
    End Function

    ''' <summary>
    ''' Short code derived from the license key, machine id and activation
    ''' date, in four groups of four hex digits.
    ''' </summary>
    Public Shared Function DeactivationCode(license As LicenseData) As String
        ' The code changes if the key, the machine id or ActivatedOn changes. ActivatedOn
        ' joins in its default string form, so whoever checks the code must build the same
        ' text.
        Dim payload = "c2w-deact|" & license.LicenseKey & "|" & license.MachineId & "|" & license.ActivatedOn
        Using sha = SHA256.Create()
            ' The first 16 hex characters are the first 8 bytes of the hash, in uppercase.
            Dim hex = BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(payload))).Replace("-", "").Substring(0, 16)
            ' For example, "1A2B3C4D5E6F7A8B" becomes "1A2B-3C4D-5E6F-7A8B".
            Return hex.Substring(0, 4) & "-" & hex.Substring(4, 4) & "-" &
                   hex.Substring(8, 4) & "-" & hex.Substring(12, 4)
        End Using
    End Function
End Class
