Imports Startup

Namespace ControlAttributes
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct, Inherited:=False, AllowMultiple:=False)>
    Partial Friend NotInheritable Class SingleUseAttribute
        Inherits Attribute

        Public Sub New()
            InitializeRuntime()
            RegisterInstance(Me)
        End Sub

        Friend Shared Sub InitializeRuntime()
            Bootstrapper.WarmUp()
        End Sub

        Friend Shared Function Enabled() As Boolean
            Return True
        End Function

        Friend Shared Function Disabled() As Boolean
            Return False
        End Function
    End Class
End Namespace
