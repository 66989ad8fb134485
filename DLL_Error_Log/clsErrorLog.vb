Public Class clsErrorLog
    'Appends the time and the exception to ErrorLog.txt beside the calling program
    Public Shared Sub errLog(ByVal ex As Exception)
        Try
            IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.ToString & vbCrLf)
        Catch
        End Try
    End Sub
End Class
