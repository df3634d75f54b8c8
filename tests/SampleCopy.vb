Imports System.Diagnostics

''' <summary>
''' Copies the built sample, with the framework beside it, into a new temp folder.
''' </summary>
Module SampleCopy

    Function Make() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "CodeInjectionTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each name In {"Sample.exe", "CodeInjection.Framework.dll", "Mono.Cecil.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(folder, name))
        Next
        Return Path.Combine(folder, "Sample.exe")
    End Function

    Function Run(ByVal exePath As String) As String
        Dim info As New ProcessStartInfo("mono", """" & exePath & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Replace(vbCr, "")
        End Using
    End Function

End Module
