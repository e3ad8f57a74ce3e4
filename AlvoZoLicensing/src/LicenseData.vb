' Models a license file: the signed outer envelope, the license payload it carries, and the
' customer inside that payload. LicenseFile.Verify deserializes LicenseEnvelope first, checks the
' signature over the decoded payload bytes, and only then deserializes those bytes into
' LicenseData. Dates stay as raw strings, and the convenience members turn them into UTC instants
' through ParseUtc whenever they are read.
Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>The parsed contents of a verified license file.</summary>
Public Class LicenseData
    <JsonPropertyName("v")> Public Property FormatVersion As Integer
    <JsonPropertyName("license_id")> Public Property LicenseId As Long
    <JsonPropertyName("license_key")> Public Property LicenseKey As String
    <JsonPropertyName("product")> Public Property Product As String
    <JsonPropertyName("product_name")> Public Property ProductName As String
    <JsonPropertyName("license_type")> Public Property LicenseType As String
    <JsonPropertyName("policy")> Public Property Policy As String
    <JsonPropertyName("license_model")> Public Property LicenseModel As String
    <JsonPropertyName("is_trial")> Public Property IsTrial As Boolean
    <JsonPropertyName("is_beta")> Public Property IsBeta As Boolean
    ''' <summary>
    ''' Kept as text. StartUtc and ExpirationUtc parse it on every access, so a malformed value only
    ''' shows up as Nothing there.
    ''' </summary>
    <JsonPropertyName("start_date")> Public Property StartDate As String
    <JsonPropertyName("expiration_date")> Public Property ExpirationDate As String
    <JsonPropertyName("valid_days")> Public Property ValidDays As Integer
    <JsonPropertyName("created_on")> Public Property CreatedOn As String
    <JsonPropertyName("activated_on")> Public Property ActivatedOn As String
    <JsonPropertyName("issued_on")> Public Property IssuedOn As String
    <JsonPropertyName("max_activations")> Public Property MaxActivations As Integer
    <JsonPropertyName("times_activated")> Public Property TimesActivated As Integer
    <JsonPropertyName("allow_offline")> Public Property AllowOffline As Boolean
    <JsonPropertyName("transfer_count")> Public Property TransferCount As Integer

    ''' <summary>
    ''' Machine binding as recorded in the payload; nothing in this class compares it with the
    ''' running machine.
    ''' </summary>
    <JsonPropertyName("machine_id")> Public Property MachineId As String
    <JsonPropertyName("machine_name")> Public Property MachineName As String

    <JsonPropertyName("customer")> Public Property Customer As LicenseCustomer
    ''' <summary>
    ''' A JsonElement keeps arbitrary vendor JSON unparsed. If the key is absent, it stays the
    ''' default element with ValueKind Undefined.
    ''' </summary>
    <JsonPropertyName("meta")> Public Property Meta As JsonElement

#Region "Convenience"

    ''' <summary>Lifetime licenses have no expiration date.</summary>
    <JsonIgnore> Public ReadOnly Property IsPerpetual As Boolean
        Get
            ' Either condition is enough, so a "Perpetual" license that still carries an
            ' expiration date counts as lifetime.
            Return String.Equals(LicenseType, "perpetual", StringComparison.OrdinalIgnoreCase) OrElse
                   String.IsNullOrEmpty(ExpirationDate)
        End Get
    End Property
    ''' <summary>The expiration instant in UTC, or Nothing for a lifetime license.</summary>
    <JsonIgnore> Public ReadOnly Property ExpirationUtc As DateTimeOffset?
        Get
            ' The typed Nothing keeps both branches DateTimeOffset?. An expiration string that
            ' fails to parse also yields Nothing here.
            Return If(IsPerpetual, CType(Nothing, DateTimeOffset?), ParseUtc(ExpirationDate))
        End Get
    End Property
    ''' <summary>The validity start in UTC, or Nothing when not stated.</summary>
    <JsonIgnore> Public ReadOnly Property StartUtc As DateTimeOffset?
        Get
            Return ParseUtc(StartDate)
        End Get
    End Property

    ''' <summary>Whole days of validity remaining. Lifetime licenses return a very large number.</summary>
    Public Function DaysLeft(nowUtc As DateTimeOffset) As Integer
        Dim exp = ExpirationUtc
        ' This also covers an unparseable expiration, not only lifetime licenses.
        If Not exp.HasValue Then Return Integer.MaxValue
        ' Floor rounds toward the past: 2.5 days ahead gives 2, and half a day overdue gives -1,
        ' so any negative result means expired.
        Return CInt(Math.Floor((exp.Value - nowUtc).TotalDays))
    End Function

    ''' <summary>
    ''' AssumeUniversal reads an offsetless string as UTC, and AdjustToUniversal shifts a string
    ''' with an offset such as +02:00 to offset zero, two hours earlier.
    ''' </summary>
    Friend Shared Function ParseUtc(value As String) As DateTimeOffset?
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        Dim parsed As DateTimeOffset
        If DateTimeOffset.TryParse(value, System.Globalization.CultureInfo.InvariantCulture,
               System.Globalization.DateTimeStyles.AdjustToUniversal Or
               System.Globalization.DateTimeStyles.AssumeUniversal, parsed) Then Return parsed
        ' Failed parses return Nothing instead of throwing, so callers never need a try block.
        Return Nothing
    End Function

#End Region

End Class

''' <summary>The customer embedded in a license file.</summary>
Public Class LicenseCustomer
    <JsonPropertyName("name")> Public Property Name As String
    <JsonPropertyName("email")> Public Property Email As String
    <JsonPropertyName("company")> Public Property Company As String
End Class

''' <summary>The signed envelope a `.c2wlic` file wraps the payload in.</summary>
Friend Class LicenseEnvelope
    ''' <summary>
    ''' Verify rejects the file unless this equals LicenseFile.FormatName.
    ''' </summary>
    <JsonPropertyName("format")> Public Property Format As String
    <JsonPropertyName("kid")> Public Property KeyId As String
    ''' <summary>
    ''' Base64 of UTF-8 JSON; the signature covers these decoded bytes, not the Base64 text.
    ''' </summary>
    <JsonPropertyName("payload")> Public Property Payload As String
    <JsonPropertyName("signature")> Public Property Signature As String
End Class
