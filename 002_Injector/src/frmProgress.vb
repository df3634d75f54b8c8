' Runs CodeInjector.Inject for one assembly path on a worker thread and reports progress through a
' progress bar and an appended status log. The path is fixed in the constructor, and work starts
' from Load, so the form begins injecting as soon as it is shown. Handlers for the injector's
' events may run off the UI thread. Each one therefore changes controls only through the Update
' and Enable helpers, which re-enter themselves on the UI thread via Me.Invoke when
' InvokeRequired. The finish event stops Timer1 and enables the close button.
Imports CodeInjection.Framework
Imports System.IO
Imports System.Threading

Public Class frmProgress

    Private WithEvents _Injector As CodeInjector
    Private _codeInjectionThread As Thread
    Private _progressBarThread As Thread
    Private _AssemblyPath As String

    Public Sub New(ByVal assemblyPath As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._AssemblyPath = assemblyPath
    End Sub

    Private Sub frmProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        StartThreads()
    End Sub

    Private Sub StartThreads()
        _Injector = New CodeInjector(_AssemblyPath)
        ' Inject runs on a new thread so the UI thread stays free to repaint, while handlers
        ' marshal their updates back to it.
        _codeInjectionThread = New Thread(AddressOf _Injector.Inject)
        _codeInjectionThread.Start()
        Timer1.Start()
    End Sub

    Private Sub Injector_CodeInjectionStart(ByVal sender As Object, ByVal e As CodeInjection.Framework.StartEventArgs) Handles _Injector.CodeInjectionStart
        ' Sets the bar's maximum from the total type count so later TypeIndex values map onto the
        ' same range.
        UpdateProgressBarMax(e.TotalTypesToBeAnalysede)
    End Sub

    Private Sub Injector_AnalysingType(ByVal sender As Object, ByVal e As AnalyseTypeEventArgs) Handles _Injector.AnalysingType
        UpdateProgressBar(e.TypeIndex)
        UpdateStatus(String.Format("Analysing class {0}...", e.Type))
    End Sub

    Private Sub Injector_CodeInjectionFinish(ByVal sender As Object, ByVal e As CodeInjection.Framework.FinishEventArgs) Handles _Injector.CodeInjectionFinish
        If e.Sucess Then
            UpdateStatus("Finished sucessfully!")
        End If

        ' The bar is filled to TotalTypes even when Sucess is false, so only the status text
        ' differs between outcomes. ProgressBar.Value throws if set outside Minimum..Maximum, so
        ' TotalTypes must not exceed the maximum set at start.
        UpdateProgressBar(e.TotalTypes)
        Timer1.Stop()
        EnableCloseButton()
    End Sub

    Private Sub Injector_BeforeInjectMethod(ByVal sender As Object, ByVal e As CodeInjection.Framework.InjectMethodEventArgs) Handles _Injector.BeforeInjectMethod

        If e.CanInjectMethod Then
            UpdateStatus(String.Format("Analysing method {0}...", e.MethodName))
        Else
            UpdateStatus(String.Format("Injection failed for method {0} ({1}).", e.MethodName, e.Reason.ToString))
        End If

    End Sub

    Private Sub Injector_CodeInjectionFailed(ByVal sender As Object, ByVal e As CodeInjection.Framework. _
       CodeInjectionFailedEventArgs) Handles _Injector.CodeInjectionFailed

        UpdateStatus(String.Format("Injection failed for assembly {0} due to the following reason ""{1}""", Path.GetFileName(Me._AssemblyPath), e.Reason))

    End Sub

    Private Sub UpdateProgressBarMax(ByVal max As Integer)
        If ProgressBar1.InvokeRequired Then
            Dim [delegate] As ProgressBarUpdateMaxValueDelegate = New ProgressBarUpdateMaxValueDelegate(AddressOf UpdateProgressBarMax)
            ' Me.Invoke blocks the worker until the UI thread has run the call, so updates appear
            ' in the order the injector raised them.
            Me.Invoke([delegate], New Object() {max})
        Else
            ProgressBar1.Maximum = max
        End If
    End Sub

    Private Sub UpdateProgressBar(ByVal value As Integer)
        If ProgressBar1.InvokeRequired Then
            Dim [delegate] As ProgressBarUpdateValueDelegate = New ProgressBarUpdateValueDelegate(AddressOf UpdateProgressBar)
            Me.Invoke([delegate], New Object() {value})
        Else
            ProgressBar1.Value = value
            ' DoEvents pumps pending messages so the bar repaints at once, and it can also run
            ' other queued UI events re-entrantly.
            Application.DoEvents()
        End If
    End Sub

    Private Sub EnableCloseButton()
        If btnClose.InvokeRequired Then
            Dim [delegate] As EnableCloseButtonDelegate = New EnableCloseButtonDelegate(AddressOf EnableCloseButton)
            ' An empty argument array matches the parameterless delegate.
            Me.Invoke([delegate], New Object() {})
        Else
            btnClose.Enabled = True
        End If
    End Sub

    Private Sub UpdateStatus(ByVal message As String)
        If txtStatus.InvokeRequired Then
            Dim [delegate] As StatusUpdateDelegate = New StatusUpdateDelegate(AddressOf UpdateStatus)
            Me.Invoke([delegate], New Object() {message})
        Else
            ' Each message is prefixed with a line break, so the log starts with an empty line and
            ' grows by one line per call. The resulting TextChanged then scrolls to the end.
            txtStatus.Text = txtStatus.Text & vbCrLf + message
        End If
    End Sub

    Private Sub txtStatus_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtStatus.TextChanged
        'Scroll to end
        txtStatus.SelectionStart = txtStatus.Text.Length()
        txtStatus.ScrollToCaret()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Releasing the injector detaches this form from CodeInjector's Shared events, so a later
        ' injection does not call into the closed form.
        _Injector = Nothing
        Me.Close()
    End Sub

#Region " Delegates "

    ''' <summary>
    ''' Signatures matching the helpers above, used to build the delegates passed to Me.Invoke.
    ''' </summary>
    Private Delegate Sub ProgressBarUpdateMaxValueDelegate(ByVal max As Integer)

    Private Delegate Sub ProgressBarUpdateValueDelegate(ByVal value As Integer)

    Private Delegate Sub StatusUpdateDelegate(ByVal message As String)

    Private Delegate Sub EnableCloseButtonDelegate()

#End Region

End Class
