Imports System.IO

''' <summary>
''' The program's log: logfile appends one line per call to a file in the temp folder named after
''' the executable, and ShowDialog shows that file in the Logfile window.
''' </summary>
Public Class dlg_Log

    Public Shared ReadOnly logPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, System.IO.Path.GetFileName(Application.ExecutablePath) & "_log.txt")
    Friend Shared ReadOnly lockLog As New Object

    ''' <summary>
    ''' Writes the date and time, msg and, when ex is not Nothing, the exception's text. It never
    ''' throws, as it is called inside Catch blocks.
    ''' </summary>
    Public Shared Sub logfile(ByVal ex As Exception, ByVal msg As String)
        Try
            Dim s As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & msg
            If ex IsNot Nothing Then s &= " " & Replace(Replace(ex.ToString, vbCr, ""), vbLf, " | ")
            SyncLock lockLog
                File.AppendAllText(logPath, s & vbCrLf)
            End SyncLock
        Catch
        End Try
    End Sub

    Public Function ShowDialog() As DialogResult
        Using f As New formLog
            Return f.ShowDialog()
        End Using
    End Function

End Class
