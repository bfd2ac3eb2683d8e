''' <summary>
''' A copy of the example project, opened in the Visual Studio stand-in as the README's start
''' command opens it.
''' </summary>
Friend Class Session
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "subsonic-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _projectFile As String

    Public Sub New(Optional ByVal extension As String = ".csproj")
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "example"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim example As String = Path.Combine(root, "example", "Example")
        For Each file As String In Directory.GetFiles(example, "*", SearchOption.AllDirectories)
            Dim copy As String = Path.Combine(Folder, file.Substring(example.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            IO.File.Copy(file, copy)
        Next
        _projectFile = Path.Combine(Folder, "Example" & extension)
        IO.File.Move(Path.Combine(Folder, "Example.csproj"), _projectFile)
    End Sub

    ''' <summary>
    ''' Types the lines, then ends the input; returns all that the stand-in printed.
    ''' </summary>
    Public Function Run(ByVal ParamArray lines As String()) As String
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}""", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VisualStudio.exe"), _projectFile)) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using process As Process = Process.Start(start)
            process.StandardInput.Write(String.Join(vbLf, lines) & vbLf)
            process.StandardInput.Close()
            Dim output As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return output.Replace(vbCr, "")
        End Using
    End Function

    Public Function File(ByVal name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ''' <summary>
    ''' The generated files of the .abp, as "Northwind.<provider>.<object>.cs".
    ''' </summary>
    Public Function AbpFiles() As String()
        Return Directory.GetFiles(Folder, "Northwind.Northwind.*").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function
End Class
