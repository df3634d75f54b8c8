' Runs CodeInjector on copies of real assemblies and checks the events it raises, and for the
' sample also the program's output before and after. Each event is recorded as a string in
' _events, and Inject attaches the handlers only for one run. Test parallelization is disabled
' because the events are Shared, so concurrent runs would record each other's events. Every copy
' of Sample.exe also shares one backup file under local application data.
Imports CodeInjection.Framework
Imports CodeInjection.Framework.Attributes

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CodeInjectorTests

    ''' <summary>
    ''' xUnit creates a new class instance per test, so each test starts with an empty list.
    ''' </summary>
    Private ReadOnly _events As New List(Of String)

    Private Sub Start(ByVal sender As Object, ByVal e As StartEventArgs)
        _events.Add("Start " & e.TotalTypesToBeAnalysede)
    End Sub
    Private Sub Analysing(ByVal sender As Object, ByVal e As AnalyseTypeEventArgs)
        _events.Add(String.Format("Type {0} {1} {2}", e.TypeIndex, e.Type, e.MissingAttribute))
    End Sub
    Private Sub BeforeMethod(ByVal sender As Object, ByVal e As InjectMethodEventArgs)
        _events.Add(String.Format("Method {0} {1}", e.MethodName, e.CanInjectMethod))
    End Sub
    Private Sub Finish(ByVal sender As Object, ByVal e As FinishEventArgs)
        _events.Add("Finish " & e.Sucess)
    End Sub
    Private Sub Failed(ByVal sender As Object, ByVal e As CodeInjectionFailedEventArgs)
        _events.Add("Failed " & e.Reason)
    End Sub

    Private Sub Inject(ByVal path As String)
        AddHandler CodeInjector.CodeInjectionStart, AddressOf Start
        AddHandler CodeInjector.AnalysingType, AddressOf Analysing
        AddHandler CodeInjector.BeforeInjectMethod, AddressOf BeforeMethod
        AddHandler CodeInjector.CodeInjectionFinish, AddressOf Finish
        AddHandler CodeInjector.CodeInjectionFailed, AddressOf Failed
        Try
            Call New CodeInjector(path).Inject()
        Finally
            RemoveHandler CodeInjector.CodeInjectionStart, AddressOf Start
            RemoveHandler CodeInjector.AnalysingType, AddressOf Analysing
            RemoveHandler CodeInjector.BeforeInjectMethod, AddressOf BeforeMethod
            RemoveHandler CodeInjector.CodeInjectionFinish, AddressOf Finish
            RemoveHandler CodeInjector.CodeInjectionFailed, AddressOf Failed
        End Try
    End Sub

    <Fact>
    Public Sub Inject_RewritesMarkedMethodsToCallTheirHandlers()
        Dim exe = SampleCopy.Make()
        Dim before = SampleCopy.Run(exe)

        Inject(exe)

        ' Top-level types only, in module order: the sample's own and the compiler's My types.
        Dim types = Mono.Cecil.AssemblyDefinition.ReadAssembly(exe).MainModule.Types
        Assert.Equal("Start " & types.Count, _events(0))
        ' Each top-level type is reported in module order with its zero-based index; only
        ' Sample.Calculator carries the marker, so only it reports MissingAttribute False.
        Assert.Equal(types.Select(Function(t, i) String.Format("Type {0} {1} {2}", i, t.FullName, t.FullName <> "Sample.Calculator")),
                     _events.Where(Function(e) e.StartsWith("Type ")))
        ' Method events are sorted ordinally so the assertion does not depend on Cecil's method
        ' order; the unmarked constructor and Subtract report False, and .ctor sorts before Divide
        ' because '.' precedes 'D'.
        Assert.Equal({"Method System.Int32 Sample.Calculator::Add(System.Int32,System.Int32) True",
                      "Method System.Int32 Sample.Calculator::Multiply(System.Int32,System.Int32) True",
                      "Method System.Int32 Sample.Calculator::Subtract(System.Int32,System.Int32) False",
                      "Method System.Void Sample.Calculator::.ctor() False",
                      "Method System.Void Sample.Calculator::Divide(System.Int32,System.Int32) True"},
                     _events.Where(Function(e) e.StartsWith("Method ")).OrderBy(Function(e) e, StringComparer.Ordinal))
        Assert.Equal({"Finish True"}, _events.Where(Function(e) e.StartsWith("Finish ")))
        ' The True finish sets the finished flag, so the Finally block raises no False finish
        ' after it.
        Assert.Equal("Finish True", _events.Last())

        Assert.Equal("Add = 5" & vbLf & "Multiply = 6" & vbLf & "Subtract = -1" & vbLf & "Divide: b is 0" & vbLf, before)
        Dim after = SampleCopy.Run(exe)
        ' Handler lines precede each result line because the call finishes before WriteLine prints
        ' its return value.
        Assert.Equal("ConsoleHandler: begin Add" & vbLf & "ConsoleHandler: end Add" & vbLf & "Add = 5" & vbLf &
                     "SecondHandler: begin Multiply on " & Environment.MachineName & vbLf & "SecondHandler: end Multiply" & vbLf & "Multiply = 6" & vbLf &
                     "Subtract = -1" & vbLf &
                     "ConsoleHandler: begin Divide" & vbLf & "Divide: b is 0" & vbLf & "ConsoleHandler: end Divide" & vbLf, after)
    End Sub

    <Fact>
    Public Sub Inject_MissingPath_RaisesNoEventAndLeavesNothing()
        ' A fresh GUID name guarantees no such file, so the backup step returns False before any
        ' event is raised.
        Dim missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".exe")

        Inject(missing)

        Assert.Empty(_events)
        Assert.False(File.Exists(missing))
        Dim backup = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CodeInjection", Path.GetFileName(missing))
        Assert.False(File.Exists(backup))
    End Sub

    <Fact>
    Public Sub Inject_MarkedMethodWithoutBody_ReportsFailure()
        ' This test assembly holds MarkedWithoutBody, whose abstract method has no body to rewrite.
        Dim copy = Path.Combine(SampleCopy.NewFolder(), "Tests.dll")
        File.Copy(GetType(CodeInjectorTests).Assembly.Location, copy)
        Dim original = File.ReadAllBytes(copy)

        Inject(copy)

        ' The abstract method has no body, so the first Body access in InjectCodeOnMethod throws
        ' NullReferenceException, which Inject's Catch reports with the full exception text.
        Assert.Contains(_events, Function(e) e.StartsWith("Failed Injected Assembly was not created due to the following error: System.NullReferenceException"))
        Assert.Equal("Finish False", _events.Last())
        Assert.DoesNotContain("Finish True", _events)
        ' The throw happens before Write and the move, so the source is never replaced.
        Assert.Equal(original, File.ReadAllBytes(copy))
    End Sub

End Class

<CodeInjection()>
Public MustInherit Class MarkedWithoutBody
    <CodeInjection()>
    Public MustOverride Sub NoBody()
End Class
