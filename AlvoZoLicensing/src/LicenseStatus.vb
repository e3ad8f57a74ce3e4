''' <summary>Where the current installation stands.</summary>
Public Enum LicenseState
    Licensed = 0
    Trial = 1
    ''' <summary>The accountless trial carried on the machine.</summary>
    LocalTrial = 2
    NotActivated = 3
    Expired = 4
    Invalid = 5
    LegacyLicensed = 6
End Enum

Public Class LicenseStatus
    Public Property State As LicenseState
    Public Property DaysLeft As Integer
    Public Property Message As String
    Public Property License As LicenseData

    ''' <summary>Whether the application may run.</summary>
    Public ReadOnly Property CanRun As Boolean
        Get
            ' Only the Licensed, Trial, LocalTrial and LegacyLicensed states let the application
            ' run, so NotActivated, Expired and Invalid all give False.
            Return State = LicenseState.Licensed OrElse
                   State = LicenseState.Trial OrElse
                   State = LicenseState.LocalTrial OrElse
                   State = LicenseState.LegacyLicensed
        End Get
    End Property

    Public ReadOnly Property IsPerpetual As Boolean
        Get
            ' Integer.MaxValue in DaysLeft marks a license with no end date, so any finite count
            ' reads as not perpetual.
            Return DaysLeft = Integer.MaxValue
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' A Nothing Message concatenates as empty, giving for example "Expired: ".
        Return State.ToString() & ": " & Message
    End Function
End Class
