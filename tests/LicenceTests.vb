''' <summary>
''' Drives IsLicensed against the licence files and evaluation state that StoresTest writes, with
''' every store cleared before and after each test. With no licence it grants in evaluation mode
''' from the inbuilt source. With 100 runs stored it refuses with message "1264" and
''' EvaluationExpired. A licence naming another hardware ID is refused with "1268" and
''' HardwareNotMatched. One naming this machine's ID, or no ID, and bytes that cannot be read (which
''' leave the ID empty) all fail only the signature, without a message. The tests also check where
''' HasLicenseFile looks and that saved bytes or text become what GetKeyBytes reads.
''' </summary>
Public Class LicenceTests
    Inherits StoresTest

    <Fact>
    Public Sub TheStartGrantsAFreshMachineAndRefusesAUsedUpOne()
        Assert.True(DecryptingLicenseProvider.IsLicensed())
        Assert.Equal(LicenseStatus.EvaluationMode, Status())
        Assert.Equal(LicenseSource.Inbuilt, StateHolder.GetState().GetSource())

        StoreEverywhere(NewState(0, Date.Today, 100))
        Dim granted As Boolean = True
        Assert.Equal({"1264"}, MessagesOf(Sub() granted = DecryptingLicenseProvider.IsLicensed()))
        Assert.False(granted)
        Assert.Equal(LicenseStatus.EvaluationExpired, Status())
    End Sub

    <Fact>
    Public Sub ALicenceForAnotherMachineIsRefusedWithTheMismatchMessage()
        WriteLicense("Holder", "00-11-22-33")
        Dim granted As Boolean = True
        Assert.Equal({"1268"}, MessagesOf(Sub() granted = DecryptingLicenseProvider.IsLicensed()))
        Assert.False(granted)
        Assert.Equal(LicenseStatus.HardwareNotMatched, Status())
    End Sub

    <Fact>
    Public Sub ALicenceWhoseSignatureDoesNotVerifyIsRefused()
        For Each write As Action In {Sub() WriteLicense("Holder", LicenseChecker.GetLicenseInfo()), Sub() WriteLicense("Holder", ""), Sub() File.WriteAllBytes(LicenseFile, {7, 200, 13, 0, 99})}
            write()
            Assert.Empty(MessagesOf(Sub() Assert.False(DecryptingLicenseProvider.IsLicensed())))
            Assert.Equal(LicenseStatus.InvalidSignature, Status())
        Next
    End Sub

    <Fact>
    Public Sub HasLicenseFileLooksAtThePathOrTheDefaultPlace()
        Assert.False(LicenseChecker.HasLicenseFile(""))
        File.WriteAllText(LicenseFile, "licence")
        Assert.True(LicenseChecker.HasLicenseFile(""))
        Assert.True(LicenseChecker.HasLicenseFile(LicenseFile))
        Assert.False(LicenseChecker.HasLicenseFile(Path.Combine(ProgramFolder, "other.license")))
    End Sub

    <Fact>
    Public Sub ASavedLicenceIsTheFileThatTheNextCheckReads()
        Dim bytes As Byte() = {1, 2, 3, 4}
        StateHolder.SaveLicenseBytes(bytes)
        Assert.Equal(bytes, File.ReadAllBytes(LicenseFile))
        Assert.Equal(bytes, StateHolder.GetKeyBytes())

        StateHolder.SaveLicenseText("QUJDRA==")
        Assert.Equal("QUJDRA==", File.ReadAllText(LicenseFile))
        Assert.False(DecryptingLicenseProvider.IsLicensed())
        Assert.Equal(LicenseStatus.InvalidSignature, Status())
        Assert.Equal(Encoding.ASCII.GetBytes("QUJDRA=="), StateHolder.GetKeyBytes())
    End Sub
End Class
