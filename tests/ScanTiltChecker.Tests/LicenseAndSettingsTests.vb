''' <summary>
''' The licence check from behind it, and the settings file's fallbacks.
''' </summary>
Public Class LicenseAndSettingsTests

    <Fact>
    Public Sub LicenseStatus_IsNoneWithoutFileOrWithAFileChangedByHand()
        ' Deleting first means no licence file left by the fixture or another test affects the
        ' result.
        SettingsManager.DeleteLicenseFile()
        Assert.Equal(LicenseManager.LicenseStatus.None, LicenseManager.GetLicenseStatus())

        ' Sign hashes the fields with this machine's key, so the Hash "edited" does not match.
        ' GetLicenseStatus then reads no key, skips both branches and deletes the file, which is
        ' why the reload is expected to report "none".
        SettingsManager.SaveLicenseToFile(New LicenseData With {.Key = "AAAA", .LicenseType = "full", .Hash = "edited"})
        Assert.Equal(LicenseManager.LicenseStatus.None, LicenseManager.GetLicenseStatus())
        Assert.Equal("none", SettingsManager.LoadLicenseFromFile().LicenseType)
    End Sub

    <Fact>
    Public Sub Keys_WrongOrEmptyAreRefusedForBothTypes()
        ' Normalized, the first key is 20 hex digits that would have to equal the HMAC for this
        ' machine's user code. The empty one is refused by IsIssuedKey before any HMAC.
        For Each _key As String In {"0123-4567-89AB-CDEF-0123", ""}
            Assert.False(LicenseManager.VerifyTrialLicense(_key))
            Assert.False(LicenseManager.VerifyFullLicense(_key, True))
        Next
    End Sub

    <Fact>
    Public Sub UserCode_IsTheSameOnEveryCall()
        Dim _code As String = LicenseManager.GetUserCode()
        ' Sixteen hex digits from the first 8 hash bytes, in four groups.
        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){3}$", _code)
        Assert.Equal(_code, LicenseManager.GetUserCode())
    End Sub

    <Fact>
    Public Sub SettingsFile_MissingOrUnreadableGivesDefaults()
        Dim _path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScanTiltChecker.xml")
        SettingsManager.DeleteSettingsFile()
        Assert.Equal(600, SettingsManager.LoadSettingsFromFile().FormWidth)

        ' Unclosed XML must fall back to the defaults just as a missing file does.
        IO.File.WriteAllText(_path, "<AppSettings><FormWidth>12")
        Dim _loaded As AppSettings = SettingsManager.LoadSettingsFromFile()
        Assert.Equal(600, _loaded.FormWidth)
        Assert.Equal("Blue", _loaded.OkLineColor)
    End Sub
End Class
