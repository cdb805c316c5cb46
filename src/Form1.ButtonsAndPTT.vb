' Handles the radio front-panel picture buttons, the memory buttons, the screen redraw, the PTT
' poll timer and custom window messages for the form. MouseDown only swaps a button to its ON
' bitmap; MouseUp swaps it back, changes the band state and calls dspAll, which marshals to the UI
' thread and rebuilds every button bitmap through dspButtons before redrawing. Timer1_Tick polls
' PTT every 4 s under autoTimer1, switches to band 0 while transmitting and restores the saved
' band afterwards. The flags enUsoBtns, enUsoBtn, enUso, bStopPaso_x_1 and bAllowStockMem are
' shared between these handlers to block input or redraws.
Imports VB = Microsoft.VisualBasic
Imports System.Threading
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    Public Sub buttons_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbBandA.MouseDown, pbBandByPass.MouseDown, _
           pbBandB.MouseDown, pbBandC.MouseDown, pbBandD.MouseDown, pbBandE.MouseDown, pbBandF.MouseDown, pbAnt1.MouseDown, _
           pbAnt2.MouseDown, pbPreAmpl.MouseDown, pbAtt0.MouseDown, pbAtt6.MouseDown, pbAtt12.MouseDown, pbAtt18.MouseDown

        ' Per-method static timestamp in ticks; zero means no press has been seen yet, so the
        ' first press is never debounced.
        Static tLast As New TimeSpan(0)

        ' A MouseDown that arrives while another button handler holds enUsoBtns is dropped rather
        ' than queued.
        If enUsoBtns Then Exit Sub
        ' Debounce: a second press within 200 ms of the last accepted one is ignored, e.g. presses
        ' at t=0 and t=150 ms keep only the first.
        Dim tD As New TimeSpan(Now.Ticks - tLast.Ticks)
        If (tLast.Ticks <> 0) AndAlso (tD.TotalMilliseconds < 200) Then
            Exit Sub
        End If
        tLast = New TimeSpan(Now.Ticks)

        Try
            ' The Finally below clears enUsoBtns on every exit from this Try, including the
            ' right-click Exit Sub.
            enUsoBtns = True
            bStopPaso_x_1 = False


            ' Check for contextmenu call
            If Not (e Is Nothing) Then
                ' A right click opens the context menu and leaves the button image unchanged.
                If (e.Button = Windows.Forms.MouseButtons.Right) Then
                    menuContexto(sender, e)
                    Exit Sub
                End If
            End If


            ' The first five characters of the control name pick the button group, e.g. "pbAtt12"
            ' gives "pbAtt".
            Dim sMode As String = Mid(sender.name, 1, 5)
            Select Case sMode
                Case "pbBan"
                    ' Which band code? Correct function requires c-code to be corrected for "By-Pass":MB1-B... code.
                    Dim j As Integer
                    ' If no name matches, j ends equal to the array length and the indexing below
                    ' throws, which the Catch records in bError.
                    For j = 0 To vpbBands.Length - 1
                        If vpbBands(j).Name = CType(sender, PictureBox).Name Then Exit For
                    Next
                    ' Only the pressed look is shown here; the state change waits for MouseUp.
                    vpbBands(j).Image = bmpBtnBandON(j)

                Case "pbAtt"
                    ' Which 'Att' code? Correct function requires c-code to be corrected for "By-Pass":MB1-B... code.
                    Dim j As Integer
                    For j = 0 To vpbAtt.Length - 1
                        If vpbAtt(j).Name = CType(sender, PictureBox).Name Then Exit For
                    Next
                    vpbAtt(j).Image = bmpBtnAttON(j)

                Case "pbAnt"
                    ' Which ANT?
                    Dim j As Integer
                    For j = 0 To vpbAnt.Length - 1
                        If vpbAnt(j).Name = CType(sender, PictureBox).Name Then Exit For
                    Next
                    vpbAnt(j).Image = bmpBtnAntON(j)

                Case "pbPre"
                    pbPreAmpl.Image = bmpBtnAmpON(0)
            End Select

        Catch ex As Exception
            bError = True                       ' Signals an exception
        Finally
            enUsoBtns = False
        End Try


    End Sub

    ''' <summary>
    ''' Release half of a press: restores the OFF bitmap, applies the button's effect to the state
    ''' and redraws everything with dspAll.
    ''' </summary>
    Public Sub buttons_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbBandA.MouseUp, pbBandByPass.MouseUp, _
        pbBandB.MouseUp, pbBandC.MouseUp, pbBandD.MouseUp, pbBandE.MouseUp, pbBandF.MouseUp, pbAnt1.MouseUp, _
        pbAnt2.MouseUp, pbPreAmpl.MouseUp, pbAtt0.MouseUp, pbAtt6.MouseUp, pbAtt18.MouseUp, pbAtt12.MouseUp

        If enUsoBtns Then Exit Sub
        ' Has its own static timestamp, so the 200 ms debounce is counted separately from
        ' MouseDown's.
        Static tLast As New TimeSpan(0)

        If enUsoBtns Then Exit Sub
        Dim tD As New TimeSpan(Now.Ticks - tLast.Ticks)
        If (tLast.Ticks <> 0) AndAlso (tD.TotalMilliseconds < 200) Then
            Exit Sub
        End If
        tLast = New TimeSpan(Now.Ticks)

        Try
            enUsoBtns = True

            ' Right-click releases change nothing, matching MouseDown, which opened the context
            ' menu instead.
            If Not (e Is Nothing) Then
                If (e.Button = Windows.Forms.MouseButtons.Right) Then
                    Exit Sub
                End If
            End If

            Dim sMode As String = Mid(sender.name, 1, 5)
            Select Case sMode
                Case "pbBan"
                    ' Which band code? Correct function requires c-code to be corrected 
                    ' for "By-Pass":MB1-B... code.
                    Dim j As Integer
                    Dim old_iBand As Integer
                    For j = 0 To vpbBands.Length - 1
                        If vpbBands(j).Name = CType(sender, PictureBox).Name Then Exit For
                    Next
                    vpbBands(j).Image = bmpBtnBandOFF(j)
                    ' The previous band is kept so the Att step below runs only when the band
                    ' really changes.
                    old_iBand = state.cur_iBand
                    ' The index j follows vpbBands order, in which index 0 is the By-Pass button,
                    ' so By-Pass is selected as band 0.
                    state.setBand(j, True)
                    If (j <> old_iBand) Then
                        ' Assigning Att to itself has an effect only if Att is a property whose
                        ' setter acts on assignment.
                        state.curState.Att = state.curState.Att ' recall also the 'Att' for that band
                    End If

                Case "pbAtt"
                    ' Which 'Att' code? Correct function requires c-code to be corrected for "By-Pass":MB1-B... code.
                    Dim j As Integer
                    For j = 0 To vpbAtt.Length - 1
                        If vpbAtt(j).Name = CType(sender, PictureBox).Name Then Exit For
                    Next
                    vpbAtt(j).Image = bmpBtnAttOFF(j)
                    ' Att is stored as the button index 0..3, not as decibels; e.g. the "Att.12"
                    ' button stores 2.
                    state.bandas(state.cur_iBand).Att = j

                Case "pbAnt"
                    ' Which ANT?
                    Dim j As Integer
                    For j = 0 To vpbAnt.Length - 1
                        If vpbAnt(j).Name = CType(sender, PictureBox).Name Then Exit For
                    Next
                    vpbAnt(j).Image = bmpBtnAntOFF(j)
                    state.bandas(state.cur_iBand).Ant = j

                Case "pbPre"
                    ' Toggles between 0 and 1: 0 becomes 1 and 1 becomes 0.
                    state.bandas(state.cur_iBand).Ampl = 1 - state.bandas(state.cur_iBand).Ampl
                    pbPreAmpl.Image = bmpBtnAmpOFF(0)

            End Select
            ' dspAll redraws every picture box, because which buttons are disabled depends on both
            ' band and Att.
            dspAll()

        Catch ex As Exception
            bError = True
        Finally
            enUsoBtns = False
        End Try
    End Sub

    ''' <summary>
    ''' Band clicks are refused while bPTT is set, and the rig connection has to open before
    ''' anything else runs.
    ''' </summary>
    Private Sub pbBand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbBandA.Click, pbBandByPass.Click, _
            pbBandB.Click, pbBandC.Click, pbBandD.Click, pbBandE.Click, pbBandF.Click

        ' Do not attempt to change bands while transmiting (rig has disabled response)...
        ' If rig is "busy", the Band/mode change is impossible...
        If bPTT Then Exit Sub

        Try
            ' conectar returning False ends the handler before enUsoBtn is set.
            If Not conectar(False, True) Then Exit Sub
            enUsoBtn = True

            ' Which band code? Correct function requires c-code to be corrected for "By-Pass":MB1-B... code.
            Dim j As Integer
            For j = 0 To vpbBands.Length - 1
                If vpbBands(j).Name = CType(sender, PictureBox).Name Then Exit For
            Next

            desconectarDummy()
        Catch ex As Exception
            bError = True
        Finally
            enUsoBtn = False
        End Try

    End Sub

    ''' <summary>
    ''' Toggles the preamplifier flag of the current state between 1 and 0 inside a
    ''' connect/disconnect pair; any value other than 1 becomes 1.
    ''' </summary>
    Private Sub pbPreAmpl_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If enUsoBtn Then Exit Sub
        Try
            If Not conectar(False, True) Then Exit Sub
            enUsoBtn = True

            If state.curState.Ampl <> 1 Then
                state.curState.Ampl = 1
            Else
                state.curState.Ampl = 0
            End If

            desconectarDummy()
        Catch ex As Exception
            bError = True
        Finally
            enUsoBtn = False
        End Try


    End Sub

    ''' <summary>
    ''' Looks up the clicked antenna index before connecting, then stores it as the current state's
    ''' Ant.
    ''' </summary>
    Private Sub pbAnt_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If enUsoBtn Then Exit Sub
        Try
            Dim i As Integer
            ' Which 'Att'?
            For i = 0 To vpbAnt.Length - 1
                If vpbAnt(i).Name = CType(sender, PictureBox).Name Then Exit For
            Next

            If Not conectar(False, True) Then Exit Sub
            enUsoBtn = True
            state.curState.Ant = i
            desconectarDummy()
            enUsoBtn = False

        Catch ex As Exception
            bError = True
        Finally
        End Try

    End Sub

    Private Sub ctrMem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctrMem.Click
        Try
            ' Memory functions are disabled on band 0, the By-Pass position.
            If state.cur_iBand = 0 Then Exit Sub
            ' Blocking sweep animation on the UI thread: four passes over the memory boxes at 60
            ' ms per box plus two 60 ms pauses, e.g. 4×5×60+120 = 1320 ms for five boxes.
            Dim t As Integer = 60
            Dim i As Integer
            For i = 0 To vpbMem.Length - 1
                vpbMem(i).Image = ImageMemBand.Images(1)
                ' Refresh forces an immediate repaint, since Thread.Sleep keeps the message loop
                ' from painting.
                vpbMem(i).Refresh()
                Thread.Sleep(t)
            Next
            For i = 0 To vpbMem.Length - 1
                vpbMem(i).Image = ImageMemBand.Images(0)
                vpbMem(i).Refresh()
                Thread.Sleep(t)
            Next
            Thread.Sleep(t)
            For i = vpbMem.Length - 1 To 0 Step -1
                vpbMem(i).Image = ImageMemBand.Images(1)
                vpbMem(i).Refresh()
                Thread.Sleep(t)
            Next
            For i = vpbMem.Length - 1 To 0 Step -1
                vpbMem(i).Image = ImageMemBand.Images(0)
                vpbMem(i).Refresh()
                Thread.Sleep(t)
            Next
            Thread.Sleep(t)
            dspPictBoxes()

            ' Arms the next memory click to store instead of recall; pbMem_Click disarms it again
            ' in its Finally.
            bAllowStockMem = True
        Catch ex As Exception
            bError = True
        End Try
    End Sub

    Private Sub pbMem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbMem1.Click, pbMem2.Click, pbMem3.Click, pbMem4.Click, pbMem5.Click
        '  sender es la pictureBox "pbMemX" clickada, donde X=1,2,3 ó 4
        Try

            If state.cur_iBand = 0 Then Exit Sub
            Dim j As Integer
            ' The loop has no Exit For, so the last matching box wins; if none matches, iCurMem
            ' keeps its previous value.
            For j = 0 To vpbMem.Length - 1
                If vpbMem(j).Name = CType(sender, PictureBox).Name Then
                    iCurMem = j
                End If
            Next

            ' After ctrMem has armed a store, the click saves the current state into slot iCurMem;
            ' otherwise it recalls that slot.
            If bAllowStockMem Then
                state.STOMem(iCurMem)
            Else
                Dim s As String
                s = state(iCurMem)

                ' Len of an empty or Nothing string is 0, so an empty slot recalls nothing and
                ' leaves the display unchanged.
                If Len(s) Then
                    ' The recalled slot replaces only the settings of the current band.
                    state.bandas(state.cur_iBand) = estadoBanda.parseEstadoBanda(s, state)
                    dspAll()

                End If

            End If

        Catch ex As Exception
            bError = True
        Finally
            ' Runs on every exit, including the band-0 Exit Sub, so a store armed by ctrMem lasts
            ' for one memory click only.
            bAllowStockMem = False

        End Try
    End Sub

    ''' <summary>
    ''' Clears a memory slot. WinForms raises Click before DoubleClick, so the first click of a
    ''' double click has already run pbMem_Click for the same box.
    ''' </summary>
    Private Sub pbMem_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbMem1.DoubleClick, pbMem2.DoubleClick, pbMem3.DoubleClick, pbMem4.DoubleClick, pbMem5.DoubleClick
        '  sender es la pictureBox "pbMemX" clickada, donde X=1,2,3 ó 4
        Try


            If state.cur_iBand = 0 Then Exit Sub
            Dim i As Integer

            For i = 0 To vpbMem.Length - 1
                If vpbMem(i).Name = CType(sender, PictureBox).Name Then
                    Exit For
                End If

            Next

            ' If no box name matched, i equals the array length and this throws, which ends in
            ' bError.
            state.memory(i) = Nothing
        Catch ex As Exception
            bError = True
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the whole panel; called from any thread and always run on the form's thread.
    ''' </summary>
    Public Sub dspAll()
        ' Re-entry guard shared by all calls; Application.DoEvents below can dispatch events that
        ' call dspAll again before this call ends.
        Static bRW As Boolean = False
        ' Set once this call runs a redraw of its own on the form's thread.
        Dim bOwnRW As Boolean = False

        Try
            If Me.InvokeRequired Then
                Dim d As New delDSPall(AddressOf dspAll)
                ' The calling thread blocks here until the UI-thread call returns; that inner call
                ' does the redraw and the Finally work.
                Me.Invoke(d)
            Else
                If bRW Then Exit Sub
                bRW = True
                bOwnRW = True

                ' While bStopPaso_x_1 is True, e.g. during transmit, the call does nothing except
                ' the size reset in the Finally.
                If Not bStopPaso_x_1 Then
                    ' Suspend the motion of the application during the UpDate.
                    Panel1.SuspendLayout()          ' The Shadow background Panel
                    Panel1.Refresh()
                    pbKnob.SuspendLayout()          ' Aligns the Knob rotation image with the Scale image.
                    ctrKnob.SuspendLayout()         ' Avoids the clicked Knob to rotate sideways.

                    ' NEW PROGRAMMING needs to update all pictureboxes every time any button is pressed !!!!
                    ' e.g. disabled buttons depend on both band AND Att...
                    dspButtons()
                    ' dspButtons must come first, because it rebuilds the button bitmaps that the
                    ' later drawing uses.
                    dspPictBoxes()
                    dspDial()

                    ' Any redraw cancels a pending memory store armed by ctrMem.
                    bAllowStockMem = False

                    Panel1.ResumeLayout()
                    pbKnob.ResumeLayout()
                    ctrKnob.ResumeLayout()

                    Application.DoEvents()
                End If
            End If

        Catch ex As Exception
            dlg_Log.logfile(ex, "")
        Finally
            ' The form is forced back to the background bitmap's size after every redraw, also on
            ' error. Only the call that ran the redraw does it and clears bRW: not the calling
            ' thread of an Invoke, nor a call that found a redraw in progress.
            If bOwnRW Then
                Me.Width = My.Resources.Background.Width
                Me.Height = My.Resources.Background.Height
                bRW = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds every button bitmap for the current tab (curTab) on each call, both OFF and ON
    ''' versions, and puts the OFF version on the controls.
    ''' </summary>
    Public Sub dspButtons()
        Try
            ' Writes the common part of the button images for each state of the program
            Dim j As Integer = 0
            Dim s As String = ""
            ' j runs 0..6 for the seven band buttons; the smaller groups use only the first values
            ' of j: memory 0..2, antennas 0..1, LNA 0, Att 0..3.
            For j = 0 To 6
                ' Section headers for j=0..5 read "Band A".."Band F", with "  50 MHz" added to F;
                ' the bitmap built for j=6 is not assigned to any control.
                s = "Band " & VB.Chr(65 + j)            ' 65="A" ASCI-code
                If j = 5 Then s = s + "  50 MHz"
                Dim bmp As Bitmap = Images.textToImage(s, pbBA.Height, pbBF.Width, Nothing, 0, 0, -1, curTab)
                Select Case j
                    Case 0 : pbBA.BackgroundImage = bmp
                    Case 1 : pbBB.BackgroundImage = bmp
                    Case 2 : pbBC.BackgroundImage = bmp
                    Case 3 : pbBD.BackgroundImage = bmp
                    Case 4 : pbBE.BackgroundImage = bmp
                    Case 5 : pbBF.BackgroundImage = bmp
                End Select
                Dim xOfs As Integer = 7 ' Text Offset start at coordinate x=7

                ' Writes bands buttons
                s = "Band" & VB.Chr(65 + j - 1)         ' 65="A" ASCI-code
                If j = 0 Then
                    s = "By-Pass"
                    xOfs = 6
                End If
                ' OFF bitmaps draw the text at y=8 and ON bitmaps at y=7, so the label moves up
                ' one pixel when pressed.
                bmpBtnBandOFF(j) = Images.textToImage(s, pbBandA.Height, pbBandA.Width, My.Resources.Boton_COMUN_OFF, xOfs, 8, j + 1, curTab)
                vpbBands(j).Image = bmpBtnBandOFF(j)
                bmpBtnBandON(j) = Images.textToImage(s, pbBandA.Height, pbBandA.Width, My.Resources.Boton_COMUN_ON, xOfs, 7, j + 1, curTab)

                ' Writes Memorie's buttons
                Dim iRowOfs As Integer = 8
                If j < 4 Then
                    If j < 3 Then
                        Dim xOffSet As Integer = 0
                        Select Case j
                            Case 0
                                s = "Clear"
                                xOffSet = 3
                            Case 1
                                s = "Store"
                                xOffSet = 2
                            Case 2
                                s = "Recall"
                                xOffSet = 2
                        End Select

                        ' The seventh argument is 20+j here (8+4+2+1+5), giving 20..22; bands use
                        ' 1..7, Att 8..11, antennas 12..13 and LNA 14, so every button gets its
                        ' own value.
                        bmpBtnMemOFF(j) = Images.textToImage(s, pbBandA.Height, pbBandA.Width, My.Resources.Boton_COMUN_OFF, _
                                                        xOfs + xOffSet, 7, iRowOfs + 4 + 2 + 1 + 5 + j, curTab)
                        bmpBtnMemON(j) = Images.textToImage(s, pbBandA.Height, pbBandA.Width, My.Resources.Boton_COMUN_ON, _
                                                        xOfs + xOffSet, 7, iRowOfs + 4 + 2 + 1 + 5 + j, curTab)
                        Select Case j
                            Case 0 : pbClear.Image = bmpBtnMemOFF(j)
                            Case 1 : pbStore.Image = bmpBtnMemOFF(j)
                            Case 2 : pbRecall.Image = bmpBtnMemOFF(j)
                        End Select
                    End If

                    ' Writes antennas & preAmpl disabled and enabled buttons
                    iRowOfs = 8
                    If j < 2 Then
                        If j = 0 Then
                            ' Preamplifier LNA buttons
                            s = "LNA"
                            bmpBtnAmpOFF(j) = Images.textToImage(s, pbBandA.Height, pbBandA.Width, My.Resources.Boton_COMUN_OFF, 14, 8, iRowOfs + 4 + 2 + j, curTab)
                            pbPreAmpl.Image = bmpBtnAmpOFF(j)
                            bmpBtnAmpON(j) = Images.textToImage(s, pbBandA.Height, pbBandA.Width, My.Resources.Boton_COMUN_ON, 14, 7, iRowOfs + 4 + 2 + j, curTab)
                        End If

                        Select Case j
                            Case 0 : s = "Ant 1"
                            Case 1 : s = "Ant 2"
                        End Select
                        bmpBtnAntOFF(j) = Images.textToImage(s, pbBandA.Height, pbBandA.Width, My.Resources.Boton_COMUN_OFF, 12, 8, iRowOfs + 4 + j, curTab)
                        vpbAnt(j).Image = bmpBtnAntOFF(j)
                        bmpBtnAntON(j) = Images.textToImage(s, pbBandA.Height, pbBandA.Width, My.Resources.Boton_COMUN_ON, 12, 7, iRowOfs + 4 + j, curTab)
                    End If

                    ' Writes "Att"enuator buttons
                    Select Case j
                        Case 0 : s = "Att.0"
                        Case 1 : s = "Att.6"
                        Case 2 : s = "Att.12"
                        Case 3 : s = "Att.18"
                    End Select

                    bmpBtnAttOFF(j) = Images.textToImage(s, pbBandA.Height, pbBandA.Width, My.Resources.Boton_COMUN_OFF, 12, 8, iRowOfs + j, curTab)
                    vpbAtt(j).Image = bmpBtnAttOFF(j)
                    bmpBtnAttON(j) = Images.textToImage(s, pbBandA.Height, pbBandA.Width, My.Resources.Boton_COMUN_ON, 12, 7, iRowOfs + j, curTab)
                End If
            Next j
            ' Returns before the Catch so it runs only when a bitmap step throws.
            Exit Sub

        Catch ex As Exception
            bError = True
        End Try
    End Sub

    Public Sub tmr1Start()
        Try
            ' 4000 ms single poll: Timer1_Tick stops the timer at once and calls this again only
            ' after a successful, still-connected pass.
            Timer1.Interval = 4000
            Timer1.Start()
        Catch ex As Exception
            dlg_Log.logfile(ex, "")
        End Try

    End Sub

    ' Timer to detect changes in pressing buttons in the rig that might change the program state variables...
    Public Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Statics hold the state saved at PTT-on so that PTT-off can restore it on a later tick.
        Static oldBand As Integer
        Static oldCValue As Integer
        Static oldAttValue As Integer
        Static bPTTcount As Integer = 0

        Dim bResetBand As Boolean = False
        Dim bAlreadyReset As Boolean = False
        Try
            ' Stopping first keeps ticks from overlapping while the serial exchange runs.
            Timer1.Stop()

        Catch
            GoTo l0
        End Try
l0:
        ' autoTimer1 allows one poll at a time; if it is not free within 10 ms the poll is
        ' skipped, and this tick does not call tmr1Start.
        If Not (autoTimer1.WaitOne(10)) Then
            dlg_Log.logfile(Nothing, "tmr1 timeout")
            GoTo l9
        End If

        Try

            Dim nRespic As Integer = 0
            Dim rta2 As String = ""

            SyncLock "timer1"
                If Not (bIsConnected) Then Exit Sub
                ' On a serial error or a closed port the PTT query is skipped, but the jump to l5
                ' still runs getCmd.
                If (RS232.bErr(-1) OrElse Not RS232.xj.IsOpen) Then
                    GoTo l5      ' Nos permitimos chequear el estado del equipo AUN CON ERRORES!!!!
                End If
                rta2 = UCase(state.PTT())
            End SyncLock

            ' Replies are compared in upper case: "PTT1;" means transmitting and "PTT0;" means
            ' receiving; any other reply changes nothing.
            If rta2 = "PTT1;" Then    ' PTT "ON"
                If bPTT = False Then
                    '---------------------------------------------------
                    ' We have just now pressed the transmitter switch!
                    bPTT = True
                    bPTTcount = 0
                    ' On the first PTT1 the current band, CVal and Att are saved, then band 0 is
                    ' selected so nothing changes while transmitting.
                    oldBand = state.cur_iBand
                    oldCValue = state.curState.CVal
                    oldAttValue = state.curState.Att
                    dlg_Log.logfile(Nothing, String.Format("store band={0} PTT1", oldBand))
                    Try
                        bStopPaso_x_1 = False
                        state.setBand(0, False)
                        bAlreadyReset = True
                        enUsoBtn = True
                    Catch
                    End Try
                    ' Blocks dspAll redraws until PTT drops; the Finally does one redraw first,
                    ' then sets the locks again.
                    bStopPaso_x_1 = True
                Else
                    nRespic = 100
                End If

            ElseIf rta2 = "PTT0;" Then   ' PTT 'OFF'

                ' The saved band is restored on the first PTT0 after a PTT1; bPTTcount only
                ' decides whether nRespic is set.
                If (bPTT) Then
                    bPTTcount += 1

                    If bPTTcount >= 3 Then
                    Else
                        nRespic = 100
                    End If

                    Try
                        bPTT = False


                        enUsoBtn = False
                        bStopPaso_x_1 = False
                        enUso = 0
                        ' Puts back the band saved at PTT-on, with the same False argument used
                        ' when switching to band 0.
                        state.setBand(oldBand, False)


                        bResetBand = True
                    Catch ex As Exception
                    End Try
                End If
            End If

l5:
            state.cat1.getCmd(True, True)

            ' If the connection dropped during the poll, the timer is not re-armed.
            If Not (bIsConnected) Then Exit Sub
            tmr1Start()

        Catch Ex As Exception
            ' Any failure disconnects, flags RS232.bErr(3) and leaves Timer1 stopped until
            ' something else calls tmr1Start.
            desconectarDummy2()
            RS232.bErr(3) = True
            Timer1.Stop()
            dlg_Log.logfile(Ex, "timer1_tick() err")
        Finally
            ' The locks are cleared so that dspAll really redraws, then set again with enUso=-1 to
            ' keep the UI locked while PTT stays on.
            If bAlreadyReset Then
                Try
                    enUsoBtn = False
                    bStopPaso_x_1 = False
                    enUso = 0

                    dspAll()
                    enUsoBtn = True
                    bStopPaso_x_1 = True
                    enUso = -1

                Catch
                End Try
            ElseIf bResetBand Then
                ' Reset band, antenna, etc...after eventual PTT "ON" wait...
                Try
                    enUsoBtn = False
                    bStopPaso_x_1 = False
                    enUso = 0

                    dspAll()
                Catch
                End Try
            End If
            ' Releases the poll lock on every path that got past WaitOne, including the Exit Sub
            ' exits inside the Try.
            autoTimer1.Set()

        End Try

l9:

    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            ' Only messages at or above WM_USER are examined; WParam selects the action and, for
            ' 273, LParam carries the value given to setFr.
            If (m.Msg >= WM_USER) Then
                If (m.WParam = New IntPtr(273)) Then
                    setFr(m.LParam.ToInt64)
                ElseIf (m.WParam = New IntPtr(274)) Then
                    bNeedsToClose = True
                    nCloseMe = 0
                    ' bNeedsToClose and nCloseMe are set before Close so that the closing code can
                    ' tell this close apart from a user close.
                    Me.Close()
                ElseIf (m.WParam = New IntPtr(275)) Then
                    Me.TopMost = True
                Else
                    ' Otros
                End If
            End If

            ' Every message, custom or not, is also passed to USBPort when one exists.
            If Not (USBPort Is Nothing) Then USBPort.ProcessWindowsMessage(m)

        Catch ex As Exception
            dlg_Log.logfile(ex, "")
            bError = True
        End Try

        Try
            ' The base handler runs in its own Try so that a failure above never skips default
            ' message processing.
            MyBase.WndProc(m)
        Catch e As Exception
        End Try

    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        ' Starts True, so the first time bMinimize is more than 500 ms old the tick only clears
        ' this flag; a later expiry minimizes the form.
        Static bAlreadyRunning As Boolean = True
        ' bMinimize is a timestamp in ticks; zero means no minimize is pending.
        If bMinimize.Ticks > 0 Then
            Dim td As New TimeSpan(Now.Ticks - bMinimize.Ticks)
            If td.TotalMilliseconds > 500 Then
                If Not bAlreadyRunning Then
                    Me.WindowState = FormWindowState.Minimized
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog

                    bMinimize = New TimeSpan(0)
                Else
                    bAlreadyRunning = False
                End If
                ' Timer2 stops once the 500 ms delay has passed, whether or not it minimized.
                Timer2.Stop()
            End If
        End If
    End Sub

    Private Sub tbMem_TextChanged(sender As Object, e As EventArgs)
        Dim i As Integer
        For i = 0 To vtbTxtMem.Length - 1
            If vtbTxtMem(i).Name = CType(sender, ZBobb.AlphaBlendTextBox).Name Then Exit For
        Next
        ' The sender's text is stored as the txt of the current band, whichever memory text box
        ' raised the event.
        state.bandas(state.cur_iBand).txt = sender.text

    End Sub

End Class
