Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace Startup
    ''' <summary>
    ''' The runtime hooks of the licensing types: WarmUp runs before a type is first used and
    ''' RegisterInstance for each instance made.
    ''' </summary>
    Friend Module Bootstrapper
        Friend RegisteredInstances As Integer

        ''' <summary>
        ''' Sets up the licence provider's shared state (key material and caches) first.
        ''' </summary>
        Friend Sub WarmUp()
            RuntimeHelpers.RunClassConstructor(GetType(Licensing.DecryptingLicenseProvider).TypeHandle)
        End Sub

        Friend Sub RegisterInstance(ByVal instance As Object)
            Interlocked.Increment(RegisteredInstances)
        End Sub
    End Module
End Namespace
