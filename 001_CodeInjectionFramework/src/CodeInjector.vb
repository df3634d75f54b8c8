Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Mono.Cecil
Imports Mono.Cecil.Cil
Imports System.IO

''' <summary>
''' Rewrites a copy of the assembly kept under the local application data folder, then moves
''' that copy over the source file. All events are Shared, so every instance raises to the same
''' subscribers, and the sender is always Nothing.
''' </summary>
Public Class CodeInjector

    Public Shared Event CodeInjectionStart(ByVal sender As Object, ByVal e As StartEventArgs)
    Public Shared Event AnalysingType(ByVal sender As Object, ByVal e As AnalyseTypeEventArgs)
    Public Shared Event BeforeInjectMethod(ByVal sender As Object, ByVal e As InjectMethodEventArgs)
    Public Shared Event CodeInjectionFinish(ByVal sender As Object, ByVal e As FinishEventArgs)
    Public Shared Event CodeInjectionFailed(ByVal sender As Object, ByVal e As CodeInjectionFailedEventArgs)

    ''' <summary>
    ''' Set by InjectCodeIfPossible before any method is rewritten. InjectBeginAndEndMethods
    ''' reads them, so it must not run before that lookup.
    ''' </summary>
    Private Shared _MethodBeforeExecuteStatic As MethodInfo
    Private Shared _MethodAfterExecuteStatic As MethodInfo
    Private Shared _MethodGetMethodContext As MethodInfo
    Private _sourceAssemblyPath As String

    Sub New(ByVal targetAssemblyPath As String)
        _sourceAssemblyPath = targetAssemblyPath
    End Sub

    ''' <summary>
    ''' Matches the marker by full type name only, so an attribute with the same full name from
    ''' any assembly counts. AnalysingType is raised for every type, with missingAttribute True
    ''' when the type is skipped.
    ''' </summary>
    Private Function CanAnalyseTypeForCodeInjection(ByVal type As TypeDefinition, ByVal typeIndex As Integer) As Boolean
        For Each attrib As Mono.Cecil.CustomAttribute In type.CustomAttributes
            If attrib.AttributeType.FullName.Equals(GetType(Attributes.CodeInjectionAttribute).FullName) Then
                OnAnalyseType(type.FullName, False, typeIndex)
                Return True
            End If
        Next
        OnAnalyseType(type.FullName, True, typeIndex)
        Return False
    End Function

    ''' <summary>
    ''' Uses the same full-name match as the type check. BeforeInjectMethod is raised for every
    ''' method of a marked type, whether or not it is injected.
    ''' </summary>
    Private Function AcceptsInjection(ByVal method As MethodDefinition) As Boolean

        For Each attrib As Mono.Cecil.CustomAttribute In method.CustomAttributes
            Dim attribName As String = attrib.AttributeType.FullName

            If attribName.Equals(GetType(Attributes.CodeInjectionAttribute).FullName) Then
                OnBeforeInjectMethod(method.FullName, True, InjectMethodEventArgs.eReason.LogAttributeFound)
                Return True
            End If
        Next
        OnBeforeInjectMethod(method.FullName, False, InjectMethodEventArgs.eReason.NoAttributesFound)
        Return False
    End Function

    Private Sub InjectBeginAndEndMethods(ByVal assembly As AssemblyDefinition, ByVal targetMethod As MethodDefinition)
        Dim beforeExecuteToInjectRef As MethodReference
        Dim afterExecuteToInjectRef As MethodReference
        Dim getContextMethod As MethodReference

        ' Import creates references inside the target module. The rewritten assembly therefore
        ' needs this framework assembly at run time.
        getContextMethod = assembly.MainModule.Import(_MethodGetMethodContext)
        beforeExecuteToInjectRef = assembly.MainModule.Import(_MethodBeforeExecuteStatic)
        afterExecuteToInjectRef = assembly.MainModule.Import(_MethodAfterExecuteStatic)

        ' The begin pair goes in first. The end position is read afterwards, so it counts the
        ' two new instructions: a body of 5 becomes 7, and index 6 is still the original last
        ' instruction.
        InjectCodeOnMethod(beforeExecuteToInjectRef, 0, targetMethod, getContextMethod)
        Dim lastInstruction As Instruction = targetMethod.Body.Instructions(targetMethod.Body.Instructions.Count - 1)
        InjectCodeOnMethod(afterExecuteToInjectRef, targetMethod.Body.Instructions.Count - 1, targetMethod, getContextMethod)

        ' Branches and handler ends that pointed at the last instruction now point at the end
        ' pair, so an early return also runs the end hook.
        Dim endPair As Instruction = targetMethod.Body.Instructions(targetMethod.Body.Instructions.Count - 3)
        For Each instruction As Instruction In targetMethod.Body.Instructions
            If instruction.Operand Is lastInstruction Then instruction.Operand = endPair
            If TypeOf instruction.Operand Is Instruction() Then instruction.Operand = Array.ConvertAll(CType(instruction.Operand, Instruction()), Function(t) If(t Is lastInstruction, endPair, t))
        Next
        For Each handler As ExceptionHandler In targetMethod.Body.ExceptionHandlers
            If handler.HandlerEnd Is lastInstruction Then handler.HandlerEnd = endPair
        Next
    End Sub

    ''' <summary>
    ''' Inserts a call to the context getter and then a call to the hook, before the instruction
    ''' at the given index. The context left on the stack is consumed as the hook's only
    ''' argument, so the stack is unchanged afterwards. This only holds while the hooks take one
    ''' IInvocationContext and return nothing. An index outside the body throws, and Inject
    ''' reports it.
    ''' </summary>
    Private Shared Sub InjectCodeOnMethod(ByVal methodToBeInjectedRef As MethodReference, ByVal positionOnTargetMethod As Integer, ByVal targetMethod As MethodDefinition, ByVal getContextMethodRef As MethodReference)

        Dim il As ILProcessor = targetMethod.Body.GetILProcessor()
        Dim targetInstruction As Instruction
        Dim hookCall As Instruction
        Dim getContextCall As Instruction = il.Create(OpCodes.Call, getContextMethodRef)
        hookCall = il.Create(OpCodes.Call, methodToBeInjectedRef)
        Try
            targetInstruction = targetMethod.Body.Instructions(positionOnTargetMethod)
            il.InsertBefore(targetInstruction, getContextCall)
            il.InsertAfter(getContextCall, hookCall)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without raising an event when the rewritten file is missing. Delete and
    ''' Move failures are reported through CodeInjectionFailed.
    ''' </summary>
    Private Function TryOverwriteSourceAssembly(ByVal newlyCreatedAssemblyPath As String, ByRef sourceAssemblyPath As String) As Boolean
        If (Not File.Exists(newlyCreatedAssemblyPath)) Then
            Return False
        End If
        If (File.Exists(sourceAssemblyPath)) Then
            Try
                ' The source is deleted first because File.Move throws when the destination
                ' already exists.
                File.Delete(sourceAssemblyPath)
            Catch ex As Exception
                Me.OnCodeInjectionFailed(ex.Message)
                Return False
            End Try
        End If
        Try
            File.Move(newlyCreatedAssemblyPath, sourceAssemblyPath)

            Return True
        Catch ex As Exception
            Me.OnCodeInjectionFailed(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The copy goes to LocalApplicationData\CodeInjection under the source's file name only.
    ''' Sources with the same name in different folders therefore share one copy. Any failure
    ''' returns False and raises no event.
    ''' </summary>
    Private Function TryBackupSourceAssembly(sourceAssemblyPath As String, ByRef tempAssemblyPath As String) As Boolean
        If Not File.Exists(sourceAssemblyPath) Then
            Return False
        End If
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim persistFolder As String = Path.Combine(folder, "CodeInjection")
        Dim fileName As String = Path.GetFileName(sourceAssemblyPath)
        tempAssemblyPath = Path.Combine(persistFolder, fileName)

        Try
            If (Not Directory.Exists(persistFolder)) Then
                Directory.CreateDirectory(persistFolder)
            End If

            ' File.Copy without overwrite throws if the target exists, so an older copy is
            ' removed first.
            If (File.Exists(tempAssemblyPath)) Then
                File.Delete(tempAssemblyPath)
            End If

            File.Copy(sourceAssemblyPath, tempAssemblyPath)
            Return File.Exists(tempAssemblyPath)

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A failed backup exits with no event. ReadAssembly sits outside the Try, so its
    ''' exceptions reach the caller and raise no event either.
    ''' </summary>
    Public Sub Inject()
        Dim tempAssemblyPath As String = String.Empty
        Dim newAssembly As AssemblyDefinition
        Dim typeCount As Integer
        Dim finished As Boolean
        If (Not TryBackupSourceAssembly(_sourceAssemblyPath, tempAssemblyPath)) Then
            Exit Sub
        End If

        newAssembly = AssemblyDefinition.ReadAssembly(tempAssemblyPath)
        ' Counts only the module's top-level types, matching the loop that analyses them.
        typeCount = newAssembly.MainModule.Types.Count
        Try
            OnCodeInjectionStart(typeCount)
            InjectCodeIfPossible(newAssembly)
            ' Written back to the same path it was read from. It is then moved over the
            ' source.
            newAssembly.Write(tempAssemblyPath)
            If (TryOverwriteSourceAssembly(tempAssemblyPath, _sourceAssemblyPath)) Then
                finished = True
                OnCodeInjectionFinish(True, tempAssemblyPath, typeCount)
            Else
                OnCodeInjectionFailed("Injected Assembly was not created.")
            End If
        Catch ex As Exception
            OnCodeInjectionFailed("Injected Assembly was not created due to the following error: " + ex.ToString())
        Finally
            ' Runs on every path once the Try is entered, with success False, unless the True
            ' finish was raised.
            If Not finished Then OnCodeInjectionFinish(False, tempAssemblyPath, typeCount)
        End Try
    End Sub

    ''' <summary>
    ''' Throws if any hook lookup came back Nothing. Inject catches this and reports it as a
    ''' failure.
    ''' </summary>
    Private Shared Sub CheckForNulls(ByVal ParamArray args() As MethodInfo)
        For Each method As MethodInfo In args
            If (method Is Nothing) Then
                Throw New Exception("One or more Injectable methods could not be found.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hooks are found by name. An overload added to Helpers under one of these names would
    ''' make GetMethod throw AmbiguousMatchException.
    ''' </summary>
    Private Sub InjectCodeIfPossible(ByVal assembly As AssemblyDefinition)
        'pass on injection code
        _MethodBeforeExecuteStatic = GetType(Helpers).GetMethod("OnMethodBegin", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance)
        _MethodAfterExecuteStatic = GetType(Helpers).GetMethod("OnMethodEnd", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance)
        _MethodGetMethodContext = GetType(Helpers).GetMethod("GetContextForMethod", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance)
        CheckForNulls(_MethodAfterExecuteStatic, _MethodBeforeExecuteStatic, _MethodGetMethodContext)
        ' Starts at -1 so the first type reports index 0.
        Dim count As Integer = -1
        ' Only top-level types of the main module are visited; nested types are never
        ' examined.
        For Each item As TypeDefinition In assembly.MainModule.Types
            count += 1
            If (Not CanAnalyseTypeForCodeInjection(item, count)) Then
                Continue For
            End If

            For Each method As MethodDefinition In item.Methods
                'is the type marked to accept injection? 
                'And 
                'if there is such attribute for the method?
                If (AcceptsInjection(method)) Then
                    'Yes: inject the code
                    InjectBeginAndEndMethods(assembly, method)
                End If
            Next
        Next
    End Sub

    Private Shared Sub OnCodeInjectionFailed(ByVal failed As String)
        RaiseEvent CodeInjectionFailed(Nothing, New CodeInjectionFailedEventArgs(failed))
    End Sub

    Private Shared Sub OnCodeInjectionStart(ByVal totalTypes As Integer)
        RaiseEvent CodeInjectionStart(Nothing, New StartEventArgs(totalTypes))
    End Sub
    Private Shared Sub OnCodeInjectionFinish(ByVal success As Boolean, ByVal location As String, ByVal totalTypes As Integer)
        RaiseEvent CodeInjectionFinish(Nothing, New FinishEventArgs(success, location, totalTypes))
    End Sub

    Private Shared Sub OnBeforeInjectMethod(ByVal methodName As String, ByVal canInstrument As Boolean, ByVal reason As InjectMethodEventArgs.eReason)
        RaiseEvent BeforeInjectMethod(Nothing, New InjectMethodEventArgs(methodName, canInstrument, reason))
    End Sub

    Private Shared Sub OnAnalyseType(ByVal type As String, ByVal missingAttribute As Boolean, ByVal typeIndex As Integer)
        RaiseEvent AnalysingType(Nothing, New AnalyseTypeEventArgs(type, missingAttribute, typeIndex))
    End Sub
End Class

''' <summary>
''' TypeIndex is the zero-based position in the module's top-level types. MissingAttribute True
''' means the type was skipped.
''' </summary>
Public Class AnalyseTypeEventArgs
    Inherits EventArgs

    Private _type As String
    Private _missingAttribute As Boolean
    Private _typeIndex As Integer

    Sub New(ByVal type As String, ByVal missingAttribute As Boolean, ByVal typeIndex As Integer)
        _type = type
        _missingAttribute = missingAttribute
        _typeIndex = typeIndex
    End Sub

    Public ReadOnly Property TypeIndex() As Integer
        Get
            Return _typeIndex
        End Get
    End Property

    Public ReadOnly Property MissingAttribute() As Boolean
        Get
            Return _missingAttribute
        End Get
    End Property

    Public ReadOnly Property Type() As String
        Get
            Return _type
        End Get
    End Property
End Class

Public Class CodeInjectionFailedEventArgs
    Inherits EventArgs

    Private _reason As String
    Sub New(ByVal reason As String)
        _reason = reason
    End Sub

    Public ReadOnly Property Reason() As String
        Get
            Return _reason
        End Get
    End Property
End Class

''' <summary>
''' Location is the working copy path, not the source path.
''' </summary>
Public Class FinishEventArgs
    Inherits EventArgs

    Private _location As String
    Private _sucess As Boolean
    Private _totalTypes As Integer

    Sub New(ByVal Sucess As Boolean, ByVal location As String, ByVal totalTypes As Integer)
        _location = location
        _sucess = Sucess
        _totalTypes = totalTypes
    End Sub

    Public ReadOnly Property TotalTypes() As Integer
        Get
            Return _totalTypes
        End Get
    End Property

    Public ReadOnly Property Sucess() As Boolean
        Get
            Return _sucess
        End Get
    End Property

    Public ReadOnly Property Location() As String
        Get
            Return _location
        End Get
    End Property
End Class

Public Class InjectMethodEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' CodeInjector produces only NoAttributesFound and LogAttributeFound.
    ''' </summary>
    Public Enum eReason
        VisibilitySupported
        NoAttributesFound
        LogAttributeFound
        NoLogAttributeFound
    End Enum

    Private _reason As eReason
    Private _methodName As String
    Private _canInjectMethod As Boolean
    Sub New(ByVal methodName As String, ByVal CanInject As Boolean, ByVal reason As eReason)
        _methodName = methodName
        _canInjectMethod = CanInject
        _reason = reason
    End Sub

    Public ReadOnly Property Reason() As eReason
        Get
            Return _reason
        End Get
    End Property

    Public ReadOnly Property CanInjectMethod() As Boolean
        Get
            Return _canInjectMethod
        End Get
    End Property

    Public ReadOnly Property MethodName() As String
        Get
            Return _methodName
        End Get
    End Property
End Class

''' <summary>
''' Holds the number of top-level types in the main module.
''' </summary>
Public Class StartEventArgs
    Inherits EventArgs

    Private _maxTypesToAnalyse As Integer

    Sub New(ByVal totalTypesToBeAnalysed As Integer)
        _maxTypesToAnalyse = totalTypesToBeAnalysed
    End Sub

    Public ReadOnly Property TotalTypesToBeAnalysede() As Integer
        Get
            Return _maxTypesToAnalyse
        End Get
    End Property

End Class
