Public Class clsErrorLog
    ''' <summary>
    ''' Append a dated entry to errLog.txt beside the running program; never throws
    ''' </summary>
    ''' <param name="ex">Exception</param>
    ''' <param name="psMsg">Message</param>
    Public Sub errLog(ByVal ex As Exception, ByVal psMsg As String)
        Try
            IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "errLog.txt"), _
                                  Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & psMsg & vbCrLf & ex.ToString & vbCrLf)
        Catch
        End Try
    End Sub
End Class
