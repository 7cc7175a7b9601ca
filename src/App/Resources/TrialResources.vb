Imports System.IO

Namespace App.Resources
    ''' <summary>
    ''' Where the evaluation state is stored, and the placeholders of the evaluation messages.
    ''' </summary>
    Friend NotInheritable Class TrialResources
        Friend Const RegistryRoot As String = "Software\"
        Friend Shared ReadOnly PathSeparator As String = Path.DirectorySeparatorChar.ToString()
        Friend Const DaysUsedToken As String = "%DaysUsed%"
        Friend Const TrialDaysToken As String = "%TrialDays%"
        Friend Const DaysLeftToken As String = "%DaysLeft%"
        Friend Const RunsUsedToken As String = "%RunsUsed%"
        Friend Const MaxRunsToken As String = "%MaxRuns%"
        Friend Const RunsLeftToken As String = "%RunsLeft%"
    End Class
End Namespace
