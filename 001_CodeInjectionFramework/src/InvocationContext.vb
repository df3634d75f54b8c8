Imports System.Reflection

''' <summary>
''' Context about current method under execution
''' </summary>

Friend Class InvocationContext
    Implements IInvocationContext

    Private _targetMethod As MethodInfo
    Private _SourceMachine As IMachineInfo
    Private _Name As String = String.Empty
    Private _requestId As Guid
    Private _description As String
    ''' <summary>
    ''' Main Constructor.
    ''' </summary>
    ''' <remarks>The producer of this class should add the type of the caller object.</remarks>
    Friend Sub New(ByVal targetMethod As MethodBase, ByVal requestId As Guid)
        ' A Nothing targetMethod throws here, when Name is read.
        Me.New(targetMethod, targetMethod.Name, "", requestId)
    End Sub

    ''' <summary>
    ''' Main Constructor.
    ''' </summary>
    ''' <remarks>Intended for scenario with user defined event names.</remarks>
    Friend Sub New(ByVal memberInfo As Object, name As String, description As String, ByVal requestId As Guid)
        _Name = name
        _description = description
        ' Only MethodInfo is accepted. A ConstructorInfo is a MethodBase but not a MethodInfo, so
        ' it throws InvalidCastException.
        _targetMethod = CType(memberInfo, MethodInfo)
        _requestId = requestId
        ' Machine details are read again for every context. Each instrumented call creates two
        ' contexts, one at begin and one at end.
        _SourceMachine = New Machine(Environment.MachineName, My.Computer.Info.OSFullName, My.Computer.Info.OSVersion, My.Computer.Info.OSPlatform)
    End Sub

    Public ReadOnly Property SourceMachine As IMachineInfo Implements IInvocationContext.SourceMachine
        Get
            Return _SourceMachine
        End Get
    End Property

    Public ReadOnly Property TargetMethod As MethodInfo Implements IInvocationContext.TargetMethod
        Get

            Return _targetMethod
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IInvocationContext.Name
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property RequestId As Guid Implements IInvocationContext.RequestId
        Get
            Return _requestId
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IInvocationContext.Description
        Get
            Return _description
        End Get
    End Property
End Class
