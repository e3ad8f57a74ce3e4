Imports Microsoft.Win32

''' <summary>
''' Best-effort detection of a rolled-back system clock. The product stamps
''' the highest "now" it has ever observed into the license registry key (not
''' the signed file, so it needs no re-signing); a value earlier than that
''' high-water mark means the clock was turned back.
''' </summary>
Friend NotInheritable Class ClockGuard

    ''' <summary>
    ''' Holds the highest UTC time seen so far. It only ever moves forward.
    ''' </summary>
    Private Const ValueName As String = "ls"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns False when no mark is stored or it cannot be read, so a first run or a cleared key
    ''' never counts as turned back.
    ''' </summary>
    Public Shared Function IsClockTurnedBack(config As LicenseConfig, nowUtc As DateTimeOffset) As Boolean
        Dim lastSeen = ReadLastSeen(config)
        If Not lastSeen.HasValue Then Return False
        ' With the default 48 hours and a stored mark of 100 h, only a time earlier than 52 h is
        ' reported.
        Return nowUtc < lastSeen.Value.AddHours(-config.ClockToleranceHours)
    End Function

    Public Shared Sub Remember(config As LicenseConfig, nowUtc As DateTimeOffset)
        Try
            Dim lastSeen = ReadLastSeen(config)
            ' An earlier or equal time leaves the mark in place, so a turned-back clock cannot
            ' lower it.
            If lastSeen.HasValue AndAlso lastSeen.Value >= nowUtc Then Return
            Using key = Registry.CurrentUser.CreateSubKey(config.UserRegistryPath)
                key.SetValue(ValueName, Encode(nowUtc.UtcTicks), RegistryValueKind.String)
            End Using
        Catch
            ' Best-effort.
        End Try
    End Sub

    Private Shared Function ReadLastSeen(config As LicenseConfig) As DateTimeOffset?
        Try
            Using key = Registry.CurrentUser.OpenSubKey(config.UserRegistryPath, False)
                Dim raw = TryCast(key?.GetValue(ValueName), String)
                If String.IsNullOrEmpty(raw) Then Return Nothing
                Dim ticks = Decode(raw)
                ' Decode returns 0 for malformed input, so an unreadable value is treated like a
                ' missing mark.
                If ticks <= 0 Then Return Nothing
                Return New DateTimeOffset(ticks, TimeSpan.Zero)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ' Light obfuscation so the plain stored value carries no obvious meaning.
    Private Shared Function Encode(ticks As Long) As String
        Return Convert.ToBase64String(BitConverter.GetBytes(ticks Xor 6502171177274595900L))
    End Function

    Private Shared Function Decode(value As String) As Long
        Try
            Dim raw = Convert.FromBase64String(value)
            ' Only the 8 bytes of an Int64 are accepted. Any other length decodes as 0.
            If raw.Length <> 8 Then Return 0
            Return BitConverter.ToInt64(raw, 0) Xor 6502171177274595900L
        Catch
            Return 0
        End Try
    End Function

End Class
