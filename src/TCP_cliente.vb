' Sends an ASCII string to a server given by host name over TCP or UDP, and returns the reply
' text. The constructor copies the port from cliNew into the TCP or UDP port field, according to
' the client type. TCPSend takes a C_ret_TCP_UDP whose strDato is the request; it fills in sRet,
' tcpcli and ex, and rethrows any failure after raising err and logging it. UDPSend returns a new
' C_ret_TCP_UDP, and its errors are stored in ex instead of being thrown.
Imports System.IO
Imports System.Net.Sockets
<System.Runtime.Remoting.Contexts.Synchronization()> _
Public Class C_Cliente_TCP_UDP
    ''' <summary>
    ''' Port 0 lets the system choose the local UDP port.
    ''' </summary>
    Const ANYPORT As Integer = 0
    ''' <summary>
    ''' These defaults stay in use unless the constructor replaces the port matching the client
    ''' type.
    ''' </summary>
    Public portCliTCP As Integer = 51001
    Dim portCliUDP As Integer = 51000
    Dim tipoCliente As enumTipoTcpUdp
    Public Event err(ByVal ex As Exception, ByVal sErr As String)
    Public Event dataIn(ByRef sData As String)
    Public Class cliNew
        Public portNum As Integer
        Public tipoCliente As enumTipoTcpUdp
        Public nomServidor As String
    End Class
    Public nomServidor As String
    Public mtxRemoteCli As New System.Threading.ManualResetEvent(False)
    Public Shared bHecho As Boolean = False
    Dim bConnOk As Boolean = False

    Public Sub New(ByVal clinew1 As cliNew)
        Me.tipoCliente = clinew1.tipoCliente
        nomServidor = clinew1.nomServidor

        If Me.tipoCliente = enumTipoTcpUdp.TCP Then
            Me.portCliTCP = clinew1.portNum
        Else
            Me.portCliUDP = clinew1.portNum
        End If
    End Sub

    ''' <summary>
    ''' Sets the shared flag, which TCPSend clears again at its start.
    ''' </summary>
    Public Sub TCPstop()
        Try
            C_Cliente_TCP_UDP.bHecho = True

        Catch ex As Exception
        End Try
    End Sub

    ' ret.strDato is the input, ret.sRet the output.
    Public Sub TCPSend(ByRef ret As C_ret_TCP_UDP)
        Try
            bHecho = False
            ' Spaces are removed from the host name before the DNS lookup.
            nomServidor = Replace(nomServidor, " ", "")

            Dim hostserver As System.Net.IPHostEntry = System.Net.Dns.GetHostByName(nomServidor)
            Dim timestartConeccompl As TimeSpan = New TimeSpan(Now.Ticks)
            ' Starts near zero and is recomputed only after a read that returns no bytes.
            Dim timeTrans As TimeSpan = New TimeSpan(Now.Ticks - timestartConeccompl.Ticks)
            Dim client As New System.Net.Sockets.TcpClient
            Try
                ' Kept in ret so the error handler can close the client.
                ret.tcpcli = client

                ' The connection uses the first (IPv4) address of the resolved host entry.
                Dim serverAdd As System.Net.IPAddress = hostserver.AddressList(0)
                Dim ar As IAsyncResult
                ar = client.BeginConnect(serverAdd, portCliTCP, Nothing, Nothing)
                Dim wh As System.Threading.WaitHandle = ar.AsyncWaitHandle
                ' Waits 1500 ms for the connection. On timeout only ret.ex is set; if the client
                ' is still unconnected, GetStream then throws and the outer handler reports it.
                If wh.WaitOne(1500) = False Then
                    ret.ex = New Exception("Couldn't connect to host.")
                End If
            Catch ex As Exception
                Throw ex
            End Try
            Dim stream As NetworkStream = client.GetStream
            ' A read waits at most one second, the limit of the loop below, for a server that never answers.
            stream.ReadTimeout = 1000


            If stream.CanWrite Then
                Dim sendBytes As [Byte]() = System.Text.Encoding.ASCII.GetBytes(ret.strDato)
                stream.Write(sendBytes, 0, sendBytes.Length)
                stream.Flush()
            End If
            ' Only the bytes from the first read that returns data are kept, because that read
            ' ends the loop.
            Dim bytes(511) As [Byte]

            'Read can return anything from 0 to numBytesToRead.

            While stream.CanRead AndAlso timeTrans.TotalSeconds < 1
                ' Blocks up to ReadTimeout. A timeout throws, which ends in the outer handler and
                ' a rethrow.
                Dim bytesRead As Integer = stream.Read(bytes, 0, bytes.Length)


                If bytesRead <> 0 Then
                    ' Translate data bytes to a ASCII ret.sRet.
                    ret.sRet &= System.Text.Encoding.ASCII.GetString(bytes, 0, bytesRead)
                    ' sRet is passed ByRef, so handlers can change the text the caller receives.
                    RaiseEvent dataIn(ret.sRet)
                    Exit While
                Else
                    timeTrans = New TimeSpan(Now.Ticks - timestartConeccompl.Ticks)
                    If timeTrans.TotalSeconds >= 1 Then Exit While
                End If
            End While
            ' Waits up to 100 ms for unsent data before closing.
            stream.Close(100)
        Catch ex As Exception
            RaiseEvent err(ex, "")
            ' This longer message is only logged: ret.ex is then replaced by the original
            ' exception, and the rethrown exception carries only its message.
            ret.ex = New Exception("Couldn't connect to host." & vbCrLf & ex.ToString)
            dlg_Log.logfile(ret.ex, "")
            ret.ex = ex
            If ret.tcpcli IsNot Nothing Then ret.tcpcli.Close()
            Throw New Exception(ret.ex.Message)
        Finally
        End Try
    End Sub


    Public Sub connectionCallBack(ByVal ar As IAsyncResult)
        Try
        Catch ex As Exception
            RaiseEvent err(ex, "")
            Throw ex
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Uses the nomServidor argument, not the field, and sends to portCliUDP.
    ''' </summary>
    Public Function UDPSend(ByVal nomServidor As String, ByVal strDato As String) As C_ret_TCP_UDP
        Dim ret As New C_ret_TCP_UDP
        Dim udpCli As UdpClient = Nothing

        Try

            Dim LocalIpAddress As String
            LocalIpAddress = System.Net.Dns.Resolve(System.Net.Dns.GetHostName).AddressList(0).ToString
            udpCli = New UdpClient(ANYPORT)

            Dim sendBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(strDato)


            Dim Server As System.Net.IPHostEntry = System.Net.Dns.GetHostByName(nomServidor)
            Dim serverEndPoint As System.Net.IPEndPoint = New System.Net.IPEndPoint(Server.AddressList(0), portCliUDP)
            udpCli.Send(sendBytes, sendBytes.Length, serverEndPoint)     'Send the message

            ' Waits one second for the reply, as TCPSend does.
            udpCli.Client.ReceiveTimeout = 1000
            ' Waits up to 1000 ms for a datagram. A timeout throws, leaving sRet "" and the error
            ' in ret.ex.
            Dim myReadBuffer() As Byte = udpCli.Receive(serverEndPoint)

            ret.sRet = System.Text.Encoding.ASCII.GetString(myReadBuffer)
            Trace.WriteLine(String.Format("UDP: {0} bytes recibidos", myReadBuffer.Length))
            udpCli.Close()

        Catch ex As Exception
            RaiseEvent err(ex, "")
            ret.ex = ex
            If udpCli IsNot Nothing Then udpCli.Close()
        End Try
        Return ret
    End Function

End Class

''' <summary>
''' Carries one exchange between caller and client: strDato in, sRet and ex out, plus the TcpClient
''' used.
''' </summary>
Public Class C_ret_TCP_UDP
    Public sRet As String = "" 'output
    Public strDato As String = "" 'input
    Public bEndConnectar As Boolean = False
    Public ex As Exception = Nothing
    Public tipo As enumTipoTcpUdp
    Public tcpcli As System.Net.Sockets.TcpClient
End Class
