''' <summary>
''' The program's log: YSUtil_GetAppDataFolder() &amp; appName &amp; ".log", one time-stamped line a
''' message.
''' </summary>
Public Class CLog
    Public Sub SaveMessage(ByVal appName As String, ByVal functionName As String, ByVal msg As String, ByVal isError As Boolean)
        Dim folder As String = YSUtil_GetAppDataFolder()
        Dim line As String = Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & functionName & vbTab & msg

        If isError Then
            line = line & vbTab & "ERROR"
        End If
        My.Computer.FileSystem.CreateDirectory(folder)
        IO.File.AppendAllText(folder & appName & ".log", line & vbCrLf)
    End Sub
End Class
