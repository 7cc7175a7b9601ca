Namespace Licensing
    ''' <summary>
    ''' A licence read from its file (holder, hardware ID, signature), with the built-in
    ''' evaluation settings.
    ''' </summary>
    Friend Class LicenseKeyValidator
        Friend TrialDays As Integer = 30
        Friend MaxRuns As Integer = 100
        Friend ShowDaysMessage As Boolean = True
        Friend ShowRunsMessage As Boolean = True
        Friend TerminateOnExpiry As Boolean = True
        Friend ExactThreshold As Boolean = False
        Friend DaysMessage As String = "The evaluation period has ended: %DaysUsed% of %TrialDays% days used, %DaysLeft% left."
        Friend RunsMessage As String = "The evaluation has ended: %RunsUsed% of %MaxRuns% runs used, %RunsLeft% left."
        Private HardwareId As String = ""
        Private Signature As Byte()

        ''' <summary>
        ''' Reads the licence from the bytes of its file and answers whether it is for this machine.
        ''' A licence that names no hardware ID, or cannot be read, is for any machine.
        ''' </summary>
        Friend Function nx(ByVal data As Byte()) As Boolean
            Try
                Dim fields As String() = CType(DecryptingLicenseProvider.SplitByChars(DecryptingLicenseProvider.DecryptString(DecryptingLicenseProvider.DecodeBytes(DecryptingLicenseProvider.GetAsciiEncoding(), data)), New Char() {ControlChars.Lf}), String())
                DecryptingLicenseProvider.OwnerName = fields(0)
                HardwareId = fields(1)
                Signature = CType(DecryptingLicenseProvider.DecodeBase64(fields(2)), Byte())
            Catch
            End Try
            Return HardwareId = "" OrElse HardwareId = CStr(DecryptingLicenseProvider.jk())
        End Function

        ''' <summary>
        ''' Answers whether the licence read by nx is signed by the public key with this modulus.
        ''' </summary>
        Friend Function ny(ByVal modulus As Byte()) As Boolean
            Return DecryptingLicenseProvider.VerifyHashSignature(New RsaCipher(), DecryptingLicenseProvider.OwnerName & ControlChars.Lf & HardwareId, Signature, modulus)
        End Function
    End Class
End Namespace
