''' <summary>
''' Copies the built sample, with the framework beside it, into a new temp folder.
''' </summary>
Module SampleCopy

    Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "CodeInjectionTests", Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>
    ''' The framework and Mono.Cecil go beside the exe because the rewritten sample references the
    ''' framework at run time.
    ''' </summary>
    Function Make() As String
        Dim folder = NewFolder()
        For Each name In {"Sample.exe", "CodeInjection.Framework.dll", "Mono.Cecil.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(folder, name))
        Next
        Return Path.Combine(folder, "Sample.exe")
    End Function

    ''' <summary>
    ''' Output is read before WaitForExit so a full pipe cannot stall the child, and carriage
    ''' returns are removed so expected text uses vbLf only.
    ''' </summary>
    Function Run(ByVal exePath As String) As String
        Dim info As New ProcessStartInfo("mono", """" & exePath & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Replace(vbCr, "")
        End Using
    End Function

End Module
