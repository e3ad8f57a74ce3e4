''' <summary>The rules the jobs rest on: key forms, licence file checks, licence dates, release codes.</summary>
Public Class RulesTests

    <Fact>
    Public Sub NormalizeKey_TakesTheFirstLine_DropsTheLabel_UnifiesSeparators_ReplacesConfusableLetters()
        Assert.Equal("LOI-0B011-22222-33333-44444", LicenseManager.NormalizeKey(vbCrLf & "  " & vbCrLf &
            "License key: loi_oboil " & ChrW(&H2010) & " 22222" & ChrW(&H2014) & "33333--44444-" & vbLf & "second line"))
        ' With only two parts the letters stay as typed: "OIL" is not rewritten to digits here.
        Assert.Equal("UT3D-OIL", LicenseManager.NormalizeKey("ut3d oil"))
        Assert.Equal("", LicenseManager.NormalizeKey(Nothing))
    End Sub

    <Fact>
    Public Sub IsNewFormatKey_WantsAPrefixAndFourGroupsOfCrockfordCharacters()
        ' A prefix, then four groups of five characters each.
        Assert.True(LicenseManager.IsNewFormatKey("UT3D-ABCDE-FGH12-JKMNP-QRSTV"))
        ' The last group fails only because it contains U, which the Crockford alphabet leaves
        ' out.
        Assert.False(LicenseManager.IsNewFormatKey("UT3D-ABCDE-FGH12-JKMNP-QRSTU"))
        ' A one-letter prefix is refused.
        Assert.False(LicenseManager.IsNewFormatKey("U-ABCDE-FGH12-JKMNP-QRSTV"))
        ' Three groups are too few.
        Assert.False(LicenseManager.IsNewFormatKey("UT3D-ABCDE-FGH12-JKMNP"))
    End Sub

    <Fact>
    Public Sub MaskKey_KeepsThePrefixAndTheLastFour_StarsShortOrDashlessKeysWhole()
        ' The input is trimmed first. The prefix is kept, and the last four characters stay
        ' visible rather than the last group, so "DSDSF" becomes "*SDSF". Dashes survive between
        ' the starred runs.
        Assert.Equal("UT3D-*****-*****-*****-*SDSF", LicenseManager.MaskKey(" UT3D-AAAAA-BBBBB-CCCCC-DSDSF "))
        ' Nine characters are starred in full, dash included, so a short key is not masked in the
        ' normal way.
        Assert.Equal("*********", LicenseManager.MaskKey("UT3D-ABCD"))
        Assert.Equal("******", LicenseManager.MaskKey("SECRET"))
        Assert.Equal("", LicenseManager.MaskKey(Nothing))
    End Sub

    <Theory>
    <InlineData(" ", "The license file is empty.")>
    <InlineData("not json", "This is not a valid AlvoZo license file.")>
    <InlineData("{""format"":""c2wlic-2"",""payload"":""e30="",""signature"":""AQ==""}", "This is not a AlvoZo license file.")>
    <InlineData("{""format"":""c2wlic-1"",""payload"":""e30"",""signature"":""AQ==""}", "This is not a valid AlvoZo license file.")>
    <InlineData("altered", "The license file is damaged or has been modified.")>
    Public Sub Verify_RefusesWithItsReason(fileText As String, reason As String)
        ' The inline data cannot hold the generated envelope, so the word "altered" selects it
        ' here.
        If fileText = "altered" Then fileText = StatusTests.AlteredLicenseText("ut3d")
        Dim err As String = Nothing
        ' Verify reports failure by returning Nothing and puts its reason in the ByRef err
        ' argument. The cases in turn cover blank text, text that is not JSON, a wrong format tag,
        ' a payload that will not decode and a signature that does not match.
        Assert.Null(LicenseFile.Verify(fileText, LicenseConfig.DefaultPublicKeyPem, err))
        Assert.Equal(reason, err)
    End Sub

    <Fact>
    Public Sub ImportLicenseFile_UnreadablePath_Reported()
        Dim manager As New LicenseManager(New LicenseConfig("ut3d", "Test Product"))
        ' The folder is a fresh random name that does not exist, so reading must fail.
        ' ImportLicenseFile reports this in its result rather than by throwing.
        Dim result = manager.ImportLicenseFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "x.c2wlic"))
        Assert.False(result.Success)
        Assert.StartsWith("The file could not be read: ", result.Message)
    End Sub

    <Fact>
    Public Sub LicenseDates_DaysLeftCountsWholeDays_PerpetualHasNoEnd_DatesReadAsUtc()
        ' Noon UTC is used so the two expiries below fall on either side of it.
        Dim now As New DateTimeOffset(2026, 6, 1, 12, 0, 0, TimeSpan.Zero)
        Dim data As New LicenseData() With {.ExpirationDate = "2026-06-03T09:36:00Z"}
        ' 45.6 hours remain, which is 1.9 days, rounded down to 1.
        Assert.Equal(1, data.DaysLeft(now))
        data.ExpirationDate = "2026-06-01T00:00:00Z"
        ' The expiry lies 12 hours in the past, which is -0.5 days. It gives -1, so the count
        ' rounds down and does not truncate toward zero.
        Assert.Equal(-1, data.DaysLeft(now))
        Assert.False(data.IsPerpetual)

        ' The type alone decides perpetual: the stored ExpirationDate is left in place, yet
        ' ExpirationUtc turns Nothing.
        data.LicenseType = "Perpetual"
        Assert.True(data.IsPerpetual)
        Assert.Null(data.ExpirationUtc)
        Assert.Equal(Integer.MaxValue, data.DaysLeft(now))

        ' An offset is honoured and converted: 02:00 at +02:00 is midnight UTC.
        Assert.Equal(New DateTimeOffset(2026, 1, 1, 0, 0, 0, TimeSpan.Zero), New LicenseData() With {.StartDate = "2026-01-01T02:00:00+02:00"}.StartUtc)
        ' Text without an offset is read as UTC, not local time.
        Assert.Equal(New DateTimeOffset(2026, 1, 1, 2, 0, 0, TimeSpan.Zero), New LicenseData() With {.StartDate = "2026-01-01 02:00"}.StartUtc)
        ' Text that cannot be parsed yields Nothing rather than an exception.
        Assert.Null(New LicenseData() With {.StartDate = "some day"}.StartUtc)
    End Sub

    <Fact>
    Public Sub DeactivationCode_FourGroupsOfTheHashOfKeyMachineAndActivation()
        Dim license As New LicenseData() With {
            .LicenseKey = "TX-ABCDE-FGH12-JKMNP-QRSTV", .MachineId = "0123ABCD", .ActivatedOn = "2026-01-02T03:04:05Z"}
        ' The code is four dash-separated groups of four hex characters. The fixed expected value
        ' pins both the hash input and the grouping, so changing either breaks this test.
        Assert.Equal("C43C-394A-52A7-127D", OfflineActivation.DeactivationCode(license))
    End Sub

End Class
