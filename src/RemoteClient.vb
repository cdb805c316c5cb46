Imports System.Text

''' <summary>
''' While open (Form1.bCli), CAT hands every command to sendCmd, which sends it to the server at
''' the address and port given and puts the server's reply into RS232.inBuf for CAT.getCmd.
''' </summary>
Public Class RemoteClient

    Public Sub sendCmd(ByVal cmd As String)
        Try
            Dim c As New C_Cliente_TCP_UDP(New C_Cliente_TCP_UDP.cliNew With {.nomServidor = txtServer.Text, .portNum = CInt(txtPort.Text), .tipoCliente = enumTipoTcpUdp.TCP})
            Dim ret As New C_ret_TCP_UDP With {.strDato = cmd, .tipo = enumTipoTcpUdp.TCP}
            c.TCPSend(ret)
            Dim b() As Byte = Encoding.ASCII.GetBytes(ret.sRet)
            RS232.inBuf.Write(b, b.Length)
            lstCmds.Items.Add(cmd & " -> " & ret.sRet)
            lblStatus.Text = ""
        Catch ex As Exception
            dlg_Log.logfile(ex, "RemoteClient: " & cmd)
            lblStatus.Text = ex.Message
        End Try
    End Sub

    Private Sub RemoteClient_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Form1.bCli = False
        Form1.mi.cli = Nothing
        Form1.mi.tmr1Start()
    End Sub

End Class
