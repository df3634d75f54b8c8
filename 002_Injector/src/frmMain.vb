' Lets the user pick an .exe or .dll and keeps the Inject button enabled only while the typed path
' names an existing file. Inject then hands that path to a modal frmProgress.
Imports System.IO

Public Class frmMain

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Dim dialog As New OpenFileDialog
        Dim result As DialogResult

        dialog.Filter = "Executables *.exe|*.exe| Class Libraries *.dll|*.dll"
        dialog.FilterIndex = 0
        dialog.DefaultExt = "exe"
        dialog.Multiselect = False
        dialog.CheckFileExists = True
        dialog.CheckPathExists = True

        result = dialog.ShowDialog

        ' Any result other than OK leaves the current path untouched and only shows a message.
        If result = Windows.Forms.DialogResult.OK Then
            txtAssemblyPath.Text = dialog.FileName
        Else
            MsgBox("A valid Assembly was not specified.")
        End If

    End Sub

    Private Sub btnInject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInject.Click
        Dim f As New frmProgress(txtAssemblyPath.Text)

        f.ShowDialog()
        ' ShowDialog returns only after the progress form closes, so disposing right after
        ' releases it once the user has finished with it.
        f.Dispose()
    End Sub

    Private Sub txtAssemblyPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAssemblyPath.TextChanged
        btnInject.Enabled = File.Exists(txtAssemblyPath.Text)
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
