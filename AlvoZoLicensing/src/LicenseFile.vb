Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Reads, verifies and stores `.c2wlic` license files. A license file proves itself with its
''' own RSA signature, so a shipped app verifies it offline with nothing but the public key.
''' The payload is Base64-encoded UTF-8 JSON; signatures are RSA-PKCS#1 v1.5 with SHA-256
''' over the payload bytes.
''' </summary>
Public NotInheritable Class LicenseFile
    ''' <summary>
    ''' Blocks instances; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Verification"

    ''' <summary>Verifies the signature and returns the parsed data, or Nothing if invalid.</summary>
    ''' <param name="fileText">The raw `.c2wlic` file content.</param>
    ''' <param name="publicKeyPem">The vendor's RSA public key in PEM.</param>
    Public Shared Function Verify(fileText As String, publicKeyPem As String, ByRef errorMessage As String) As LicenseData
        errorMessage = Nothing
        Try
            If String.IsNullOrWhiteSpace(fileText) Then
                errorMessage = "The license file is empty."
                Return Nothing
            End If
            Dim envelope = JsonSerializer.Deserialize(Of LicenseEnvelope)(fileText)
            ' The format comparison is ordinal and case-sensitive, so only the exact
            ' FormatName value passes.
            If envelope Is Nothing OrElse envelope.Format <> LicenseFile.FormatName OrElse
               String.IsNullOrEmpty(envelope.Payload) OrElse String.IsNullOrEmpty(envelope.Signature) Then
                errorMessage = "This is not a AlvoZo license file."
                Return Nothing
            End If

            ' The signature covers these decoded bytes, the same bytes parsed below, so any
            ' change to the payload text fails verification.
            Dim payloadBytes = Convert.FromBase64String(envelope.Payload)
            Dim signatureBytes = Convert.FromBase64String(envelope.Signature)
            Dim signatureOk As Boolean
            Using rsaKey = RSA.Create()
                rsaKey.ImportParameters(Org.BouncyCastle.Security.DotNetUtilities.ToRSAParameters(CType(
                    New Org.BouncyCastle.OpenSsl.PemReader(New StringReader(publicKeyPem)).ReadObject(),
                    Org.BouncyCastle.Crypto.Parameters.RsaKeyParameters)))
                signatureOk = rsaKey.VerifyData(payloadBytes, signatureBytes,
                    HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            End Using
            If Not signatureOk Then
                errorMessage = "The license file is damaged or has been modified."
                Return Nothing
            End If

            ' The payload JSON is parsed only after the signature check has passed.
            Dim data = JsonSerializer.Deserialize(Of LicenseData)(Encoding.UTF8.GetString(payloadBytes))
            ' A correctly signed payload without a license key is still rejected.
            If data Is Nothing OrElse String.IsNullOrEmpty(data.LicenseKey) Then
                errorMessage = "The license file has no license data."
                Return Nothing
            End If
            Return data
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is JsonException OrElse
                                   TypeOf ex Is CryptographicException
            ' Bad Base64, malformed JSON and cryptographic errors all end here. Exceptions of
            ' any other type propagate to the caller.
            errorMessage = "This is not a valid AlvoZo license file."
            Return Nothing
        End Try
    End Function

#End Region

#Region "File location"

    ''' <summary>The machine-scope location, shared by all Windows users of this machine.</summary>
    Public Shared Function MachinePath(productCode As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                            "AlvoZo", "Licenses", productCode & FileExtension)
    End Function

    ''' <summary>The user-profile fallback location, used when the machine directory is not writable (standard user).</summary>
    Public Shared Function UserPath(productCode As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                            "AlvoZo", "Licenses", productCode & FileExtension)
    End Function

    ''' <summary>Reads the raw license file text, checking the machine location first. Nothing if absent.</summary>
    Public Shared Function LoadText(productCode As String) As String
        ' The machine scope wins. The user copy is read only when no machine file exists or
        ' reading it throws.
        For Each p In {MachinePath(productCode), UserPath(productCode)}
            Try
                ' Any read error is swallowed, so a locked or unreadable file falls through to
                ' the next location.
                If File.Exists(p) Then Return File.ReadAllText(p, Encoding.UTF8)
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores a license file text, preferring the machine scope and falling back to the
    ''' user profile. Returns the used path.
    ''' </summary>
    Public Shared Function Save(productCode As String, fileText As String) As String
        Dim target = MachinePath(productCode)
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            ' No byte-order mark is written. The UTF-8 read in LoadText accepts files with or
            ' without one.
            File.WriteAllText(target, fileText, New UTF8Encoding(False))
            ' After a successful machine write, this removes any leftover user-scope copy,
            ' leaving one stored file.
            DeleteQuietly(UserPath(productCode))
            Return target
        Catch ex As Exception When TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IOException
            ' Errors in this fallback write are not caught and reach the caller.
            target = UserPath(productCode)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.WriteAllText(target, fileText, New UTF8Encoding(False))
            Return target
        End Try
    End Function

    ''' <summary>Removes the license file of a product from all locations.</summary>
    Public Shared Sub Delete(productCode As String)
        DeleteQuietly(MachinePath(productCode))
        DeleteQuietly(UserPath(productCode))
    End Sub

    ''' <summary>
    ''' Errors are swallowed, so a file that cannot be deleted stays in place without notice.
    ''' </summary>
    Private Shared Sub DeleteQuietly(p As String)
        Try
            If File.Exists(p) Then File.Delete(p)
        Catch
        End Try
    End Sub

    ''' <summary>The envelope format string expected inside every `.c2wlic` file.</summary>
    Public Const FormatName As String = "c2wlic-1"
    Public Const FileExtension As String = ".c2wlic"

#End Region

End Class
