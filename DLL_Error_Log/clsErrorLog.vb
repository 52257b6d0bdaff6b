Imports System.IO

Public Class clsErrorLog
    ''' <summary>
    ''' Appends the time, sMsg, the exception's message and its stack to ErrorLog.txt beside the
    ''' executable.
    ''' </summary>
    Public Sub errLog(ByVal ex As Exception, ByVal sMsg As String)
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt"),
                           Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & sMsg & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Sub
End Class
