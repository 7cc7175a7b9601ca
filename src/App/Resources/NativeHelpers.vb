Imports System.Globalization
Imports System.Reflection

Namespace App.Resources
    ''' <summary>
    ''' Stands for the strings that the program keeps hidden: each answers its id as text.
    ''' </summary>
    Friend NotInheritable Class NativeHelpers
        Friend Shared Function eq(ByVal id As Integer) As String
            Return GetString(id)
        End Function

        Friend Shared Function GetString(ByVal id As Integer) As String
            Return id.ToString(CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function GetLocationText(ByVal target As Object) As String
            Return DirectCast(target, Assembly).Location
        End Function
    End Class
End Namespace
