Imports System.Collections.Generic
Imports System.Reflection

''' <summary>
''' Runtime side called by the injected code. Handlers are cached per "Namespace.Type.Method" key.
''' Overloads share one key, so the handler resolved first for that name is reused for all of them.
''' </summary>
Public Class Helpers
    Private Shared _OnMethodRaisedSyncLock As New Object
    Private Shared _MethodContextSyncLock As New Object

    Private Shared _methodHandlers As New Dictionary(Of String, IMethodHandler)

    Public Shared Function GetContextForMethod() As IInvocationContext
        SyncLock _MethodContextSyncLock
            Return New InvocationContext(GetCallingMethod(), Guid.Empty)
        End SyncLock

    End Function

    Private Shared Function GetCallingMethod() As MethodBase
        For i = 1 To 4
            Dim frame = New StackFrame(i)
            Dim currentMethod = frame.GetMethod()
            Dim methodClass = currentMethod.DeclaringType


            ' Frame 1 is GetContextForMethod itself. The first frame outside Helpers is the
            ' instrumented method. If four frames all belong to Helpers, Nothing is returned.
            If Not methodClass.Equals(GetType(Helpers)) Then
                Return currentMethod
            End If
        Next
        Return Nothing
    End Function

    Public Shared Sub OnMethodBegin(ByVal context As IInvocationContext)

        ' Handlers run inside this lock, so begin and end calls from all threads are serialized.
        ' Re-entry on the same thread is allowed because SyncLock uses Monitor.
        SyncLock (_OnMethodRaisedSyncLock)
            Dim methodHandler As IMethodHandler = Nothing
            If TryGetMethodHandler(context, methodHandler) Then
                If Not methodHandler Is Nothing Then
                    methodHandler.MethodBegin(context)
                End If
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' The method attribute takes precedence over the type attribute. When neither names a handler
    ''' type, nothing is cached, so the reflection lookup repeats on every call. The cache is
    ''' touched only under _OnMethodRaisedSyncLock.
    ''' </summary>
    Private Shared Function TryGetMethodHandler(context As IInvocationContext, ByRef handler As IMethodHandler) As Boolean
        Dim methodName = String.Format("{0}.{1}", context.TargetMethod.DeclaringType.FullName, context.Name)

        If Not _methodHandlers.TryGetValue(methodName, handler) Then

            Dim methodAttribute = context.TargetMethod.GetCustomAttributes(False).
            Where(Function(f) TypeOf (f) Is Attributes.CodeInjectionAttribute).
            SingleOrDefault()

            If Not methodAttribute Is Nothing AndAlso Not CType(methodAttribute, Attributes.CodeInjectionAttribute).MethodHandlerType Is Nothing Then
                ' Activator.CreateInstance needs a public parameterless constructor. The instance
                ' is then shared by every call with this key.
                handler = CType(Activator.CreateInstance(CType(methodAttribute, Attributes.CodeInjectionAttribute).MethodHandlerType), IMethodHandler)
                _methodHandlers.Add(methodName, handler)
                Return True
            End If

            Dim methodClass = context.TargetMethod.DeclaringType
            methodAttribute = methodClass.GetCustomAttributes(False).
                Where(Function(f) TypeOf (f) Is Attributes.CodeInjectionAttribute).
                SingleOrDefault()
            If Not methodAttribute Is Nothing AndAlso Not CType(methodAttribute, Attributes.CodeInjectionAttribute).MethodHandlerType Is Nothing Then
                handler = CType(Activator.CreateInstance(CType(methodAttribute, Attributes.CodeInjectionAttribute).MethodHandlerType), IMethodHandler)
                _methodHandlers.Add(methodName, handler)
                Return True
            End If

        End If

        Return Not handler Is Nothing
    End Function

    Public Shared Sub OnMethodEnd(ByVal context As IInvocationContext)

        SyncLock (_OnMethodRaisedSyncLock)
            Dim methodHandler As IMethodHandler = Nothing
            If TryGetMethodHandler(context, methodHandler) Then
                If Not methodHandler Is Nothing Then
                    methodHandler.MethodEnd(context)
                End If
            End If

        End SyncLock
    End Sub
End Class
