' Handles the tuning knob, the clickable tuning scale, keyboard shortcuts and dragging of the
' borderless window. Knob drags, scale clicks and arrow keys all change the C value of
' state.curState through setC and then call dspAll; dspDialFrm redraws the knob image and scale
' labels only when C or the band has changed. The shared flag enUsoBtn keeps handlers from running
' inside one another, and most catch blocks set bError, which the next key press turns into
' closing the form. CValFromMousePos and getPosFromCVal are inverse linear maps between scale
' pixels and C, using the current band's row of tblIniFin. setFr sends a frequency over CAT and
' reads C and the band back.
Imports ZBobb

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

#Region " Variables globales "
#End Region
#Region " Manejo del form "
#Region " Manejo del knob "

    ''' <summary>
    ''' While bKnobDrag is set, each mouse move nudges C by at most one unit. The direction depends
    ''' on which quadrant of the knob the pointer is in, so that the knob behaves like a dial. The
    ''' static repetir flag and enUsoBtn keep a second move event from entering while one is still
    ''' being handled.
    ''' </summary>
    Private Sub ctrKnob_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ctrKnob.MouseMove
        Static repetir As Boolean = False
        If repetir Then Exit Sub
        If (enUsoBtn OrElse bStopPaso_x_1) Then Exit Sub
        Try
            enUsoBtn = True
            repetir = True
            If bKnobDrag Then
                Dim f, g, dx, dy As Integer
                ' f and g are 0 for the left and top halves and 1 for the right and bottom halves;
                ' together they select one of four quadrants.
                f = IIf(e.Location.X < ctrKnob.Width / 2, 0, 1)
                g = IIf(e.Location.Y < ctrKnob.Height / 2, 0, 1)
                dx = MousePosition.X - KnobPos.X
                dy = MousePosition.Y - KnobPos.Y
                ' Clamping dx and dy to -1..1 makes a fast move count as a single step. For
                ' example, a jump of 8 pixels to the right gives dx = 1.
                If dx > 1 Then dx = 1
                If dx < -1 Then dx = -1
                If dy > 1 Then dy = 1
                If dy < -1 Then dy = -1
                ' Horizontal motion takes precedence over vertical. For example, in the top-left
                ' quadrant, moving right (dx = 1) lowers C by 1, and moving down (dy = 1) raises
                ' it by 1.
                If f = 0 AndAlso g = 0 Then
                    If dx <> 0 Then
                        state.curState.setC(state.curState.CVal - dx, True)
                        KnobPos.X += dx
                    ElseIf dy <> 0 Then
                        state.curState.setC(state.curState.CVal + dy, True)
                        KnobPos.Y += dy
                    End If
                ElseIf f = 0 Then
                    If dx <> 0 Then
                        state.curState.setC(state.curState.CVal + dx, True)
                        KnobPos.X += dx
                    ElseIf dy <> 0 Then
                        state.curState.setC(state.curState.CVal + dy, True)
                        KnobPos.Y += dy
                    End If
                ElseIf g = 0 Then
                    If dx <> 0 Then
                        state.curState.setC(state.curState.CVal - dx, True)
                        KnobPos.X += dx
                    ElseIf dy <> 0 Then
                        ' The top-right quadrant handles vertical motion through AddToC with False
                        ' instead of setC with True. Moving down there lowers C by 1.
                        state.curState.AddToC(-dy, False)
                        KnobPos.Y += dy
                    End If
                Else
                    If dx <> 0 Then
                        state.curState.setC(state.curState.CVal + dx, True)
                        KnobPos.X += dx
                    ElseIf dy <> 0 Then
                        state.curState.setC(state.curState.CVal - dy, True)
                        KnobPos.Y += dy
                    End If
                End If
                ' Re-anchoring to the current pointer position makes the next event measure its
                ' motion from here, whatever the clamped steps were.
                KnobPos = New Point(MousePosition)
                If Not bStopPaso_x_1 Then dspAll()
            End If
        Catch ex As Exception
            bError = True
        Finally
            repetir = False
            enUsoBtn = False
        End Try
    End Sub

    ''' <summary>
    ''' Releasing the button ends the drag, so later moves no longer change C.
    ''' </summary>
    Private Sub ctrKnob_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ctrKnob.MouseUp
        bKnobDrag = False
    End Sub

#End Region

    Private Sub ctrKnob_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles ctrKnob.Paint

    End Sub


    ''' <summary>
    ''' C = tblIniFin(row)(0) - (pos - scaleIni) * tblIniFin(row)(3) / scaleW, where row = band - 1,
    ''' because bands are numbered from 1. Example: with (0) = 200, (3) = 100, scaleIni = 10 and
    ''' scaleW = 400, pos 210 gives 200 - 200*100/400 = 150. With no state, or band 0, it returns
    ''' Nothing, which is 0 for a Double.
    ''' </summary>
    Public Function CValFromMousePos(ByVal pos As Integer) As Double
        If state Is Nothing Then Return Nothing
        If state.cur_iBand = Nothing Then Return Nothing
        CValFromMousePos = tblIniFin(state.cur_iBand - 1)(0) - ((pos - scaleIni) * tblIniFin(state.cur_iBand - 1)(3) / scaleW)
    End Function


    ''' <summary>
    ''' Inverse of CValFromMousePos: pos = scaleIni + (start C - CVal) * scaleW / span. Using the
    ''' same example, C = 150 gives 10 + 50*400/100 = 210. The result falls back to scaleFin when
    ''' there is no state or the band is 0. An iBand of -1 means the current band.
    ''' </summary>
    Public Function getPosFromCVal(ByVal CVal As Integer, Optional ByVal iBand As Integer = -1) As Integer
        getPosFromCVal = scaleFin
        If state Is Nothing Then Exit Function
        If iBand = -1 Then iBand = state.cur_iBand
        If state Is Nothing Then Exit Function
        If iBand = Nothing Then Exit Function
        If tblIniFin(iBand - 1)(0) = CVal Then
            getPosFromCVal = scaleIni
        Else
            getPosFromCVal = scaleIni + (((tblIniFin(iBand - 1)(0) - CVal) * scaleW / tblIniFin(iBand - 1)(3)))
        End If
    End Function

    ''' <summary>
    ''' Clicking the scale panel sets C directly from the clicked x pixel and then repaints
    ''' everything.
    ''' </summary>
    Private Sub Panel1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panel1.MouseClick
        If enUsoBtn Then Exit Sub
        Try
            state.curState.setC(CValFromMousePos(e.Location.X), True)
            dspAll()
        Catch ex As Exception
            bError = True
        Finally
            enUsoBtn = False
        End Try

    End Sub


    ''' <summary>
    ''' Can be called from a worker thread. Invoke re-runs dspDial on the UI thread, where the real
    ''' drawing in dspDialFrm takes place.
    ''' </summary>
    Public Sub dspDial()
        If Panel1.InvokeRequired Then
            Dim d As New dspDialDel(AddressOf dspDial)
            Invoke(d)
        Else
            dspDialFrm()
        End If
    End Sub
    Public Sub dspDialFrm()
        ' Nothing is redrawn while C and the band are unchanged.
        Static oldBand As Integer
        If oldTunningValue = state.curState.CVal AndAlso oldBand = state.cur_iBand Then Exit Sub
        If Not bStopPaso_x_1 Then
            ' These are the x pixels of the previous and the new C on the scale, each with a strip
            ' 7 pixels wide.
            Dim vi_Newloc() As Single = {getPosFromCVal(oldTunningValue), getPosFromCVal(state.curState.CVal)}
            Dim vi_OldLoc As New Rectangle(vi_Newloc(0), 0, 7, Panel1.Height)
            Dim vi_NewLoc2 As New Rectangle(vi_Newloc(1), 0, 7, Panel1.Height)
            Panel1.SuspendLayout()
            pbKnob.SuspendLayout()
            ' Mod binds tighter than the subtraction, so the index is (maxKnobImgs - 1) - (C Mod
            ' maxKnobImgs). Frames step backwards as C grows. For example, with 32 frames, C = 5
            ' gives frame 26.
            numKnobImg = maxKnobImgs - 1 - state.curState.CVal Mod maxKnobImgs
            ' Falls back to frame 0 when the image list holds fewer frames than maxKnobImgs.
            If numKnobImg >= ImageKnob.Images.Count Then numKnobImg = 0
            ctrKnob.BackgroundImage = ImageKnob.Images(numKnobImg)
            pbKnob.Refresh()
            ' The frequency and "pF" label bitmaps are built only when a band is selected;
            ' otherwise they are cleared.
            If state.cur_iBand <> Nothing Then
                bmpFr = Images.textToImage(getFr(state.curState.CVal, state.cur_iBand), 20, 150, Nothing, 0, 0, -1, curTab)
                bmpC = Images.textToImage(state.curState.CVal.ToString & "pF", 20, 80, Nothing, 0, 0, -1, curTab)
            Else
                bmpFr = Nothing
                bmpC = Nothing
            End If
            Panel1.Refresh()
            Panel1.ResumeLayout()
            pbKnob.ResumeLayout()
        End If
        ' The remembered values are updated even when bStopPaso_x_1 skipped the drawing, so a
        ' later call redraws only after a further change.
        oldTunningValue = state.curState.CVal
        oldBand = state.cur_iBand
    End Sub
    ''' <summary>
    ''' Same thread marshaling as dspDial. Invalidate queues a repaint instead of painting at once.
    ''' </summary>
    Public Sub panel1_refresh()
        If Panel1.InvokeRequired Then
            Dim d As New panel1_refresh_del(AddressOf panel1_refresh)
            Invoke(d)
        Else
            Panel1.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Central keyboard handler, guarded by enUsoBtn. Any Exit Sub inside the Try still runs the
    ''' Finally, which clears enUsoBtn.
    ''' </summary>
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Static t0 As New TimeSpan(Now.Ticks)
        If enUsoBtn Then Exit Sub

        Try
            ' An error left by an earlier handler closes the form on the next key press.
            If bError Then Me.Close() : Exit Sub
            enUsoBtn = True
            tbMemDummy.BackAlpha = 0
            With New TimeSpan(Now.Ticks - t0.Ticks)
                If .TotalMilliseconds < 50 Then
                End If
            End With

            ' Alt+F4 closes the form. Alt+Space toggles between a dialog border and no border.
            If e.KeyCode = Keys.F4 AndAlso e.Modifiers = Keys.Alt Then
                Me.Close()
            ElseIf e.Modifiers = Keys.Alt AndAlso e.KeyCode = Keys.Space Then
                If Not bCtrlBox Then ' bCtrlBox es false, Quiero q muestre el Box
                    bCtrlBox = Not bCtrlBox ' bControlBox=True
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
                Else ' bCtrlBox es True, Quiero q oculte el Box
                    bCtrlBox = Not bCtrlBox ' bControlBox=False
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                End If
                e.Handled = True
            End If
            ' Right lowers C by one step and Left raises it; for example, C = 100 with Paso = 2
            ' becomes 98. Timer1 is stopped while the change is sent, between conectar and
            ' desconectarDummy.
            If e.KeyCode = Keys.Right Then
                Try
                    Timer1.Stop()
                    conectar(False, False)
                    Dim actC As Integer = state.curState.CVal
                    state.curState.setC(actC - state.curState.Paso, True)
                    desconectarDummy()
                    Timer1.Start()
                Catch ex As Exception
                    bError = True
                End Try
            ElseIf e.KeyCode = Keys.Left Then
                Try
                    Timer1.Stop()
                    conectar(False, False)
                    Dim actC As Integer = state.curState.CVal
                    state.curState.setC(actC + state.curState.Paso, True)
                    desconectarDummy()
                    Timer1.Start()
                Catch ex As Exception
                    bError = True
                End Try
            ElseIf e.KeyCode = Keys.Up Then
                ' Up moves to the next step size. It finds the current Paso in vPaso and wraps to
                ' index 0 past the last button. An unknown Paso gives IndexOf = -1, which becomes
                ' 0. enUsoBtn is cleared first because pbStep_Click returns at once while it is
                ' set.
                If state.cur_iBand = Nothing Then Exit Sub
                Dim cent As Integer = state.curState.Paso
                cent = Array.IndexOf(vPaso, cent)
                cent += 1
                If cent > vpbStep.Length - 1 Then cent = 0
                enUsoBtn = False
                pbStep_Click(vpbStep(cent), Nothing)
            ElseIf e.KeyCode = Keys.Down Then
                ' Down cycles curTab2 through the positions after the memory boxes. With offset 15
                ' and 4 boxes (15..18), the presses give 19, 20, 21, and then Nothing (0).
                If state.cur_iBand = Nothing Then curTab2 = Nothing : Exit Sub
                Dim offset As Integer = 15
                If curTab2 <= offset + vtbTxtMem.Length - 1 Then
                    curTab2 = offset + vtbTxtMem.Length
                Else
                    curTab2 += 1
                    If curTab2 > offset + vtbTxtMem.Length - 1 + 2 + 1 Then curTab2 = Nothing
                End If
                dspAll()
            ElseIf e.KeyCode = Keys.F5 Then
                ' F5 stops Timer1, saves the tables with grabarTablas and restarts the timer
                ' through tmr1Start.
                Timer1.Stop()
                Dim iBand As Integer = state.cur_iBand
                grabarTablas()
                tmr1Start()
                e.Handled = True
            ElseIf e.KeyCode = Keys.F4 Then
                e.Handled = True
            ElseIf e.KeyCode = Keys.F6 Then
                Dim dlg As New dlg_Log : dlg.ShowDialog()
                e.Handled = True
            ElseIf e.KeyCode = Keys.F7 Then
            ElseIf e.KeyCode = Keys.F8 Then
                ' F8 and F9 reuse the menu click handler with the client or server menu item as
                ' sender.
                ToolStripMenuItem_Click(mnClient, Nothing)
                e.Handled = True
            ElseIf e.KeyCode = Keys.F9 Then
                ToolStripMenuItem_Click(mnServer, Nothing)
                e.Handled = True
            ElseIf e.KeyCode = Keys.F10 Then
                Try
                    ' F10 sends whatever the user typed as a raw CAT command string.
                    Dim s As String = InputBox("CAT Cmd=", "Send CAT command")
                    state.cat1.sendStringCmd(s, False)
                Catch ex As Exception
                    bError = True
                End Try
                e.Handled = True
            ElseIf e.KeyCode = Keys.F2 Then
                ' F2 opens the context menu as if the user had right-clicked at one third of the
                ' form's width, 50 pixels down.
                Dim [mE] As New MouseEventArgs(Windows.Forms.MouseButtons.Right, 1, Me.Width / 3, 50, 0)
                menuContexto(sender, [mE])
                e.Handled = True
            ElseIf e.KeyCode = Keys.F3 Then
                Try
                    Dim s As String = InputBox("Frequency (MHz)=", "Freq", "1.800")
                    Dim d As Double
                    ' The text is parsed as MHz with the us culture and converted to kHz; for
                    ' example, "7.05" becomes 7050. It is capped at 50000. Text that does not
                    ' parse changes nothing.
                    If Double.TryParse(s, Globalization.NumberStyles.Number, us, d) Then
                        d *= 1000
                        If d > 50000 Then d = 50000
                        enUsoBtn = False

                        SetFrOLD(d)
                        dspAll()
                    End If
                Catch ex As Exception
                    bError = True
                End Try
                e.Handled = True
            ElseIf e.KeyCode = Keys.Escape Then
                ' Escape sets bStopPaso_x_1, which makes knob moves and dial redraws stop.
                ' Choosing a step in pbStep_Click clears it again.
                bStopPaso_x_1 = True
            ElseIf e.KeyCode = Keys.Return Then
                Me.tbMemDummy.TabStop = False ' Para que se pierda el tab del lblDummy que recibe el foco
                Me.tbMemDummy.Focus()
                ' A nonzero curTab selects a button group by range: first the band buttons, then
                ' the attenuator buttons, then the antenna buttons (indexed as curTab - 12), then
                ' three positions for the preamp, one for Clear and one for Store, with Recall
                ' beyond that.
                If curTab Then
                    If curTab < vpbBands.Length + 1 Then
                        buttons_MouseDown(vpbBands(curTab - 1), Nothing)
                        buttons_MouseUp(vpbBands(curTab - 1), Nothing)
                    ElseIf curTab < vpbBands.Length + vpbAtt.Length + 1 Then
                        buttons_MouseDown(vpbAtt(curTab - 1 - vpbBands.Length), Nothing)
                        buttons_MouseUp(vpbAtt(curTab - 1 - vpbBands.Length), Nothing)
                    ElseIf curTab < vpbBands.Length + vpbAtt.Length + vpbAnt.Length + 1 Then
                        buttons_MouseDown(vpbAnt(curTab - 12), Nothing)
                        buttons_MouseUp(vpbAnt(curTab - 12), Nothing)
                    ElseIf curTab < vpbBands.Length + vpbAtt.Length + vpbAnt.Length + 4 Then
                        buttons_MouseDown(pbPreAmpl, Nothing)
                        buttons_MouseUp(pbPreAmpl, Nothing)
                    ElseIf curTab < vpbBands.Length + vpbAtt.Length + vpbAnt.Length + 4 + 1 Then
                        pbClear_Click(pbClear, Nothing)
                    ElseIf curTab < vpbBands.Length + vpbAtt.Length + vpbAnt.Length + 4 + 2 Then
                        pbStore_Click(pbClear, Nothing)
                    Else
                        pbRecall_Click(pbClear, Nothing)
                    End If
                End If
            ElseIf e.KeyCode = Keys.Tab Then
                ' Tab positions below 7 are buttons, and positions from offset upward are the
                ' memory text boxes. Forward tabbing jumps from 7 straight to offset, and going
                ' past the last box resets curTab to Nothing (0) and gives focus to the dummy box.
                Static offset As Integer = 15
                Dim i As Integer
                ' Before curTab moves, every memory box loses its tab stop and focus.
                For i = 0 To vtbTxtMem.Length - 1
                    Me.vtbTxtMem(i).TabStop = False
                    vtbTxtMem(i).lostfocus()
                Next
                If e.Modifiers = Keys.Shift OrElse e.Modifiers = Keys.LShiftKey Then
                    If curTab > 0 Then
                        curTab -= 1
                        ' Backward, positions 8 to 14 are pulled down to 6, as forward skips 7, and
                        ' from 0 it wraps to the last memory box.
                        If curTab > 0 + 7 AndAlso curTab < offset Then curTab = 6
                    Else
                        curTab = offset + vtbTxtMem.Length - 1
                    End If
                Else
                    curTab += 1
                    If curTab = 0 + 7 Then curTab = offset
                    If curTab > offset + vtbTxtMem.Length - 1 Then
                        Me.tbMemDummy.TabStop = False ' Para que se pierda el tab del lblDummy que recibe el foco
                        Me.tbMemDummy.Focus()
                        curTab = Nothing
                    End If
                End If
                ' Only positions that land on a memory box focus that box. The two positions just
                ' past the last box take no focus action, and button positions return focus to the
                ' dummy box.
                If curTab > offset - 1 Then
                    If curTab <= offset + vtbTxtMem.Length - 1 + 2 Then
                        If curTab > offset + vtbTxtMem.Length - 1 + 1 Then
                        ElseIf curTab > offset + vtbTxtMem.Length - 1 + 0 Then
                        Else
                            vtbTxtMem(curTab - offset).Focus()
                        End If
                    End If
                Else
                    Me.tbMemDummy.TabStop = False ' Para que se pierda el tab del lblDummy que recibe el foco
                    Me.tbMemDummy.Focus() ' Para que recibe el foco el lblDummy
                    Me.tbMemDummy.lostfocus()
                End If
                dspAll()
            End If


        Catch ex As Exception
            bError = True
        Finally
            enUsoBtn = False
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' The frequency goes out in Hz (kHz × 1000) through FA. The loop then waits about 300 ms while
    ''' still pumping window messages. After that, C is parsed from three characters of the CP reply
    ''' starting at position 3, and the band from character 3 of the BN reply. If either parse
    ''' fails, the method returns before changing the band.
    ''' </summary>
    Public Sub setFr(ByVal frEnKHz As Double) ' Call from thread SetFr
        If enUsoBtn Then Exit Sub
        Try
            conectar(False, False)
            state.cat1.FA(frEnKHz * 1000)
            For i As Integer = 1 To 3
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Next
            Dim _CP As String
            Dim iC As Integer
            Dim s As String = ""
            state.cat1.FA(-1)
            desconectarDummy()
            ' For example, 7050 kHz is shown as "7.050 MHz".
            lblFr.Text = String.Format(us, "{0:##.##0 MHz}", frEnKHz / 1000)

            s = ""
            Dim iBand As Integer
            conectar(False, False)
            _CP = state.cat1.CP(-1)
            desconectarDummy()
            If Not Integer.TryParse(Mid(_CP, 3, 3), iC) Then Exit Sub
            s = state.cat1.BN(-1)
            If Not Integer.TryParse(Mid(s, 3, 1), iBand) Then Exit Sub
            conectar(False, False)
            state.setBand(iBand, False)
            desconectarDummy()
            conectar(False, False)
            state.curState.Paso = 2 ' 1.6pf
            state.bandas(iBand).setC(iC, False)
            desconectarDummy()

        Catch ex As Exception
            bError = True
            ' Unlike the other handlers, this one also shows the full exception to the user.
            MsgBox(ex.ToString)
        Finally
            enUsoBtn = False
        End Try
    End Sub

    ''' <summary>
    ''' The point is built from the sender's location plus the click offset. For a child control,
    ''' the form's Left and Top are added as well so the menu opens near the click. Because sender
    ''' is late-bound through .location and .name, any failure is swallowed.
    ''' </summary>
    Public Sub menuContexto(ByVal sender As Object, ByVal e As MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim p As Point = CType(sender.location, Point)
                p = Point.Add(p, New Size(e.X, e.Y))
                If LCase(sender.name) <> LCase(Me.Name) Then p = Point.Add(p, New Size(Me.Left, Me.Top))
                Me.mnContext.Show(p)
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Presses are ignored while bPTT is set or before initiated. A right button shows the context
    ''' menu, and a knob press stops before the window-drag setup.
    ''' </summary>
    Public Sub Form1_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseDown, ctrKnob.MouseDown
        If bPTT Then Exit Sub
        If Not initiated Then Exit Sub
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                menuContexto(sender, e)
                Exit Sub
            End If
            If state.cur_iBand = Nothing Then
            End If

            If LCase(sender.name) = "ctrknob" Then Exit Sub

            enUso = -1
            ' In a single-line If, every statement joined by colons after Else belongs to the
            ' Else. A press in the top 30 pixels starts a window drag; any other press cancels it
            ' and clears the remembered directions.
            If e.Y < 30 Then coordMouseOld = New Point(e.X, e.Y) Else coordMouseOld = New Point(-1, -1) : coordSgnYOld = 0 : coordSgnXOld = 0
        Catch ex As Exception
        Finally
            enUso = Nothing
        End Try
    End Sub

    Private Sub Form1_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseUp
        coordMouseOld = New Point(-1, -1)
    End Sub
    Private Sub Form1_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseLeave
        coordMouseOld = New Point(-1, -1)
    End Sub

    ''' <summary>
    ''' The form moves by the pointer's movement since the last event; for example, from (10,5) to
    ''' (13,4) it moves 3 right and 1 up. If either axis reverses its last nonzero direction, that
    ''' event is skipped and the remembered signs are cleared.
    ''' </summary>
    Private Sub Form1_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseMove
        If coordMouseOld.X <> -1 Then
            If enUso Then Exit Sub
            Dim coordMouseNew As Point = e.Location
            enUso = 1
            Dim coordFormOld As Point = Me.DesktopLocation
            coordDif = New Point(coordMouseNew.X - coordMouseOld.X, coordMouseNew.Y - coordMouseOld.Y)
            If (coordSgnYOld <> 0 AndAlso Math.Sign(coordDif.Y) = -coordSgnYOld) OrElse (coordSgnXOld <> 0 AndAlso Math.Sign(coordDif.X) = -coordSgnXOld) Then
                coordSgnYOld = 0 : coordSgnXOld = 0
            Else
                coordSgnYOld = Math.Sign(coordDif.Y) : coordSgnXOld = Math.Sign(coordDif.X)
                Dim coordFormNew As Point = New Point(coordFormOld.X + coordDif.X, coordFormOld.Y + coordDif.Y)
                ' If the form has moved almost off its working area (left edge within 50 pixels of
                ' the right side, top within 10 pixels of the bottom, right edge under 100, or top
                ' above 0), it is put back at (100,100) and the drag ends.
                If Me.Left + 50 > Screen.GetWorkingArea(coordFormOld).Right Then Me.Location = New Point(100, 100) : coordMouseOld = New Point(-1, -1) : Exit Sub
                If Me.Top + 10 > Screen.GetWorkingArea(coordFormOld).Bottom Then Me.Location = New Point(100, 100) : coordMouseOld = New Point(-1, -1) : Exit Sub
                If Me.Right - 100 < 0 Then Me.Location = New Point(100, 100) : coordMouseOld = New Point(-1, -1) : Exit Sub
                If Me.Top < 0 Then Me.Location = New Point(100, 100) : coordMouseOld = New Point(-1, -1) : Exit Sub
                Me.DesktopLocation = coordFormNew
            End If
            coordMouseOld = New Point(coordMouseNew.X, coordMouseNew.Y)
        End If
        enUso = Nothing
    End Sub

    Private Sub Form1_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseDoubleClick
    End Sub

#Region " Botones del form "
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnMinimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMinimize.Click
        ' The Fixed3D border is set together with minimizing the form.
        Me.WindowState = FormWindowState.Minimized ' Para que muestre el Taskbar, minimize
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Fixed3D
    End Sub

    ''' <summary>
    ''' The clicked button's name gives its index in vpbStep, and vPaso is read at that same index,
    ''' so the two arrays must be parallel. Nothing changes unless conectar(False, True) succeeds.
    ''' Choosing a step also clears the stop set by Escape.
    ''' </summary>
    Public Sub pbStep_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbStep10.Click, pbStep5.Click, pbStep2.Click, pbStep1.Click
        If enUsoBtn Then Exit Sub
        Try
            Dim i As Integer
            For i = 0 To vpbStep.Length - 1
                If vpbStep(i).Name = CType(sender, PictureBox).Name Then Exit For
            Next
            If Not conectar(False, True) Then Exit Sub
            bStopPaso_x_1 = False
            state.curState.Paso = vPaso(i)
            dspAll()
        Catch ex As Exception
            bError = True
        Finally
        End Try
    End Sub

#End Region
End Class
