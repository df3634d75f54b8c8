''' <summary>
''' Implementations need a public parameterless constructor. Calls arrive serialized under one
''' shared lock.
''' </summary>
Public Interface IMethodHandler
    Sub MethodBegin(ByVal context As IInvocationContext)
    Sub MethodEnd(ByVal context As IInvocationContext)
End Interface
