Namespace Attributes

    ''' <summary>
    ''' Marks a class, and the methods in it, for injection. MethodHandlerType names the
    ''' IMethodHandler that receives the calls; a method without one uses its type's.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, AllowMultiple:=False)>
    Public Class CodeInjectionAttribute
        Inherits Attribute

        Public Property MethodHandlerType As Type

    End Class

End Namespace
