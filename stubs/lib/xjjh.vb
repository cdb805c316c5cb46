' Stand-in for the xjjh library: the serial link to the unit (xjjh.xjjh), its byte buffers
' (xjjh.miBuffer) and Windows' USB device enumeration (xjjh.USBClass).
' The port is a tty device opened through Mono.Posix: Mono 6.8's System.IO.Ports cannot open a
' pseudo-terminal on current kernels (its TIOCMGET call fails with ENOTTY).
Imports Mono.Unix
Imports Mono.Unix.Native

Namespace xjjh

    ''' <summary>
    ''' A byte queue. The program's first buffer is its receive buffer (RS232.inBuf), which Read
    ''' serves while no port is open.
    ''' </summary>
    Public Class miBuffer
        Private ReadOnly q As Queue(Of Byte)
        Friend Shared first As miBuffer

        Public Sub New(ByVal size As Integer)
            q = New Queue(Of Byte)(size)
            If first Is Nothing Then first = Me
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock q
                    Return q.Count
                End SyncLock
            End Get
        End Property

        Public Sub Write(ByVal b() As Byte, ByVal count As Integer)
            SyncLock q
                For i As Integer = 0 To count - 1
                    q.Enqueue(b(i))
                Next
            End SyncLock
        End Sub

        Public Function Read(ByVal b() As Byte, ByVal count As Integer) As Integer
            SyncLock q
                Dim n As Integer = Math.Min(count, q.Count)
                For i As Integer = 0 To n - 1
                    b(i) = q.Dequeue()
                Next
                Return n
            End SyncLock
        End Function
    End Class

    Public Class xjjh
        Private Const waitMs As Integer = 100
        Private port As UnixStream
        Private rx As miBuffer

        ''' <summary>Opens the tty device; throws when it cannot be opened.</summary>
        Public Function Open(ByVal name As String, ByVal inBuf As miBuffer, ByVal outBuf As miBuffer) As Boolean
            Dim fd As Integer = Syscall.open(Replace(name, "\\.\", ""), OpenFlags.O_RDWR Or OpenFlags.O_NOCTTY)
            UnixMarshal.ThrowExceptionForLastErrorIf(fd)
            port = New UnixStream(fd)
            rx = inBuf
            Return True
        End Function

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return port IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Waits up to waitMs for count bytes to be in the receive buffer, then takes up to count
        ''' of them; returns how many it took.
        ''' </summary>
        Public Function Read(ByVal buffer() As Byte, ByVal count As Integer) As Integer
            Dim buf As miBuffer = If(rx, miBuffer.first)
            Dim p As UnixStream = port
            Dim limit As Date = Now.AddMilliseconds(waitMs)
            Do While p IsNot Nothing AndAlso buf.Count < count
                Dim ms As Integer = CInt((limit - Now).TotalMilliseconds)
                If ms <= 0 Then Exit Do
                Dim fds() As Pollfd = {New Pollfd With {.fd = p.Handle, .events = PollEvents.POLLIN}}
                Dim r As Integer = Syscall.poll(fds, ms)
                ' A signal (the runtime's own, for its garbage collector) cuts the wait short.
                If r < 0 AndAlso Stdlib.GetLastError() = Errno.EINTR Then Continue Do
                If r <= 0 OrElse (fds(0).revents And PollEvents.POLLIN) = 0 Then Exit Do
                Dim b(255) As Byte
                Dim n As Integer = p.Read(b, 0, b.Length)
                If n <= 0 Then Exit Do
                buf.Write(b, n)
            Loop
            Return buf.Read(buffer, count)
        End Function

        Public Function Write(ByVal buffer() As Byte, ByVal count As Integer) As Integer
            If port Is Nothing Then Throw New InvalidOperationException("The port is closed.")
            port.Write(buffer, 0, count)
            Return count
        End Function

        Public Sub close()
            If port IsNot Nothing Then port.Close()
            port = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' The unit's port is named by the environment variable TINYCAT_PORT; the device is attached
    ''' while that path exists. Once registered, a timer on the form's thread watches it and raises
    ''' USBDeviceAttached and USBDeviceRemoved, as Windows' device-change messages would.
    ''' </summary>
    Public Class USBClass
        Public Class DeviceProperties
            Public COMPort As String
        End Class

        Public Class USBDeviceEventArgs
            Inherits EventArgs
        End Class

        Public Event USBDeviceAttached(ByVal sender As Object, ByVal e As USBDeviceEventArgs)
        Public Event USBDeviceRemoved(ByVal sender As Object, ByVal e As USBDeviceEventArgs)
        Private WithEvents watch As Timer
        Private present As Boolean

        Public Shared Function GetUSBDevice(ByVal VID As UInteger, ByVal PID As UInteger, ByRef DP As DeviceProperties, ByVal bGetCOMPort As Boolean) As Boolean
            If DP Is Nothing Then DP = New DeviceProperties
            DP.COMPort = Environment.GetEnvironmentVariable("TINYCAT_PORT")
            Return Not String.IsNullOrEmpty(DP.COMPort) AndAlso IO.File.Exists(DP.COMPort)
        End Function

        Public Sub RegisterForDeviceChange(ByVal register As Boolean, ByVal form As Form)
            present = GetUSBDevice(0, 0, Nothing, True)
            watch = New Timer With {.Interval = 500, .Enabled = register}
        End Sub

        Public Sub ProcessWindowsMessage(ByRef m As Message)
        End Sub

        Private Sub watch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles watch.Tick
            Dim now As Boolean = GetUSBDevice(0, 0, Nothing, True)
            If now = present Then Exit Sub
            present = now
            If now Then
                RaiseEvent USBDeviceAttached(Me, New USBDeviceEventArgs)
            Else
                RaiseEvent USBDeviceRemoved(Me, New USBDeviceEventArgs)
            End If
        End Sub
    End Class

End Namespace
