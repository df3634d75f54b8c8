Imports Injector

Public Class FormsTests

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub Progress_InjectsTheAssemblyAndEnablesClose()
        Dim exe = SampleCopy.Make()
        Using f As New frmProgress(exe)
            f.Show()
            Dim close = Find(Of Button)(f, "btnClose")
            Dim deadline = DateTime.Now.AddSeconds(60)
            While Not close.Enabled AndAlso DateTime.Now < deadline
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While

            Assert.True(close.Enabled)
            Dim status = Find(Of TextBox)(f, "txtStatus").Text
            Assert.Contains("Analysing class Sample.Calculator...", status)
            Assert.Contains("Finished sucessfully!", status)
            Dim bar = Find(Of ProgressBar)(f, "ProgressBar1")
            Assert.Equal(bar.Maximum, bar.Value)
        End Using
        Assert.Contains("ConsoleHandler: begin Add", SampleCopy.Run(exe))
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
