''' <summary>
''' Checks the hardware ID that LicenseChecker.GetLicenseInfo builds. It must be non-empty and the
''' same on a second call, and selecting each of its six components alone, or none, must give seven
''' distinct IDs. The ID of the fourth flag alone equals ComposeString with the second flag set, and
''' the ID of the second alone equals ForwardFlags with the second set. The fifth flag's component
''' is read from the machine once into CachedValue5, and a changed cache value changes the ID until
''' clearing CachedValue5Read makes it read again.
''' </summary>
Public Class HardwareIdTests
    <Fact>
    Public Sub TheHardwareIdIsStableOnOneMachine()
        Dim id As String = LicenseChecker.GetLicenseInfo()
        Assert.NotEqual("", id)
        Assert.Equal(id, LicenseChecker.GetLicenseInfo())
    End Sub

    <Fact>
    Public Sub EachSelectionOfComponentsHasItsOwnId()
        Dim ids As String() = {LicenseChecker.GetLicenseInfo(True, False, False, False, False, False), LicenseChecker.GetLicenseInfo(False, True, False, False, False, False), LicenseChecker.GetLicenseInfo(False, False, True, False, False, False), LicenseChecker.GetLicenseInfo(False, False, False, True, False, False), LicenseChecker.GetLicenseInfo(False, False, False, False, True, False), LicenseChecker.GetLicenseInfo(False, False, False, False, False, True), LicenseChecker.GetLicenseInfo(False, False, False, False, False, False)}
        Assert.Equal(ids.Length, ids.Distinct().Count())
        Assert.Equal(ids(3), CryptoBootstrap.ComposeString(False, True, False, False, False, False))
        Assert.Equal(ids(1), CStr(CryptoBootstrap.ForwardFlags(False, True, False, False, False, False)))
    End Sub

    <Fact>
    Public Sub AComponentIsReadFromTheMachineOnceAndThenFromItsCache()
        Dim id As String = LicenseChecker.GetLicenseInfo(False, False, False, False, True, False)
        Assert.True(DecryptingLicenseProvider.CachedValue5Read)
        Assert.NotEqual("", DecryptingLicenseProvider.CachedValue5)
        DecryptingLicenseProvider.CachedValue5 = "another processor"
        Assert.NotEqual(id, LicenseChecker.GetLicenseInfo(False, False, False, False, True, False))
        DecryptingLicenseProvider.CachedValue5Read = False
        Assert.Equal(id, LicenseChecker.GetLicenseInfo(False, False, False, False, True, False))
    End Sub
End Class
