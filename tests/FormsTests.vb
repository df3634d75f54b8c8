' Drives the Injector's forms on the UI thread. The progress test records the thread that raises
' CodeInjectionStart and pumps the message loop until that thread ends. It then checks the form's
' final state and runs the rewritten sample. The main-form test checks when the Inject button is
' enabled.
Imports CodeInjection.Framework
Imports Injector

Public Class FormsTests

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' Searches nested controls too; Single throws unless exactly one control has the name.
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    Private _worker As Threading.Thread

    Private Sub Started(ByVal sender As Object, ByVal e As StartEventArgs)
        _worker = Threading.Thread.CurrentThread
    End Sub

    <Fact>
    Public Sub Progress_InjectsTheAssemblyAndClosesCleanly()
        ' Twice, as a user injecting two assemblies in one session: the closed form must not
        ' receive the second injection's events.
        AddHandler CodeInjector.CodeInjectionStart, AddressOf Started
        For Each exe In {SampleCopy.Make(), SampleCopy.Make()}
            Dim f As New frmProgress(exe)
            ' Reset per form so the wait loop cannot see the previous run's finished thread.
            _worker = Nothing
            f.Show()
            Dim deadline = DateTime.Now.AddSeconds(60)
            ' Waits until injection has started and its thread has ended; DoEvents lets the form
            ' handle its pending messages meanwhile, and the deadline caps the wait at 60 seconds.
            While (_worker Is Nothing OrElse _worker.IsAlive) AndAlso DateTime.Now < deadline
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While

            Assert.True(Find(Of Button)(f, "btnClose").Enabled)
            Dim status = Find(Of TextBox)(f, "txtStatus").Text
            Assert.Contains("Analysing class Sample.Calculator...", status)
            Assert.Contains("Finished sucessfully!", status)
            Dim bar = Find(Of ProgressBar)(f, "ProgressBar1")
            Assert.Equal(bar.Maximum, bar.Value)
            Find(Of Button)(f, "btnClose").PerformClick()
            Assert.Contains("ConsoleHandler: begin Add", SampleCopy.Run(exe))
        Next
        RemoveHandler CodeInjector.CodeInjectionStart, AddressOf Started
    End Sub

    <Fact>
    Public Sub Main_EnablesInjectOnlyForAnExistingPath()
        Using f As New frmMain()
            Dim path = Find(Of TextBox)(f, "txtAssemblyPath")
            Dim inject = Find(Of Button)(f, "btnInject")

            path.Text = SampleCopy.Make()
            Assert.True(inject.Enabled)
            path.Text = ""
            Assert.False(inject.Enabled)
            path.Text = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".exe")
            Assert.False(inject.Enabled)
        End Using
    End Sub

End Class
