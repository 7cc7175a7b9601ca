Namespace ClipboardTool
    Public Class ClipboardForm
        Inherits Form

        Public Sub New()
            ' The caption is the only setting; everything else keeps the Form defaults.
            Text = "ClipboardTool"
        End Sub
    End Class
End Namespace
