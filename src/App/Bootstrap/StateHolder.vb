' Holds shared license state and passes license text or bytes to DecryptingLicenseProvider.
' LicenseStatus and LicenseSource give fixed integer codes for check outcomes and license origins.
' StateHolder keeps one shared State object, which the shared constructor creates as a LicenseHost
' and SetState can replace. Each save method creates a new provider and calls it with the same
' type token LicenseChecker uses, varying only the argument that carries the payload.
Imports ControlAttributes
Imports Licensing
Imports Resolver
Imports Startup

Namespace App.Bootstrap
''' <summary>
''' Values are explicit, so anything that stores or compares these as integers relies on these exact
''' numbers.
''' </summary>
Friend Enum LicenseStatus
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    NotChecked = 0
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    Licensed = 1
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    EvaluationMode = 2
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    EvaluationExpired = 3
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    LicenseFileNotFound = 4
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    HardwareNotMatched = 5
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    InvalidSignature = 6
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    ServerValidationFailed = 7
End Enum

Friend Enum LicenseSource
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    Inbuilt = 0
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    ExternalAssembly = 1
    <ApplyControlAttribute(StripAfterObfuscation:=False, Exclude:=True)>
    HDD = 2
End Enum

Friend Partial Class StateHolder
    Private Shared State As Object

    Public Shared Function GetState() As LicenseHost
        ' CType throws at run time if SetState stored an object that cannot convert to
        ' LicenseHost; a stored Nothing comes back as Nothing.
        Return CType(State, LicenseHost)
    End Function

    Public Shared Sub SetState(value As Object)
        State = value
    End Sub

    Public Shared Function GetKeyBytes() As Byte()

        Return DirectCast(DecryptingLicenseProvider.gn, Byte())

    End Function

    Public Shared Sub SaveLicenseText(licenseText As Object)

        Dim provider As New DecryptingLicenseProvider
        ' Text goes in the ninth argument while the byte argument stays Nothing; SaveLicenseBytes
        ' mirrors this with bytes in the tenth and an empty ninth.
        provider.hw(Nothing, ResolveType(ResolveHandle(33554475)), Nothing, True, True, False, False, "", DirectCast(licenseText, String), Nothing, False)

    End Sub

    Public Shared Sub SaveLicenseBytes(data As Object)

        Dim provider As New DecryptingLicenseProvider
        provider.hw(Nothing, ResolveType(ResolveHandle(33554475)), Nothing, True, True, False, False, "", "", DirectCast(data, Byte()), False)

    End Sub

    Public Sub New()
        InitializeRuntime()
        RegisterInstance(Me)
    End Sub

    Shared Sub New()
        InitializeRuntime()
        ' Gives GetState a LicenseHost to return before any SetState call.
        State = New LicenseHost()
    End Sub

    Friend Shared Function ResolveHandle(token As Integer) As RuntimeTypeHandle
        Return MetadataResolver.ResolveTypeHandle(token)
    End Function

    Friend Shared Function ResolveType(handle As RuntimeTypeHandle) As Type
        Return Type.GetTypeFromHandle(handle)
    End Function

    Friend Shared Function AlwaysTrue() As Boolean
        Return True
    End Function

    Friend Shared Function AlwaysFalse() As Boolean
        Return False
    End Function

    Friend Shared Sub InitializeRuntime()
        Bootstrapper.WarmUp()
    End Sub

End Class

End Namespace
