Imports System.IO

''' <summary>
''' The Logfile window: the log's text, read-only, scrolled to its end.
''' </summary>
Public Class formLog

    Private Sub formLog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            SyncLock dlg_Log.lockLog
                txtLog.Text = File.ReadAllText(dlg_Log.logPath)
            End SyncLock
        Catch ex As Exception
            txtLog.Text = ex.Message
        End Try
        txtLog.SelectionStart = txtLog.TextLength
        txtLog.ScrollToCaret()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
