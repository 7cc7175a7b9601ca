' Returns the license provider's Resolve result as a string, after forcing RSA keys into the
' machine store.
Imports System.Runtime.CompilerServices

Namespace App.Bootstrap
Partial Friend Class CryptoBootstrap
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function ComposeString(ByVal first As Boolean, ByVal second As Boolean, ByVal third As Boolean, ByVal fourth As Boolean, ByVal fifth As Boolean, ByVal sixth As Boolean) As String
        System.Security.Cryptography.RSACryptoServiceProvider.UseMachineKeyStore = True
        ' Unlike ForwardFlags, second goes fourth, and third and fourth each shift one place
        ' earlier.
        Return CStr(Licensing.DecryptingLicenseProvider.Resolve(first, third, fourth, second, fifth, sixth))
    End Function
End Class
End Namespace
