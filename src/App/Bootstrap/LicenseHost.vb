Namespace App.Bootstrap
    ''' <summary>
    ''' The licence state of the process: status, source, days used and runs.
    ''' </summary>
    Friend Class LicenseHost
        Private Status As LicenseStatus
        Private Source As LicenseSource
        Friend DaysUsed As Integer
        Friend RunCount As Integer

        Friend Function GetStatus() As LicenseStatus
            Return Status
        End Function

        Friend Sub SetStatus(ByVal value As LicenseStatus)
            Status = value
        End Sub

        Friend Function GetSource() As LicenseSource
            Return Source
        End Function

        Friend Sub SetDaysUsed(ByVal value As Integer)
            DaysUsed = value
        End Sub

        Friend Sub SetRunCount(ByVal value As Integer)
            RunCount = value
        End Sub

        ''' <summary>
        ''' The evaluation settings of this build are built in (source Inbuilt), so there is no
        ''' licence on disk or in an assembly whose status these would update.
        ''' </summary>
        Friend Sub PersistToDisk(ByVal value As LicenseStatus)
        End Sub

        Friend Sub PersistToAssembly(ByVal value As LicenseStatus)
        End Sub
    End Class
End Namespace
