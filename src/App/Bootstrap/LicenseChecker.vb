' Queries license information through DecryptingLicenseProvider. Each query creates a new provider
' and passes it a Type resolved from a fixed metadata token, plus boolean flags and string
' arguments. GetLicenseInfo returns the string left in the shared LastResult field. HasLicenseFile
' reports whether the call returned anything.
Imports App.Resources
Imports Licensing
Imports Resolver
Imports Startup

Namespace App.Bootstrap
Friend Partial Class LicenseChecker
    ''' <summary>
    ''' Typed as Object and shared across calls, so the DirectCast to String in GetLicenseInfo
    ''' throws InvalidCastException if anything other than a String or Nothing is stored here.
    ''' </summary>
    Friend Shared LastResult As Object

    Public Shared Function CheckEvaluationExpired() As Boolean
        ShowMessage(NativeHelpers.eq(1264))
        Return False
    End Function

    Public Shared Function GetLicenseInfo() As String

        ' Cleared first so that, if nothing reassigns it during the call, an empty string is
        ' returned rather than a previous call's result.
        LastResult = ""

        Dim provider As New DecryptingLicenseProvider

        provider.hw(Nothing, ResolveType(ResolveHandle(33554475)), Nothing, True, False, True, False, "", "", Nothing, False)

        Return DirectCast(LastResult, String)
    End Function

    Public Shared Function GetLicenseInfo(mbVolume As Boolean, physycalMem As Boolean, hddid As Boolean, Memory As Boolean, cpuId As Boolean, macAddress As Boolean) As String

        LastResult = ""

        Dim provider As New DecryptingLicenseProvider
        ' Identical to the parameterless overload except for the eighth argument, which carries
        ' the value built by CreateLicenseInfo from the six flags; that value must be a String or
        ' the cast throws.
        provider.hw(Nothing, ResolveType(ResolveHandle(33554475)), Nothing, True, False, True, False, DirectCast(CreateLicenseInfo(mbVolume, physycalMem, hddid, Memory, cpuId, macAddress), String), "", Nothing, False)

        Return DirectCast(LastResult, String)
    End Function

    Public Shared Function CheckHardwareMismatch() As Boolean

        ShowMessage(NativeHelpers.eq(1268))
        Return False
    End Function

    Public Shared Function HasLicenseFile(licenseFile As Object) As Boolean

        Dim provider As New DecryptingLicenseProvider
        ' Compared with GetLicenseInfo, the sixth and seventh flags are swapped to False and True,
        ' and the file goes in the eighth slot; only a Nothing result counts as no file.
        If provider.hw(Nothing, ResolveType(ResolveHandle(33554475)), Nothing, True, False, False, True, DirectCast(licenseFile, String), "", Nothing, False) Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Sub New()
        InitializeRuntime()
        RegisterInstance(Me)
    End Sub

    Shared Sub New()
        InitializeRuntime()
        ' The shared constructor runs before any shared member is used, so LastResult starts as an
        ' empty string.
        LastResult = ""
    End Sub

    Friend Shared Sub ShowMessage(message As Object)
        DecryptingLicenseProvider.ShowMessage(message)
    End Sub

    Friend Shared Function AlwaysTrue() As Boolean
        Return True
    End Function

    Friend Shared Function AlwaysFalse() As Boolean
        Return False
    End Function

    Friend Shared Function ResolveHandle(token As Integer) As RuntimeTypeHandle
        Return MetadataResolver.ResolveTypeHandle(token)
    End Function

    Friend Shared Function ResolveType(handle As RuntimeTypeHandle) As Type
        Return Type.GetTypeFromHandle(handle)
    End Function

    Friend Shared Function CreateLicenseInfo(mbVolume As Boolean, physycalMem As Boolean, hddid As Boolean, Memory As Boolean, cpuId As Boolean, macAddress As Boolean) As Object
        Return DecryptingLicenseProvider.Resolve(mbVolume, physycalMem, hddid, Memory, cpuId, macAddress)
    End Function

    Friend Shared Sub InitializeRuntime()
        Bootstrapper.WarmUp()
    End Sub
End Class
End Namespace
