Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' The main form opens only when the licence check grants the program.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            e.Cancel = Not Licensing.DecryptingLicenseProvider.IsLicensed()
        End Sub
    End Class
End Namespace
