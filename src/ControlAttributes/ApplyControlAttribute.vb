Imports Startup

Namespace ControlAttributes
    <AttributeUsage(AttributeTargets.Assembly Or AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Enum Or AttributeTargets.Method Or AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Event Or AttributeTargets.Interface Or AttributeTargets.Parameter Or AttributeTargets.Delegate, Inherited:=False, AllowMultiple:=True)>
    <System.Runtime.InteropServices.ComVisible(True)>
    Partial Friend NotInheritable Class ApplyControlAttribute
        Inherits Attribute

        Private applyToMembersValue As Boolean
        Private excludeValue As Boolean
        Private strip As Boolean

        Public Property ApplyToMembers() As Boolean
            Get
                Return applyToMembersValue
            End Get
            Set(ByVal value As Boolean)
                applyToMembersValue = value
            End Set
        End Property

        Public Property Exclude() As Boolean
            Get
                Return excludeValue
            End Get
            Set(ByVal value As Boolean)
                excludeValue = value
            End Set
        End Property

        Public Property StripAfterObfuscation() As Boolean
            Get
                Return strip
            End Get
            Set(ByVal value As Boolean)
                strip = value
            End Set
        End Property

        Public Sub New()
            ' Enabled always returns True, so InitializeRuntime always runs before the defaults
            ' are set.
            If Enabled() Then
                InitializeRuntime()
            End If
            applyToMembersValue = True
            excludeValue = True
            strip = True
            RegisterInstance(Me)
        End Sub

        Friend Shared Function Enabled() As Boolean
            Return True
        End Function

        Friend Shared Function Disabled() As Boolean
            Return False
        End Function

        Friend Shared Sub InitializeRuntime()
            Bootstrapper.WarmUp()
        End Sub
    End Class
End Namespace
