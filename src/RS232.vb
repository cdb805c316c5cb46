' Wraps one serial port object, xj, with 128-byte input and output buffers, all shared by every
' RS232 instance. Open gets a port name, either passed in or found through a USB lookup using
' Form1's VID and PID. Read and both Write overloads then use that port. The shared bErr latch
' gates all three calls. When a call throws, it latches bErr and calls Form1.desconectarDummy2,
' and from then on each call returns 0 without touching the port. close stops frm1.Timer1 and then
' closes the port.
Imports Microsoft.VisualBasic
Imports System
Imports System.Threading
Imports System.Runtime.InteropServices

<System.Runtime.Remoting.Contexts.Synchronization()> _
Public Class RS232
    ''' <summary>
    ''' Backing field for bErr. Because it is Public, code can set or clear it directly, which
    ''' bypasses the logging in the property.
    ''' </summary>
    Public Shared bErr1 As Boolean = False
    ''' <summary>
    ''' Shared error latch: once True, Read and both Write overloads skip the port. n only
    ''' tags the log line with the call site, and only setting True is logged.
    ''' </summary>
    Public Shared Property bErr(Optional ByVal n As Integer = -1) As Boolean
        Get
            bErr = bErr1
        End Get
        Set(ByVal Value As Boolean)
            bErr1 = Value
            If Value = True Then dlg_Log.logfile(Nothing, "bErr=" & Value.ToString + " n=" & n.ToString)
        End Set
    End Property
    ''' <summary>
    ''' These are Shared, so two RS232 instances drive the same port and buffers.
    ''' </summary>
    Public Shared xj As New xjjh.xjjh
    Public Shared inBuf As New xjjh.miBuffer(128)
    Public Shared outBuf As New xjjh.miBuffer(128)

    Private nom As String
    Private frm1 As Form1
    Sub New(ByVal frm1 As Form1)
        Me.frm1 = frm1
    End Sub

    ''' <summary>
    ''' Returns False when no names were given and the USB lookup finds no device. Returns True at
    ''' once if the shared port is already open.
    ''' </summary>
    Function Open(Optional ByVal noms() As String = Nothing) As Boolean
        Dim i, t As Integer
        Dim ll() As String
        ll = noms
        If noms Is Nothing Then
            ' Obtain information about the USB device.
            If xjjh.USBClass.GetUSBDevice(frm1.VID, frm1.PID, frm1.DP, True) Then
                ll = {frm1.DP.COMPort}
            End If
        End If
        If ll Is Nothing Then Return False
        If xj.IsOpen Then Return True
        ' The outer loop runs once. Each name is tried one time, and the 10 ms sleep only runs
        ' after every name has failed.
        For t = 1 To 1
            For i = 0 To ll.Length - 1
                Try
                    If Not xj.IsOpen Then
                        ' The \\.\ prefix opens the port through the Win32 device namespace, for
                        ' example COM12 becomes \\.\COM12.
                        If xj.Open("\\.\" & ll(i), inBuf, outBuf) Then
                            Return True
                        End If
                    Else
                        Return True
                    End If
                Catch ex As Exception : dlg_Log.logfile(ex, "") : Continue For
                End Try
            Next i
            Thread.Sleep(10) : Continue For
        Next t
        Return False
    End Function

    ''' <summary>
    ''' Returns 1 when xj.Read reports any bytes and 0 otherwise, not a byte count. When bIsPTT is
    ''' True, an empty read or an exception just yields 0, without latching bErr or disconnecting.
    ''' </summary>
    Public Function Read(ByRef b() As Byte, Optional ByVal bIsPTT As Boolean = False) As Integer
        Dim i As Integer = 0
        Dim gch As GCHandle
        Try
            If bErr Then
                Exit Try
            End If
            ' String literals are interned, so every caller locks on the same object.
            SyncLock "rd"
                ' Pins b so its address stays fixed while xj.Read fills it.
                gch = GCHandle.Alloc(b, GCHandleType.Pinned)
                i = xj.Read(b, b.Length)
                gch.Free()
                If i = 0 Then
                Else
                    i = 1
                End If
            End SyncLock
            If Not bIsPTT Then
                If i = 0 Then
                    Form1.desconectarDummy2()
                End If
            End If
        Catch ex As Exception
            ' The IsAllocated check keeps the handle from being freed twice if the exception came
            ' after the Free above.
            If gch.IsAllocated Then gch.Free()
            If Not bIsPTT Then
                bErr(4) = True
                Form1.desconectarDummy2()
                dlg_Log.logfile(ex, "")
            Else
                i = 0
            End If
        End Try
        Return i
    End Function

    ''' <summary>
    ''' Returns xj.Write's result, or 0 when bErr is latched or the write throws. A throw latches
    ''' bErr with tag 5 and also sets Form1.bStopPaso_x_1.
    ''' </summary>
    Function Write(ByVal b() As Byte) As Integer
        Write = 0
        Try
            Try
                SyncLock "Write232b2"
                    ' Exit Try leaves both the lock and the Try, so Write stays 0.
                    If bErr Then Exit Try

                    Write = xj.Write(b, b.Length)
                End SyncLock
            Catch ex As Exception
                bErr(5) = True
                Form1.bStopPaso_x_1 = True
                Form1.desconectarDummy2()
                dlg_Log.logfile(ex, "")
            End Try
        Finally : End Try
    End Function
    ''' <summary>
    ''' Returns 1 once the byte is handed to xj and 0 otherwise. A closed port causes a disconnect
    ''' without latching bErr.
    ''' </summary>
    Function Write(ByVal b As Byte) As Integer
        Write = 0
        Try
            SyncLock "Write232byte"
                Try
                    If bErr Then Exit Try

                    If xj.IsOpen Then
                        xj.Write(New Byte() {b}, 1)
                        Write = 1
                    Else
                        Form1.desconectarDummy2()
                    End If
                Catch ex1 As Exception
                    ' An error raised while writing is caught here, inside the lock. It only stops
                    ' the timer and logs, so bErr is not latched.
                    frm1.Timer1.Stop()
                    dlg_Log.logfile(ex1, "")
                End Try
            End SyncLock
        Catch ex As Exception
            bErr(6) = True
            Form1.bStopPaso_x_1 = True
            Form1.desconectarDummy2()
            dlg_Log.logfile(ex, "")
        Finally
            Try
            Catch ex2 As Exception : End Try
        End Try
    End Function


    ''' <summary>
    ''' Stops frm1.Timer1 and closes the port, also after an error latched bErr.
    ''' </summary>
    Public Sub close()
        If xj Is Nothing Then Exit Sub
        Try
            frm1.Timer1.Stop()
            SyncLock "serialPortClose"
                xj.close()
            End SyncLock
        Catch ex As Exception
            bErr(9) = True
        Finally : End Try
    End Sub

    ''' <summary>
    ''' SetLastError makes Win32 failures readable through Marshal.GetLastWin32Error. The SafeHandle
    ''' result closes the handle when it is disposed.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateFile", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function CreateFile(
    ByVal lpFileName As String,
    ByVal dwDesiredAccess As Integer,
    ByVal dwShareMode As Integer,
    ByVal securityAttrs As IntPtr,
    ByVal dwCreationDisposition As Integer,
    ByVal dwFlagsAndAttributes As Integer,
    ByVal hTemplateFile As IntPtr) As SafeHandle
    End Function

    ' Disable 64-bit WOW redirection.
    <DllImport("kernel32.dll", EntryPoint:="Wow64DisableWow64FsRedirection")>
    Public Shared Function DisableWow64Redirection(
    ByRef output As IntPtr) As Boolean
    End Function

    ' Revert 64-bit WOW redirection to the original value.
    <DllImport("kernel32.dll", EntryPoint:="Wow64RevertWow64FsRedirection")>
    Public Shared Function RevertWow64Redirection(
    ByVal handle As IntPtr) As Boolean
    End Function

End Class
