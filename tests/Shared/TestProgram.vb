' Shared by the VB test projects that link it (<Compile Include="../Shared/TestProgram.vb" Link="TestProgram.vb" />):
' running a program as the test's own process would start it and reading what it wrote.
Friend NotInheritable Class TestProgram

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs <paramref name="exe"/> of the test's output folder under Mono in <paramref name="workDir"/>,
    ''' emptied and made afresh first, and returns what it wrote.
    ''' </summary>
    Public Shared Function RunInFreshFolder(workDir As String, exe As String, Optional args As String = "", Optional ByRef exitCode As Integer = 0) As String
        If System.IO.Directory.Exists(workDir) Then System.IO.Directory.Delete(workDir, True)
        System.IO.Directory.CreateDirectory(workDir)
        Return RunMono(workDir, exe, args, exitCode)
    End Function

    ''' <summary>Runs <paramref name="exe"/> of the test's output folder under Mono in <paramref name="workDir"/> and returns what it wrote.</summary>
    Public Shared Function RunMono(workDir As String, exe As String, Optional args As String = "", Optional ByRef exitCode As Integer = 0) As String
        Dim psi As New System.Diagnostics.ProcessStartInfo("mono", """" & System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) & """" & If(args = "", "", " " & args))
        psi.WorkingDirectory = workDir
        Return Run(psi, exitCode)
    End Function

    ''' <summary>Starts <paramref name="psi"/> and returns its standard output, then its standard error, once it has ended.</summary>
    Public Shared Function Run(psi As System.Diagnostics.ProcessStartInfo, Optional ByRef exitCode As Integer = 0) As String
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p = System.Diagnostics.Process.Start(psi)
            Dim errText = p.StandardError.ReadToEndAsync()
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            exitCode = p.ExitCode
            Return output & errText.Result
        End Using
    End Function

    ''' <summary>
    ''' Writes a key of a private Mono registry store (the folder a program is given by MONO_REGISTRY_PATH):
    ''' Mono keeps each key as a folder (lower-case names) with its values in values.xml.
    ''' </summary>
    Public Shared Sub WriteRegistryKey(store As String, key As String, ParamArray nameValues As String())
        Dim dir = System.IO.Path.Combine(store, "LocalMachine", key.ToLowerInvariant().Replace("\", "/"))
        System.IO.Directory.CreateDirectory(dir)
        Dim xml = "<values>"
        For i = 0 To nameValues.Length - 1 Step 2
            xml &= "<value name=""" & nameValues(i) & """ type=""string"">" & System.Security.SecurityElement.Escape(nameValues(i + 1)) & "</value>"
        Next
        System.IO.File.WriteAllText(System.IO.Path.Combine(dir, "values.xml"), xml & "</values>")
    End Sub

End Class
