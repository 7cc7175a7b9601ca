Imports System.Reflection
Imports Licensing

Namespace Resolver
    ''' <summary>
    ''' Answers the type that a metadata token named in the build these files come from.
    ''' </summary>
    Friend NotInheritable Class MetadataResolver
        Friend Shared Function ResolveTypeHandle(ByVal token As Integer) As RuntimeTypeHandle
            Select Case token
                Case 33554450
                    Return GetType(DecryptingLicenseProvider).GetNestedType("LicenseValidator", BindingFlags.NonPublic).TypeHandle
                Case 33554475
                    Return GetType(DecryptingLicenseProvider).TypeHandle
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(token))
            End Select
        End Function
    End Class
End Namespace
