' Constructing the bootstrap first warms up the startup bootstrapper and then registers the new
' instance with it. Shared helpers set the process-wide RSA machine-key-store flag and pass six
' flags unchanged to the license provider's Resolve.
Imports System.Runtime.CompilerServices

Namespace App.Bootstrap
Partial Friend Class CryptoBootstrap
#Region " Constructor "
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Sub New()
        ' Initialize runs before registration, so the bootstrapper is warmed up before it receives
        ' this instance.
        Initialize()
        Startup.Bootstrapper.RegisterInstance(Me)
    End Sub
#End Region

#Region " Variables "
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsSupported() As Boolean
        Return True
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsUnsupported() As Boolean
        Return False
    End Function
#End Region

#Region " Functions "
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetMachineKeyStore(ByVal useMachineStore As Boolean)
        ' UseMachineKeyStore is a static setting, so it affects RSACryptoServiceProvider instances
        ' created afterwards anywhere in the process.
        System.Security.Cryptography.RSACryptoServiceProvider.UseMachineKeyStore = useMachineStore
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardFlags(ByVal first As Boolean, ByVal second As Boolean, ByVal third As Boolean, ByVal fourth As Boolean, ByVal fifth As Boolean, ByVal sixth As Boolean) As Object
        Return Licensing.DecryptingLicenseProvider.Resolve(first, second, third, fourth, fifth, sixth)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub Initialize()
        Startup.Bootstrapper.WarmUp()
    End Sub
#End Region

End Class
End Namespace
