Imports System.IO

Public Class frmMain

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Dim o As New OpenFileDialog
        Dim result As DialogResult

        o.Filter = "Executables *.exe|*.exe| Class Libraries *.dll|*.dll"
        o.FilterIndex = 0
        o.DefaultExt = "exe"
        o.Multiselect = False
        o.CheckFileExists = True
        o.CheckPathExists = True

        result = o.ShowDialog

        If result = Windows.Forms.DialogResult.OK Then
            txtAssemblyPath.Text = o.FileName
        Else
            ' Cancelling leaves any earlier path in the box untouched.
            MsgBox("A valid Assembly was not specified.")
        End If

    End Sub

    Private Sub btnInject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInject.Click
        ' The dialog is modal, so the main form stays blocked until the progress form closes.
        Dim f As New frmProgress(txtAssemblyPath.Text)

        f.ShowDialog()
        f.Dispose()
    End Sub

    Private Sub txtAssemblyPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAssemblyPath.TextChanged
        ' Runs for typed and browsed paths alike.
        btnInject.Enabled = File.Exists(txtAssemblyPath.Text)
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
