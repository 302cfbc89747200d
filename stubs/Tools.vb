' Helper of the stand-ins in this folder (not part of any library they stand in for): runs the Debian
' programs that do their work.
Imports System.IO
Imports System.Text

Friend Module Tools
    ''' <summary>Runs a program and returns what it writes to standard output; a failure raises.</summary>
    Function Run(ByVal program As String, ByVal ParamArray arguments() As String) As String
        Dim info As New ProcessStartInfo(program, String.Join(" ", arguments.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.StandardOutputEncoding = Encoding.UTF8
        Using running As Process = Process.Start(info)
            Dim errors = running.StandardError.ReadToEndAsync()
            Dim output As String = running.StandardOutput.ReadToEnd()
            running.WaitForExit()
            If running.ExitCode <> 0 Then Throw New IOException(program & " failed: " & errors.Result.Trim())
            Return output
        End Using
    End Function

    Function NewTempFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function
End Module
