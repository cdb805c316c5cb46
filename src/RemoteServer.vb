Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Serves frm's unit to remote clients: listens on a TCP port, has the unit carry out each CAT
''' command received (text ending in ";") and writes the unit's reply back on the same connection,
''' an empty one for a setting command.
''' </summary>
Public Class RemoteServer
    Public frm As Form1
    Private listener As TcpListener

    Private Sub RemoteServer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        btnListen_Click(Nothing, Nothing)
    End Sub

    Private Sub btnListen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnListen.Click
        Try
            If listener IsNot Nothing Then listener.Stop()
            listener = New TcpListener(IPAddress.Any, CInt(txtPort.Text))
            listener.Start()
            Dim t As New Thread(AddressOf serve)
            t.IsBackground = True
            t.Start(listener)
            lblStatus.Text = "Listening on port " & txtPort.Text
        Catch ex As Exception
            dlg_Log.logfile(ex, "RemoteServer")
            lblStatus.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Accepts connections until the listener is stopped; each one carries one command.
    ''' </summary>
    Private Sub serve(ByVal o As Object)
        Dim l As TcpListener = DirectCast(o, TcpListener)
        Do
            Dim c As TcpClient
            Try
                c = l.AcceptTcpClient()
            Catch ex As Exception
                Exit Sub
            End Try
            Try
                c.ReceiveTimeout = 2000
                Dim s As NetworkStream = c.GetStream()
                Dim cmd As String = ""
                Dim b(511) As Byte
                Do
                    Dim n As Integer = s.Read(b, 0, b.Length)
                    If n = 0 Then Exit Do
                    cmd &= Encoding.ASCII.GetString(b, 0, n)
                Loop Until cmd.EndsWith(";")
                Dim r() As Byte = Encoding.ASCII.GetBytes(CStr(Me.Invoke(New Func(Of String, String)(AddressOf execute), cmd)))
                s.Write(r, 0, r.Length)
            Catch ex As Exception
                dlg_Log.logfile(ex, "RemoteServer")
            Finally
                c.Close()
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Runs on the form's thread. sendStringCmd hands a query's reply back in its argument and
    ''' leaves a setting command as it was sent.
    ''' </summary>
    Private Function execute(ByVal cmd As String) As String
        Dim sent As String = UCase(cmd)
        frm.state.cat1.sendStringCmd(cmd, True)
        If cmd = sent Then cmd = ""
        lstCmds.Items.Add(sent & " -> " & cmd)
        Return cmd
    End Function

    Private Sub RemoteServer_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If listener IsNot Nothing Then listener.Stop()
        Form1.bSrv = False
        frm.tmr1Start()
    End Sub

End Class
