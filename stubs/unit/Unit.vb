' Stand-in for the preselector unit, a device on a USB serial link. It serves the unit's protocol
' on a pseudo-terminal that it has Debian's socat make, linked at the path given:
'     mono Unit.exe /tmp/tinycat/COM1
' The program opens that path (TINYCAT_PORT). The link exists while the stand-in runs: stopping
' it unplugs the unit, starting it again plugs it back. A line 1 on standard input switches PTT to
' transmit, a line 0 back to receive; a line spoil makes it store the next table load with its
' first byte wrong. Each command received is printed.
Module Unit
    Private band As Integer
    Private cap As Integer
    Private freq As Long
    Private ptt As Integer
    Private spoil As Boolean
    Private ReadOnly mem(65535) As Byte
    Private fromLink As Stream
    Private toLink As Stream

    Sub Main(ByVal args() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(args(0)))
        Dim si As New ProcessStartInfo("socat", "pty,rawer,link=" & args(0) & " -")
        si.UseShellExecute = False
        si.RedirectStandardInput = True
        si.RedirectStandardOutput = True
        Dim socat As Process = Process.Start(si)
        fromLink = socat.StandardOutput.BaseStream
        toLink = socat.StandardInput.BaseStream
        Dim t As New Threading.Thread(AddressOf serve)
        t.Start()
        Console.WriteLine("unit on " & args(0))
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Exit Do
            If Trim(line) = "1" OrElse Trim(line) = "0" Then
                ptt = CInt(Trim(line))
                Console.WriteLine("PTT" & ptt)
            ElseIf Trim(line) = "spoil" Then
                spoil = True
                Console.WriteLine("spoil")
            End If
        Loop
        t.Join()
    End Sub

    Private Sub send(ByVal ParamArray b() As Byte)
        toLink.Write(b, 0, b.Length)
        toLink.Flush()
    End Sub

    Private Sub send(ByVal s As String)
        send(Encoding.ASCII.GetBytes(s))
    End Sub

    Private Function readByte() As Integer
        Dim b As Integer = fromLink.ReadByte()
        If b < 0 Then Throw New EndOfStreamException()
        Return b
    End Function

    ''' <summary>Text commands end with ";".</summary>
    Private Sub serve()
        Dim cmd As New StringBuilder
        Try
            Do
                Dim c As Char = ChrW(readByte())
                If c <> ";"c Then
                    cmd.Append(c)
                    Continue Do
                End If
                Dim s As String = UCase(cmd.ToString)
                cmd.Clear()
                Console.WriteLine(s & ";")
                If s = "BN" Then
                    send("BN" & band & ";")
                ElseIf s = "CP" Then
                    send(String.Format("CP{0:000};", cap))
                ElseIf s = "FA" Then
                    send(String.Format("FA{0:00000000000};", freq))
                ElseIf s = "PTT" Then
                    send("PTT" & ptt & ";")
                ElseIf s = "BU" Then
                    band = Math.Min(band + 1, 5)
                ElseIf s = "BD" Then
                    band = Math.Max(band - 1, 0)
                ElseIf s = "PRG" Then
                    tables()
                ElseIf s.StartsWith("BN") Then
                    Integer.TryParse(s.Substring(2), band)
                ElseIf s.StartsWith("CP") Then
                    Integer.TryParse(s.Substring(2), cap)
                ElseIf s.StartsWith("FA") Then
                    Long.TryParse(s.Substring(2), freq)
                End If
            Loop
        Catch ex As EndOfStreamException
        End Try
    End Sub

    ''' <summary>
    ''' Table-writing mode, in bytes: 2,0,hi,lo sets an address (answer 2); 3,0,hi,lo loads the 64
    ''' data bytes that follow from there (answer 33); 1,0,hi,lo reads the two bytes stored there;
    ''' 12 ends the mode.
    ''' </summary>
    Private Sub tables()
        Do
            Dim c As Integer = readByte()
            If c = 12 Then
                Console.WriteLine("PRG end")
                Exit Sub
            End If
            readByte()
            Dim addr As Integer = readByte() * 256 + readByte()
            If c = 2 Then
                Console.WriteLine(String.Format("PRG address {0:X4}", addr))
                send(CByte(2))
            ElseIf c = 3 Then
                Dim data As New StringBuilder
                For i As Integer = 0 To 63
                    mem((addr + i) And &HFFFF) = CByte(readByte())
                    data.AppendFormat(" {0:X2}", mem((addr + i) And &HFFFF))
                Next
                Console.WriteLine(String.Format("PRG load {0:X4}:{1}", addr, data))
                If spoil Then mem(addr) = CByte(mem(addr) Xor 1) : spoil = False
                send(CByte(33))
            ElseIf c = 1 Then
                Console.WriteLine(String.Format("PRG read {0:X4}", addr))
                send(mem(addr), mem((addr + 1) And &HFFFF))
            End If
        Loop
    End Sub
End Module
