' Gives the injector a target whose output shows which hooks ran. Calculator's class attribute
' names ConsoleHandler, which its marked methods without their own handler use. Multiply names
' SecondHandler instead, Subtract carries no attribute and stays unchanged, and Divide exits early
' when b is 0.
Imports CodeInjection.Framework
Imports CodeInjection.Framework.Attributes

''' <summary>
''' Target for the Injector: run it, inject its exe, run it again.
''' </summary>
Module Program

    Sub Main()
        Dim calculator As New Calculator()
        Console.WriteLine("Add = {0}", calculator.Add(2, 3))
        Console.WriteLine("Multiply = {0}", calculator.Multiply(2, 3))
        Console.WriteLine("Subtract = {0}", calculator.Subtract(2, 3))
        calculator.Divide(2, 0)
    End Sub

End Module

<CodeInjection(MethodHandlerType:=GetType(ConsoleHandler))>
Public Class Calculator

    <CodeInjection()>
    Public Function Add(ByVal a As Integer, ByVal b As Integer) As Integer
        Return a + b
    End Function

    ''' <summary>
    ''' Overrides the class's handler, so the test expects SecondHandler lines for this method only.
    ''' </summary>
    <CodeInjection(MethodHandlerType:=GetType(SecondHandler))>
    Public Function Multiply(ByVal a As Integer, ByVal b As Integer) As Integer
        Return a * b
    End Function

    ''' <summary>
    ''' No attribute here, so AcceptsInjection rejects it even though Calculator is marked.
    ''' </summary>
    Public Function Subtract(ByVal a As Integer, ByVal b As Integer) As Integer
        Return a - b
    End Function

    <CodeInjection()>
    Public Sub Divide(ByVal a As Integer, ByVal b As Integer)
        If b = 0 Then
            Console.WriteLine("Divide: b is 0")
            ' The test expects ConsoleHandler's end line after this message, so the end hook runs
            ' on this early exit too.
            Return
        End If
        Console.WriteLine("Divide = {0}", a \ b)
    End Sub

End Class

Public Class ConsoleHandler
    Implements IMethodHandler

    Public Sub MethodBegin(ByVal context As IInvocationContext) Implements IMethodHandler.MethodBegin
        Console.WriteLine("ConsoleHandler: begin {0}", context.Name)
    End Sub

    Public Sub MethodEnd(ByVal context As IInvocationContext) Implements IMethodHandler.MethodEnd
        Console.WriteLine("ConsoleHandler: end {0}", context.Name)
    End Sub

End Class

Public Class SecondHandler
    Implements IMethodHandler

    Public Sub MethodBegin(ByVal context As IInvocationContext) Implements IMethodHandler.MethodBegin
        ' The test expects the running machine's name here.
        Console.WriteLine("SecondHandler: begin {0} on {1}", context.Name, context.SourceMachine.ComputerName)
    End Sub

    Public Sub MethodEnd(ByVal context As IInvocationContext) Implements IMethodHandler.MethodEnd
        Console.WriteLine("SecondHandler: end {0}", context.Name)
    End Sub

End Class
