Imports Microsoft.Win32

Public Class EvaluationTests
    Inherits StoresTest

    ''' <summary>
    ''' Keeps the default limits of 30 days and 100 runs but turns off TerminateOnExpiry. The one
    ''' test that checks the exit code starts the program as a child process instead.
    ''' </summary>
    Private Shared Function Settings() As LicenseKeyValidator
        Return New LicenseKeyValidator() With {.TerminateOnExpiry = False}
    End Function

    <Fact>
    Public Sub EachStartCountsARunInEveryStoreEncrypted()
        ' Three starts on a fresh machine add one run each. Every store must decrypt to 3 runs,
        ' and none may hold the plain "days;ticks;runs" text that Encrypt joins before encrypting,
        ' here "0;<today's ticks>;3".
        For run As Integer = 1 To 3
            Assert.True(DecryptingLicenseProvider.IsLicensed())
        Next
        Assert.Equal(3, StateHolder.GetState().RunCount)
        For Each text As String In StoredTexts()
            Assert.Equal(3, CType(DecryptingLicenseProvider.iq(text), RsaCipher).RunCount)
            Assert.DoesNotContain(String.Join(";", 0, Date.Today.Ticks, 3), text)
        Next
    End Sub

    <Fact>
    Public Sub AStartThatUsesUpTheRunsEndsTheProgramWithExitCode1()
        ' With 99 runs stored in every store, the child's own start is the 100th, which reaches
        ' MaxRuns. The wait allows 180000 ms, three minutes.
        StoreEverywhere(NewState(0, Date.Today, 99))
        Dim program As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(DecryptingLicenseProvider).Assembly.Location & """") With {.UseShellExecute = False})
        Assert.True(program.WaitForExit(180000))
        Assert.Equal(1, program.ExitCode)
        ' Mono's registry keeps what this process read of it, so only the files show the child's writes.
        Assert.All(StoredTexts().Skip(1), Sub(text) Assert.Equal(100, CType(DecryptingLicenseProvider.iq(text), RsaCipher).RunCount))
    End Sub

    <Fact>
    Public Sub TheRunThatReachesMaxRunsExpiresWithItsMessage()
        ' Starting from 99 runs, RecordUsage counts the 100th run, so the message fills %RunsUsed%
        ' 100, %MaxRuns% 100 and %RunsLeft% 0.
        Dim monitor As Object = NewTrial("TrialMonitor", Settings(), NewState(0, Date.Today, 99))
        Assert.Equal({"The evaluation has ended: 100 of 100 runs used, 0 left."}, MessagesOf(Sub() Run(monitor, "RecordUsage")))
        Assert.Equal(LicenseStatus.EvaluationExpired, Status())
    End Sub

    <Fact>
    Public Sub ADayCheckPastTrialDaysSavesTheDaysAndExpiresWithItsMessage()
        ' A last check 31 days back with 0 days used gives 31 days, past the 30 of TrialDays. The
        ' message shows 0 days left rather than -1, and 31 is saved under the registry value
        ' "1224" of DaysKey.
        Dim updater As Object = NewTrial("TrialUpdater", Settings(), NewState(0, Date.Today.AddDays(-31), 0))
        Assert.Equal({"The evaluation period has ended: 31 of 30 days used, 0 left."}, MessagesOf(Sub() Run(updater, "UpdateTrialState")))
        Assert.Equal(LicenseStatus.EvaluationExpired, Status())
        Assert.Equal(31, CType(DecryptingLicenseProvider.iq(Registry.CurrentUser.OpenSubKey(DaysKey).GetValue("1224")), RsaCipher).DaysUsed)
    End Sub

    <Fact>
    Public Sub TheDayLimitIsStrictAndOnlyAChangedDayCountIsSaved()
        StateHolder.GetState().SetStatus(LicenseStatus.EvaluationMode)
        ' A last check 30 days back gives 30 of 30 days, which must not expire, yet the store
        ' files are written. After Dispose deletes them, a second call on the same updater must
        ' write none.
        Dim updater As Object = NewTrial("TrialUpdater", Settings(), NewState(0, Date.Today.AddDays(-30), 0))
        Assert.Empty(MessagesOf(Sub() Run(updater, "UpdateTrialState")))
        Assert.Equal(LicenseStatus.EvaluationMode, Status())
        Assert.All(StoreFiles, Sub(name) Assert.True(File.Exists(name)))

        Dispose()
        Run(updater, "UpdateTrialState")
        Assert.All(StoreFiles, Sub(name) Assert.False(File.Exists(name)))
    End Sub

    <Fact>
    Public Sub WithExactThresholdOnlyTheCheckAtTheThresholdActs()
        Dim exact As LicenseKeyValidator = Settings()
        exact.ExactThreshold = True
        ' DaysUsed is already past TrialDays and the private Threshold is set to 2 by reflection.
        ' Of three calls, only the second shows a message.
        Dim updater As Object = NewTrial("TrialUpdater", exact, NewState(31, Date.Today, 0))
        SetField(updater, "Threshold", 2)
        Assert.Empty(MessagesOf(Sub() Run(updater, "UpdateTrialState")))
        Assert.Single(MessagesOf(Sub() Run(updater, "UpdateTrialState")))
        Assert.Empty(MessagesOf(Sub() Run(updater, "UpdateTrialState")))
    End Sub

    <Fact>
    Public Sub TheStateReadBackIsTheMostUsedStoreThatDecrypts()
        ' The registry holds a state of 1 day and 1 run, and the second file no longer decrypts.
        ' ij must still answer the first file's 2 days and 5 runs.
        StoreEverywhere(NewState(2, Date.Today, 5))
        Registry.CurrentUser.CreateSubKey(RunsKey).SetValue("1232", NewState(1, Date.Today, 1).Encrypt(DecryptingLicenseProvider.CipherKey, DecryptingLicenseProvider.CipherIV))
        File.WriteAllText(StoreFiles(1), "not a state")
        Dim state As RsaCipher = CType(DecryptingLicenseProvider.ij(), RsaCipher)
        Assert.Equal(2, state.DaysUsed)
        Assert.Equal(5, state.RunCount)
    End Sub
End Class
