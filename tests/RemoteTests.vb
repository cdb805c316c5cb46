Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>Remote control over TCP, on loopback.</summary>
<Collection("program")>
Public Class RemoteTests

    Public Sub New()
        App.Ensure()
    End Sub

    Private Shared Function Send(ByVal cmd As String, Optional ByVal host As String = "127.0.0.1", Optional ByVal port As Integer = 51001) As String
        Dim c As New C_Cliente_TCP_UDP(New C_Cliente_TCP_UDP.cliNew With {.nomServidor = host, .portNum = port, .tipoCliente = enumTipoTcpUdp.TCP})
        Dim r As New C_ret_TCP_UDP With {.strDato = cmd}
        c.TCPSend(r)
        Return r.sRet
    End Function

    ''' <summary>
    ''' Listeners bind port 0 so the system picks a free port; PortOf reads back which one it
    ''' picked.
    ''' </summary>
    Private Shared Function PortOf(ByVal l As TcpListener) As Integer
        Return CType(l.LocalEndpoint, IPEndPoint).Port
    End Function

    ''' <summary>UDPSend to a peer on loopback, played here.</summary>
    Private Shared Function SendUdp(ByVal peer As UdpClient) As Task(Of C_ret_TCP_UDP)
        ' The client is aimed at the peer's port. UDPSend runs on the thread pool so the test can
        ' receive on peer and answer while the send waits.
        Dim c As New C_Cliente_TCP_UDP(New C_Cliente_TCP_UDP.cliNew With {.portNum = CType(peer.Client.LocalEndPoint, IPEndPoint).Port, .tipoCliente = enumTipoTcpUdp.UDP})
        Return Task.Run(Function() c.UDPSend("127.0.0.1", "CP;"))
    End Function

    <Fact>
    Public Sub ServerHasItsUnitCarryOutRemoteCommandsAndAnswers()
        ' Clicking mnServer through the shared handler starts the server. The Finally closes it
        ' even if an assertion fails, after which bSrv must be False and Timer1 enabled.
        App.Run("ToolStripMenuItem_Click", App.Field(Of ToolStripMenuItem)("mnServer"), EventArgs.Empty)
        Try
            Assert.True(Form1.bSrv)
            ' A setting gets an empty reply and a query gets the value back. Both commands must
            ' reach the unit in order and be listed as two items in lstCmds.
            Assert.Equal("", Send("CP120;"))
            Assert.Equal("CP120;", Send("CP;"))
            Assert.Equal({"CP120;", "CP;"}, App.Received())
            Assert.Equal(2, App.UI(Function() CType(Form.srv.Controls("lstCmds"), ListBox).Items.Count))
        Finally
            App.UI(Sub() Form.srv.Close())
        End Try
        Assert.False(Form1.bSrv)
        Assert.True(App.UI(Function() App.Field(Of Timer)("Timer1").Enabled))
    End Sub

    <Fact>
    Public Sub ClientHandsCommandsToTheServerAndItsRepliesToCat()
        ' The other program's server, played here: it answers CP; with its unit's reply.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim got As New List(Of String)
        ' The played server accepts exactly two connections, one per command, and reads up to 64
        ' bytes from each. It records the text, answers only CP; (with CP123;), and closes the
        ' connection.
        Dim server As Task = Task.Run(Sub()
                                          For i As Integer = 1 To 2
                                              Using c As TcpClient = listener.AcceptTcpClient(), s As NetworkStream = c.GetStream()
                                                  Dim b(63) As Byte
                                                  Dim cmd As String = Encoding.ASCII.GetString(b, 0, s.Read(b, 0, b.Length))
                                                  got.Add(cmd)
                                                  Dim r() As Byte = Encoding.ASCII.GetBytes(If(cmd = "CP;", "CP123;", ""))
                                                  s.Write(r, 0, r.Length)
                                              End Using
                                          Next
                                      End Sub)
        App.Run("ToolStripMenuItem_Click", App.Field(Of ToolStripMenuItem)("mnClient"), EventArgs.Empty)
        Try
            Assert.True(Form1.bCli)
            ' The client's port box must point at the listener before any command is sent.
            App.UI(Sub() Form.cli.Controls("txtPort").Text = PortOf(listener).ToString())
            App.UI(Sub() Form.state.cat1.BN(2))
            ' With the client on, the answer comes from the played server, not the local unit:
            ' Received stays empty and got holds BN2; then CP;.
            Assert.Equal("CP123;", App.UI(Function() Form.state.cat1.CP()))
            ' Waiting at most 5 s for both connections keeps a lost command from hanging the test.
            Assert.True(server.Wait(5000))
            Assert.Equal({"BN2;", "CP;"}, got)
            Assert.Empty(App.Received())

            ' No server: an error shown in the window, not a hang.
            listener.Stop()
            ' Once the listener has stopped, BN(3) must return within 5 s and leave error text in
            ' lblStatus.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            App.UI(Sub() Form.state.cat1.BN(3))
            Assert.InRange(sw.ElapsedMilliseconds, 0, 5000)
            Assert.NotEqual("", App.UI(Function() Form.cli.Controls("lblStatus").Text))
        Finally
            ' Closing the client window must clear bCli and set Form.cli to Nothing.
            App.UI(Sub() Form.cli.Close())
        End Try
        Assert.False(Form1.bCli)
        Assert.Null(Form.cli)
    End Sub

    <Fact>
    Public Sub ClientReachesAServerGivenByName()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' A single accept is enough: the reply is written whatever was read, so the test only
        ' checks that localhost resolves to the loopback listener.
        Task.Run(Sub()
                     Using c As TcpClient = listener.AcceptTcpClient(), s As NetworkStream = c.GetStream()
                         Dim b(63) As Byte
                         s.Read(b, 0, b.Length)
                         s.Write(Encoding.ASCII.GetBytes("CP123;"), 0, 6)
                     End Using
                 End Sub)
        Try
            Assert.Equal("CP123;", Send("CP;", "localhost", PortOf(listener)))
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ClientGivesUpOnAServerThatNeverAnswers()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' The connection is accepted and held open by the Using but never answered. Task.Wait
        ' throws AggregateException when the task faults within 5 s; a send still waiting after 5
        ' s returns False instead, which fails the assertion.
        Dim sending As Task = Task.Run(Function() Send("CP;", "127.0.0.1", PortOf(listener)))
        Using c As TcpClient = listener.AcceptTcpClient()
            ' An error within a few seconds, not a hang.
            Assert.Throws(Of AggregateException)(Sub() sending.Wait(5000))
        End Using
        ' The listener stops only after the accepted connection is disposed.
        listener.Stop()
    End Sub

    <Fact>
    Public Sub UdpSendGoesToTheServerAndReturnsItsReply()
        Using peer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' The receive timeout keeps peer.Receive from blocking forever if the client never
            ' sends.
            peer.Client.ReceiveTimeout = 5000
            Dim sending As Task(Of C_ret_TCP_UDP) = SendUdp(peer)
            Dim from As IPEndPoint = Nothing
            ' from takes the sender's endpoint, so the reply goes back to the client's own port.
            Assert.Equal("CP;", Encoding.ASCII.GetString(peer.Receive(from)))
            peer.Send(Encoding.ASCII.GetBytes("CP123;"), 6, from)
            Assert.Equal("CP123;", sending.Result.sRet)
        End Using
    End Sub

    <Fact>
    Public Sub UdpSendGivesUpWhenNoReplyComes()
        Using peer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim sending As Task(Of C_ret_TCP_UDP) = SendUdp(peer)
            ' No one answers on peer, so UDPSend must finish within 5 s and report the failure in
            ' ex rather than throw.
            Assert.True(sending.Wait(5000))
            Assert.NotNull(sending.Result.ex)
        End Using
    End Sub
End Class
