Imports System.Reflection

''' <summary>
''' Provides metadata about method.
''' </summary>

Public Interface IInvocationContext
    ''' <summary>
    ''' Contexts built by Helpers always carry Guid.Empty here.
    ''' </summary>
    ReadOnly Property RequestId As Guid
    ''' <summary>
    ''' Short method name, without the declaring type.
    ''' </summary>
    ReadOnly Property Name As String
    ReadOnly Property Description As String
    ReadOnly Property SourceMachine As IMachineInfo
    ReadOnly Property TargetMethod As MethodInfo
End Interface
