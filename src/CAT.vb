' Builds short semicolon-terminated text commands, sends them either through a client object when
' Form1.bCli is set or as ASCII bytes through xj, and reads the replies back. Each command method
' stores its text in the sCmd field and calls sendCmd, then the empty sendCmdEnd; query forms wait
' and then call getCmd. sendCmd may skip a send: omitCmd skips one, and a repeat of the last
' command is skipped when the band matches. autoCat works as a lock so a write and its reads never
' overlap, and sendCmd drains pending input before writing. getCmd accumulates reply fields in a
' static buffer, and its PTT mode updates bPTTactive.
Imports Tiny_CAT.RS232
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO.Ports
Imports System.Text


Public Class CAT
    Dim rs As RS232
    Dim sCmd As String
    Dim frm As Form1
    ''' <summary>
    ''' Shared by every instance: the last command text that passed the repeat check, stored without
    ''' its ";". sendCmd compares it to decide whether to skip a send.
    ''' </summary>
    Shared ultCmd As String
    Dim cmdEnCurso As String
    ''' <summary>
    ''' Set True by sendCmd when it skips a repeated command. Cleared again before each real send.
    ''' </summary>
    Shared bUltCmdIgual As Boolean = False
    ''' <summary>
    ''' When False, the next sendCmd sends without the repeat check, records the current band and
    ''' sets this back to True. The flag therefore bypasses the check for one send only.
    ''' </summary>
    Public Shared verifyLastCmd As Boolean = True
    ''' <summary>
    ''' One-shot flag: the next sendCmd returns False without sending anything and clears it.
    ''' </summary>
    Public Shared omitCmd As Boolean = False
    ''' <summary>
    ''' Updated only by getCmd in PTT mode, when the last reply field is PTT1 or PTT0.
    ''' </summary>
    Public Shared bPTTactive As Boolean = False
    ''' <summary>
    ''' Created signalled, so the first WaitOne passes. WaitOne takes the lock and Set releases it.
    ''' </summary>
    Dim autoCat As New AutoResetEvent(True)
    Public Sub New(ByVal rs As RS232, frm As Form1)
        Me.rs = rs
        Me.frm = frm
        ' A value no real command uses, so the first command is never taken for a repeat.
        ultCmd = "zzz"
    End Sub

    'returns result as parameter
    Public Sub sendStringCmd(ByRef CATcmd As String, Optional bNoMsg As Boolean = False)
        Try
            ' The position in this array selects the method in both Select Case blocks below, so
            ' the order must match the Case numbers.
            Dim sCmds() As String = {"FA", "CP", "RA", "PA", "BN", "AN"}
            Dim a As Integer
            Dim sCmd As String
            ' Empty or one-character input is ignored, and CATcmd is returned unchanged.
            If Len(CATcmd) > 1 Then
                ' Mid with only a start position returns the last character. "fa" becomes "FA;"
                ' after the UCase below.
                If Mid(CATcmd, Len(CATcmd)) <> ";" Then
                    CATcmd += ";"
                End If
                CATcmd = UCase(CATcmd)

                ' This local sCmd hides the field of the same name. For "FA7074000;" it is
                ' "FA7074000", and its first two letters find index 0.
                sCmd = Mid(CATcmd, 1, Len(CATcmd) - 1)
                a = Array.IndexOf(sCmds, Mid(sCmd, 1, 2))
                ' A total length of 3 means a bare two-letter code plus ";", which is read as a
                ' query. For example, "cp" becomes "CP;" and calls CP().
                If (a > -1) AndAlso Len(CATcmd) = 3 Then
                    'commands without parameter (getting values)
                    Dim res As String = ""
                    Select Case a
                        Case 0
                            res = FA()
                        Case 1
                            res = CP()
                        Case 2
                            res = RA()
                        Case 3
                            res = PA()
                        Case 4
                            res = BN()
                        Case 5
                            res = AN()
                    End Select
                    ' CATcmd is ByRef, so the caller's string is replaced by the reply.
                    CATcmd = res 'res returned to caller
                    If Not bNoMsg Then MsgBox("Response: " + res, MsgBoxStyle.Information, "CAT command")
                ElseIf (a > -1) Then 'setting values
                    Dim val As Integer = 0
                    ' The text after the two letters must parse as an Integer, otherwise nothing
                    ' is sent. "BN5;" gives val 5 and calls BN(5). A value beyond the Integer
                    ' range fails TryParse.
                    If Len(sCmd) > 2 AndAlso Integer.TryParse(Mid(sCmd, 3), val) Then
                        Select Case a
                            Case 0
                                FA(val)
                            Case 1
                                CP(val)
                            Case 2
                                RA(val)
                            Case 3
                                PA(val)
                            Case 4
                                BN(val)
                            Case 5
                                AN(val)
                        End Select
                    End If
                Else
                    ' BU and BD match only with no trailing characters, so "BU1;" does nothing.
                    Dim sCmds3() As String = {"BU", "BD"}
                    a = Array.IndexOf(sCmds3, sCmd)
                    If a = 0 Then
                        Me.BU()
                    ElseIf a = 1 Then
                        Me.BD()
                    End If

                End If
            End If


        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' PRG, RPG, BU, BD and XJ0 send a fixed command and read nothing back. They act only when
    ''' Form1.bIsConnected is set; client mode alone is not enough here.
    ''' </summary>
    Public Sub PRG()
        If Form1.bIsConnected = False Then Exit Sub
        sCmd = "PRG"
        Me.sendCmd()
        Me.sendCmdEnd()
    End Sub

    Public Sub RPG()
        If Form1.bIsConnected = False Then Exit Sub
        sCmd = "RPG"
        Me.sendCmd()
        Me.sendCmdEnd()
    End Sub

    Public Sub BU()
        If Form1.bIsConnected = False Then Exit Sub
        sCmd = "BU"
        Me.sendCmd()
        Me.sendCmdEnd()
    End Sub
    Public Sub BD()
        If Form1.bIsConnected = False Then Exit Sub
        sCmd = "BD"
        Me.sendCmd()
        Me.sendCmdEnd()
    End Sub

    Public Sub XJ0()
        If Form1.bIsConnected = False Then Exit Sub
        sCmd = "XJ0"
        Me.sendCmd()
        Me.sendCmdEnd()
    End Sub

    ''' <summary>
    ''' Clears verifyLastCmd so "xr" goes out even if it was the previous command. The reply is then
    ''' read in PTT mode, which returns the last field and may update bPTTactive.
    ''' </summary>
    Public Function xrj(Optional ByVal numPTT As Integer = -1) As String
        sCmd = "xr"
        If Form1.bIsConnected = False AndAlso Form1.bCli = False Then Return ""
        verifyLastCmd = False
        Me.sendCmd()
        Me.sendCmdEnd()

        Dim res As String = getCmd(True)
        Return res
    End Function
    Public Function I2CAddress(Optional sNewI2CAddr As String = " ") As String
        Dim res As String = ""
        Try
            If Form1.bIsConnected = False AndAlso Form1.bCli = False Then Return ""
            sCmd = "I2C"
            ' Len is used as a Boolean, so an empty string fails the test and the index is never
            ' touched. An argument whose first character sorts above "0" is appended as a new
            ' address. The default single space does not pass, so the call becomes a query.
            If Len(sNewI2CAddr) AndAlso (sNewI2CAddr(0) > "0") Then
                sCmd += sNewI2CAddr
            End If
            Me.sendCmd()
            Me.sendCmdEnd()
            If Len(sNewI2CAddr) AndAlso (sNewI2CAddr(0) > "0") Then
                Return res
            Else
                ' A query waits 250 ms so the reply has time to arrive before getCmd reads it.
                System.Threading.Thread.Sleep(250)
                res = getCmd()
            End If
        Catch ex As Exception
        End Try
        Return res
    End Function
    ''' <summary>
    ''' "PTT" is never skipped as a repeat, because sendCmd checks it before comparing with ultCmd.
    ''' sendCmd returns False when omitCmd was set, when a client object exists, or when the write
    ''' failed. In those cases the non-PTT getCmd call empties the accumulated reply buffer, and ""
    ''' is returned.
    ''' </summary>
    Public Function PTT() As String
        If Form1.bIsConnected = False AndAlso Form1.bCli = False Then Return ""
        sCmd = "PTT"
        Dim cmdRes As String


        Dim resCmd As Boolean = Me.sendCmd()
        If resCmd = False Then
            getCmd()
            Return ""
        Else
            Dim reply As String = ""
            cmdRes = ""
            ' The loop body runs once, so exactly one PTT-mode read is made.
            For i = 0 To 0
                reply = getCmd(True)
                If reply = "" Then Exit For
                cmdRes = reply
            Next

        End If

        Return cmdRes
    End Function

    ' *****************************************************************
    ' **
    ' ** AN
    ' ** Function not used.
    ' **
    ' *****************************************************************
    Public Function AN(Optional ByVal Ant_1_or_2 As Integer = -1) As String
        Return ""
    End Function

    ' *****************************************************************
    ' **
    ' ** CS
    ' **
    ' *****************************************************************
    Public Function CS(Optional ByVal newStepValue As Integer = -1) As String
        Return ""
    End Function

    ' *****************************************************************
    ' **
    ' ** Cap
    ' ** The capacity is sent as a number of 3 digits.
    ' ** CP150 > 150pF
    ' *****************************************************************
    Public Function CP(Optional ByVal newCapacityValue As Integer = -1) As String
        If Form1.bIsConnected = False AndAlso Form1.bCli = False Then Return ""
        Dim sCmdResp As String = ""
        sCmd = "CP"

        ' "{0:000}" pads to at least three digits: 150 gives "CP150" and 5 gives "CP005".
        If newCapacityValue > -1 Then
            sCmd += String.Format("{0:000}", newCapacityValue)
        End If
        Me.sendCmd()
        Me.sendCmdEnd()
        Dim bBadReply As Boolean
        sCmdResp = ""


        ' A set command returns at once and reads no reply.
        If newCapacityValue > -1 Then Return ""

        ' Four 50 ms sleeps, about 200 ms in all, before reading the reply.
        For i = 0 To 3
            System.Threading.Thread.Sleep(50)
        Next
        sCmdResp = Me.getCmd()
        bBadReply = False
        ' A reply not starting with "CP" raises the error box but is still returned to the caller.
        If Left(sCmdResp, 2) <> "CP" Then
            bBadReply = True

        End If
        If bBadReply Then
            MsgBox("Error. Received message for capacity=" & sCmdResp)
        End If
        Return sCmdResp
    End Function

    ' *****************************************************************
    ' **
    ' ** Band
    ' **
    ' *****************************************************************
    Public Function BN(Optional ByVal newBand As Integer = -1) As String
        If Form1.bIsConnected = False AndAlso Form1.bCli = False Then Return ""

        sCmd = "BN"

        If newBand > -1 Then
            ' The band number is appended without padding: 12 gives "BN12".
            sCmd += newBand.ToString
        End If

        Me.sendCmd()
        Me.sendCmdEnd()

        If newBand > -1 Then Return "" 'it is not necessary to read anything.

        For i = 0 To 3
            System.Threading.Thread.Sleep(50)
        Next
        Dim res As String = getCmd()
        Return res

    End Function

    ' *****************************************************************
    ' **
    ' ** Self explained.
    ' **
    ' *****************************************************************
    Public Sub FR(ByVal fr As Integer)
        If Form1.bIsConnected = False AndAlso Form1.bCli = False Then Exit Sub
        ' The frequency is padded to 11 digits: 7074000 gives "FA00007074000". The getCmd call
        ' below reads and discards the reply.
        sCmd = String.Format("FA{0:00000000000}", fr)
        Me.sendCmd()
        Me.sendCmdEnd()

        getCmd()
    End Sub



    Public Function FA(Optional ByVal fr As Double = -1) As String
        If Form1.bIsConnected = False AndAlso Form1.bCli = False Then Return ""

        sCmd = "FA"

        If fr > -1 Then
            ' The Double is formatted with no decimal places, so 7074000.6 is sent as
            ' "00007074001".
            sCmd += String.Format("{0:00000000000}", fr)
        End If

        Me.sendCmd()
        Me.sendCmdEnd()

        If fr > -1 Then Return "" 'it is not necessary to read anything.

        For i = 0 To 3
            System.Threading.Thread.Sleep(50)
        Next
        Dim sCmdResp As String = getCmd()
        Dim bBadReply As Boolean = False
        ' Only a reply that does not start with "FA" raises the error box. The parse result leaves
        ' bBadReply False.
        If Left(sCmdResp, 2) = "FA" Then
            ' Takes the 11 characters after "FA", matching the 11-digit width used when sending.
            If Integer.TryParse(Mid(sCmdResp, 3, 11), fr) = False Then
                bBadReply = False
            End If
        Else
            bBadReply = True
        End If
        If bBadReply Then
            MsgBox("Error. Received message for Frequency (FA)=" & sCmdResp)
        End If

        Return sCmdResp
    End Function

    ' *****************************************************************
    ' **
    ' ** Preamp
    ' ** Format PAX where x = [0-1]
    ' ** PA0 Preamp off.
    ' ** PA1 Preamp on.
    ' **
    ' *****************************************************************
    Public Function PA(Optional ByVal OFF_ON As Integer = -1) As String
        Return ""
    End Function

    ' *****************************************************************
    ' **
    ' ** Attenuation
    ' ** 3 digits in dB.
    ' ** RA000 > 0dB (Off)
    ' ** RA018 > 18dB
    ' **
    ' *****************************************************************
    Public Function RA(Optional ByVal att As Integer = -1) As String
        Return ""
    End Function


    ''' <summary>
    ''' Runs in this order: the omitCmd check, the repeat check, taking the lock, appending ";",
    ''' then either the client path or draining input and writing. curBand is Static and changes
    ''' only on a forced send (verifyLastCmd False). Until the first forced send it stays -1.
    ''' </summary>
    Public Function sendCmd() As Boolean
        Static curBand As Integer = -1
        Dim bRes As Boolean = True
        ' Exit Function leaves the Boolean result at its default, so a skipped send returns False.
        If omitCmd Then
            omitCmd = False
            Exit Function
        End If
        Dim bIsPTT As Boolean = False
        If LCase(sCmd) = "ptt" Then
            bIsPTT = True
        End If

        If verifyLastCmd Then
            If LCase(sCmd) = "ptt" Then
                If frm.cli Is Nothing = False Then
                    Exit Function
                End If
            ElseIf ultCmd = sCmd AndAlso Form1.state IsNot Nothing AndAlso curBand = Form1.state.cur_iBand Then
                bUltCmdIgual = True
                Exit Function
            Else
                ultCmd = sCmd
            End If
        Else
            ultCmd = sCmd
            curBand = If(Form1.state Is Nothing, -1, Form1.state.cur_iBand)
            verifyLastCmd = True
        End If

        Try
            ' From here on the Finally block releases the lock on every exit path.
            autoCat.WaitOne()

            If Len(sCmd) > 0 AndAlso sCmd(Len(sCmd) - 1) <> ";" Then
                sCmd += ";"
            End If

            'checks and clears: don't send the same command
            bUltCmdIgual = False
            ' In client mode the text goes to frm.cli and the method leaves with True; no bytes
            ' are written here.
            If Form1.bCli Then
                If frm.cli IsNot Nothing Then
                    Try
                        frm.cli.sendCmd(sCmd)
                    Catch ex As Exception
                        Throw ex
                    End Try
                End If
                Exit Try
            End If

            Dim bResSend As Boolean = False

            'First clear the buffer
            Me.autoCat.Set()
            Me.getCmd(bIsPTT, False)
            Me.autoCat.WaitOne()

            Try
                Dim bts As Byte() = System.Text.Encoding.ASCII.GetBytes(sCmd)
                ' bResSend becomes True only when xj exists and Write does not throw.
                If xj IsNot Nothing Then
                    xj.Write(bts, bts.Length)
                    bResSend = True
                End If

            Catch ex As Exception
            Finally
                dlg_Log.logfile(Nothing, "sent=" & sCmd)
            End Try
            If bResSend = False Then
                dlg_Log.logfile(Nothing, "Couldn't execute sendCmd()=" & sCmd)
                bRes = False
                ' A failed PTT send returns False without the desconectarDummy2 call that other
                ' failed commands make.
                If UCase(sCmd) = "PTT;" Then
                    Exit Try
                End If
                Form1.desconectarDummy2()
            End If


        Catch ex As Exception
            dlg_Log.logfile(ex, "")
            MsgBox(ex.ToString)
        Finally
            Me.autoCat.Set()
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Empty; every command method still calls it right after sendCmd.
    ''' </summary>
    Public Sub sendCmdEnd()
    End Sub

    ''' <summary>
    ''' Waits at most 10 ms for the lock and returns "" if it is busy. That early return happens
    ''' before the Try, so it does not Set the lock it never took.
    ''' </summary>
    Public Function getCmd(Optional ByVal bIsPTT As Boolean = False, Optional ByVal setAutoCat As Boolean = True) As String
        Dim myReadBuffer(0) As Byte
        Dim StrDisplay As String = ""
        Static lastMsg As String = ""
        Static lastPTT As String = ""
        If autoCat.WaitOne(10) = False Then
            Return StrDisplay
        End If
        Try
            Dim i As Integer

            ' Reads at most 45 bytes per call, one byte at a time, and stops at the first
            ' zero-byte read. Longer input stays for a later call.
            For i = 1 To 45
                If RS232.bErr = True Then
                    dlg_Log.logfile(Nothing, "read: RS232.bErr=true getCmd=" & StrDisplay)
                End If

                ReDim myReadBuffer(0)
                Dim nRead As Integer
                nRead = xj.Read(myReadBuffer, myReadBuffer.Length)
                If nRead <> 0 Then
                    StrDisplay &= Encoding.ASCII.GetString(myReadBuffer, 0, nRead)
                Else
                    Exit For
                End If

                If StrDisplay = "" Then Exit For
            Next

            If Len(StrDisplay) Then
                dlg_Log.logfile(Nothing, "read=" & StrDisplay)
            End If
        Catch ex As Exception
            ' Read errors are logged and flagged only outside PTT mode.
            If bIsPTT = False Then
                dlg_Log.logfile(ex, "")
                RS232.bErr(30) = True
            End If
        End Try

        Try
            If Len(StrDisplay) Then
                StrDisplay = UCase(StrDisplay)
            Else
                Exit Try
            End If
            ' "FA00007074000;PTT1;" splits into "FA00007074000", "PTT1" and "". Fields starting
            ' with "PT" are left out of lastMsg, and the others are appended with their ";".
            Dim names() As String = Split(StrDisplay, ";")
            Dim ln As Integer
            For ln = 0 To names.Length - 1
                If Mid(UCase(names(ln)), 1, 2) = "PT" Then
                    'PT commands: Do Nothing.
                ElseIf Len(names(ln)) Then
                    lastMsg &= names(ln) & ";"
                End If
            Next

            If bIsPTT Then
                ' With the usual trailing ";" the last element is empty, so the one before it is
                ' used. In the example above that gives "PTT1;", which sets bPTTactive. Trace
                ' output is written only when the state changes.
                If names.Length AndAlso Len(names(names.Length - 1)) Then
                    StrDisplay = names(names.Length - 1) & ";"
                ElseIf names.Length > 1 Then
                    StrDisplay = names(names.Length - 2) & ";"
                End If
                If UCase(StrDisplay) = "PTT1;" Then
                    bPTTactive = True
                    If lastPTT <> StrDisplay Then
                        lastPTT = StrDisplay
                        Trace.WriteLine("PTT active")
                    End If

                ElseIf UCase(StrDisplay) = "PTT0;" Then
                    bPTTactive = False
                    If lastPTT <> StrDisplay Then
                        lastPTT = StrDisplay
                        Trace.WriteLine("PTT off")
                    End If
                End If
            Else
                ' A non-PTT read returns everything gathered since the previous non-PTT read,
                ' including fields picked up during PTT reads, and then empties the buffer.
                dlg_Log.logfile(Nothing, "getCmd()=" & lastMsg)
                StrDisplay = lastMsg
                lastMsg = ""
            End If
        Catch ex As Exception
        Finally
            Me.autoCat.Set()
        End Try
        Return StrDisplay
    End Function


End Class
