' Sets up the main window of a program that drives a USB serial device, and manages its
' connection. Form1_Load builds the memory text boxes and the picture-box arrays, creates rs
' before state, loads the saved memories and starts the timers. conectar, desconectar and the USB
' attach/remove handlers open and close the serial link and share bIsConnected, bError, bConnLost
' and the retry counters. enUsoBtn is the one-at-a-time flag: conectar refuses to run while it is
' set, and callers clear or hold it around their own work. The rest redraws the step, memory and
' LED pictures and turns mouse-wheel motion into stepped changes of the current value.
Imports System.Threading
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ZBobb
Imports xjjh

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mi = Me

        '-----   log file
        Dim fecha As DateTime = New DateTime(Now.Ticks)
        ' Marks each program start in the log with the long date and time, so separate runs can be
        ' told apart.
        logfile(Nothing, "------------- START ------------" & fecha.ToLongDateString & " " & fecha.ToLongTimeString)
        '---

        Me.Controls.Remove(Panel1)

        'memoria--------------------------- memoria ------
        Dim i As Integer

        ' Memory boxes are stacked down from (545, 276) at 27-pixel spacing; with five boxes the y
        ' values are 276, 303, 330, 357 and 384.
        Dim x As Integer = 445 + 100
        Dim y As Integer = 276
        Dim yInc As Integer = 27

        'dummy para ganar foco y poder inic x Down los text box
        tbMemDummy = New AlphaBlendTextBox
        ' The invisible dummy box (alpha 0, black on black, no border) sits 100 px right of and 30
        ' px above the first memory box. It takes the focus at startup so that no visible memory
        ' box holds it, and it shares tbMem_KeyDown with them.
        tbMemDummy.Location = New Point(x + 100, y - 30)
        tbMemDummy.BackAlpha = 0
        tbMemDummy.BackColor = Color.Black
        tbMemDummy.ForeColor = Color.Black
        tbMemDummy.BorderStyle = BorderStyle.None
        tbMemDummy.TabStop = False
        Me.Controls.Add(tbMemDummy)
        AddHandler tbMemDummy.KeyDown, AddressOf tbMem_KeyDown

        '- CREACION DE TEXBOXES DE LAS MEMORIAS---------------
        For i = 0 To vtbTxtMem.Length - 1

            vtbTxtMem(i) = New AlphaBlendTextBox
            With vtbTxtMem(i)

                .Location = New Point(x, y)
                .TabStop = False
                .BorderStyle = BorderStyle.None
                .Font = New Font("Arial Black", 12, FontStyle.Regular, GraphicsUnit.World)
                ' Each box is widened 25 px beyond its default width.
                .Width = .Width + 25
            End With
            y += yInc
            Me.Controls.Add(vtbTxtMem(i))

            AddHandler vtbTxtMem(i).KeyDown, AddressOf tbMem_KeyDown
            AddHandler vtbTxtMem(i).TextChanged, AddressOf tbMem_TextChanged

            ' Only indices 0 to 4 get the named aliases tbMem1..tbMem5; any higher index is
            ' reachable only through vtbTxtMem.
            Select Case i
                Case 0
                    tbMem1 = vtbTxtMem(i)
                Case 1
                    tbMem2 = vtbTxtMem(i)
                Case 2
                    tbMem3 = vtbTxtMem(i)
                Case 3
                    tbMem4 = vtbTxtMem(i)
                Case 4
                    tbMem5 = vtbTxtMem(i)
            End Select

            Me.Controls.Add(vtbTxtMem(i))
        Next


        'Creación de vectores con picture box
        vpbBands = New PictureBox() {pbBandByPass, pbBandA, pbBandB, pbBandC, pbBandD, pbBandE, pbBandF}
        ' The order of these arrays matters: dspPictBoxes indexes them directly with the band
        ' number, the Att and Ant values and the step position, so index 0 of vpbBands is the
        ' bypass band.
        vpbAtt = New PictureBox() {pbAtt0, pbAtt6, pbAtt12, pbAtt18}
        vpbStep = New PictureBox() {pbStep1, pbStep2, pbStep5, pbStep10}
        vpbMem = New PictureBox() {pbMem1, pbMem2, pbMem3, pbMem4, pbMem5}
        vpbAnt = New PictureBox() {pbAnt1, pbAnt2}

        'variable para mantener la cantidad de imgs del knob de volumen
        maxKnobImgs = ImageKnob.Images.Count
        'sobre de esta pb se dibujará el knob
        pbKnob = ctrKnob


        '-------
        initiated = True

        '-----    Lee tablas de frecuencia
        setFrTable()

        '---- estado ----
        'hay que crear castPort antes porque se usa en el constructor de estado
        rs = New RS232(Me)
        ' estado is created after rs, as the comment above requires.
        state = New estado(Me)

        'transpariencia :D
        Panel2 = New C_Panel(Me, Panel1.Width, Panel1.Height, Panel1.Location)
        ' From here on, Panel1 refers to the C_Panel built from the old panel's size and location;
        ' the old panel was already taken out of Controls at the start of Load.
        Panel1 = Panel2
        '----------

        'vector de cajas de texto
        vpbTxt = New PictureBox() {pbBA, pbBB, pbBC, pbBD, pbBC, pbBD, pbBE}

        ' LEDs start over the first band, attenuator and antenna buttons, 7 px in from the left
        ' edge and aligned to the bottom; dspPictBoxes later moves them with the same offsets.
        pbLedBand.Location = New Point(vpbBands(0).Location.X + 7, vpbBands(0).Bottom - pbLedBand.Height)
        pbLedAtt.Location = New Point(vpbAtt(0).Location.X + 7, vpbAtt(0).Bottom - pbLedBand.Height - 2)
        pbLedAnt.Location = New Point(vpbAnt(0).Location.X + 7, vpbAnt(0).Bottom - pbLedAnt.Height - 2)


        'es tan solo informacion de estado
        state.frm = Me

        'la banda bypass (por ejemplo) son los valores mínimos 
        state.setBand(0, True)


        '_----------
        ArchivoLeer()
        Dim svars As String

        Try
            ' If reading the memories fails for any reason, the empty string skips parsing and
            ' state keeps the defaults set by setBand(0).
            svars = Memories.readMemoriesString
        Catch ex As Exception
            svars = ""
        End Try

        ' A nonzero Length converts to True, so only a non-empty string is parsed.
        If svars.Length Then
            'memorias (setean valores default si no leyó uno bueno)
            Try
                state.parseAllMemories(svars)
            Catch ex As Exception

            End Try
        End If

        'transfiere los valores obtenidos a la ventan y 
        'fijas los valores por defecto
        dspAll()


        '-- si no se conecta re intenta cada seg.
        If Not RS232.xj.IsOpen Then
            ' With no open port at startup, a status form labelled "off" is created and TmrStart
            ' is started with a 50 ms interval.
            devStatus = New formDevStatus
            devStatus.lbltxt = "off"
            TmrStart.Interval = 50
            TmrStart.Start()
        End If

        'FORM BORDERLESS
        MyBase.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        ' The window is made borderless, with no control box and no minimize or maximize buttons.
        MyBase.WindowState = FormWindowState.Normal
        MyBase.ControlBox = False
        MyBase.MinimizeBox = False
        MyBase.MaximizeBox = False

        tbMemDummy.Visible = False
        ' tbMemDummy is hidden before it is given the focus.
        tbMemDummy.Focus()

        'xjUsb
        '------------------
        If USBPort Is Nothing Then
            ' The USB watcher is created only once; registering with Me routes device attach and
            ' remove notifications to the two handlers below.
            USBPort = New xjjh.USBClass
            DP = New xjjh.USBClass.DeviceProperties
            AddHandler USBPort.USBDeviceAttached, AddressOf USBPort_USBDeviceAttached
            AddHandler USBPort.USBDeviceRemoved, AddressOf USBPort_USBDeviceRemoved
            USBPort.RegisterForDeviceChange(True, Me)
        End If

        tmr1Start()

        ' Sends a Tab keystroke to move the focus on from the dummy box.
        SendKeys.Send("{tab}")
    End Sub


    ''' <summary>
    ''' Returns True if already connected, if the port opens, or after more than three straight
    ''' calls that find no device (prueba set). Returns False while another call holds enUsoBtn or
    ''' after a failed open. Once bError is set or the failures pass the limit, the next call closes
    ''' the form. enUsoBtn is put back to its entry value in Finally.
    ''' </summary>
    Public Function conectar(ByVal bDspMsg As Boolean, Optional ByVal bStart_Timer1 As Boolean = True) As Boolean
        Dim bRet As Boolean = False
        Dim bEnUsoOld = enUsoBtn
        If enUsoBtn Then Return False

        ' nIntentos grows on each failed open, so the call after the fourth failure (nIntentos =
        ' 4) closes the form.
        If bError OrElse nIntentos > 3 Then
            bError = True
            Me.Close()
            Return False
        End If

        '1 a la vez
        enUsoBtn = True

        If bIsConnected Then
            enUsoBtn = bEnUsoOld
            Return True
        End If

        Try
            ' Polling stops while connecting and restarts only on success, and then only when
            ' bStart_Timer1 is True.
            Timer1.Stop()
            ' GetUSBDevice looks up the device by VID/PID and fills DP with its properties.
            Dim bDevice = USBClass.GetUSBDevice(VID, PID, DP, True)

            If bDevice Then

                Dim xComPort() As String = {DP.COMPort}
                If bDspMsg = False Then xComPort = Nothing

                xComPort = Nothing
                If rs.Open(xComPort) = False Then
                    nIntentos += 1
                    If nIntentos > 10 Then
                        logfile(Nothing, "nItentots=" & nIntentos.ToString)
                        Me.Close()
                    End If

                    'msg
                    bIsConnected = False

                    If bDspMsg Then
                        MsgBox("Can't open the device." & vbNewLine & "Try unplugging and pluggind again the Usb cable.", MsgBoxStyle.Exclamation, "Error")
                    End If
                Else
                    '----- conectó--------

                    If USBPort Is Nothing Then
                        Try
                        Catch ex As Exception

                        End Try
                    End If

                    bIsConnected = True

                    devStatus = New formDevStatus
                    devStatus.lbltxt = ""
                    TmrStart.Interval = 50
                    TmrStart.Start()


                    ' A successful open clears bErr(-1) and resets both retry counters and prueba.
                    RS232.bErr(-1) = False
                    nIntentos = 0
                    nIntentosGnral = 0
                    prueba = False

                    If Not IsNothing(state) Then
                        'durante el tmr1 se puede perder la conexión momentáneamente
                        'de manera que state no se inic en x_renglon si porque se 
                        'desconecta justo en ese momento
                        state.setBand(0, True)
                    End If

                    If bStart_Timer1 Then tmr1Start()

                    bRet = True
                End If
            Else
                '---- NO HAY DISP
                bIsConnected = False

                If bDspMsg Then MsgBox("Device seems to be unplugged.")

                ' nIntentosGnral counts calls that found no device. On the fourth one it reaches
                ' 4, so prueba is set and True is returned even though bIsConnected stays False.
                nIntentosGnral += 1
                If nIntentosGnral > 3 Then
                    prueba = True
                    bRet = True
                End If
            End If
        Catch ex As Exception
            ' An exception is logged and sets bError, so the next conectar call closes the form.
            logfile(ex, "")
            bError = True
        Finally
            enUsoBtn = bEnUsoOld
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Marks the link down and stops polling. tareasClose runs whether or not the device is still
    ''' found, and lookup errors are ignored. Only while state exists and the port is still open
    ''' does it select band 1, call cat1.CP(0) and then return to band 0, the bypass band.
    ''' </summary>
    Sub desconectar()
        Try

            bIsConnected = False

            Timer1.Stop()

            ' Waits 10 ms after stopping Timer1 and before closing tasks.
            Thread.Sleep(10)

            Try
                Dim bDevice = USBClass.GetUSBDevice(VID, PID, DP, True)
                If bDevice = False Then
                    tareasClose()
                Else
                    tareasClose()
                End If
            Catch ex As Exception
            End Try

            If state Is Nothing Then Exit Sub
            If RS232.xj.IsOpen = False Then Exit Sub

            state.setBand(1, True)
            state.cat1.CP(0)

            state.setBand(0, True)

        Catch ex As Exception
            logfile(ex, "")
            bError = True
        End Try
    End Sub

    ''' <summary>
    ''' Sets bErr(1) so that, per the comment below, the next cycle disconnects through rs, then
    ''' stops polling and closes the port inside a lock.
    ''' </summary>
    Sub desconectarDummy2()

        'en el próximo ciclo va a des-conectar desde el rs

        Try

            RS232.bErr(1) = True

            Timer1.Stop()

            SyncLock "desconDummy2"
                RS232.xj.close()
            End SyncLock

        Catch ex As Exception
            logfile(ex, "")
        End Try

    End Sub

    '-----------------
    Sub desconectarDummy()
    End Sub

    ''' <summary>
    ''' Clears enUsoBtn so that conectar is not refused, then connects without a message and without
    ''' restarting Timer1. After a Yes answer it writes the tables through Tablas, sized for up to
    ''' 90 lines. Success reloads the frequency tables and restarts polling. Failure flags bErr(20)
    ''' or bErr(21), closes the port and sets bError, so the next conectar closes the form.
    ''' </summary>
    Sub grabarTablas()

        Timer1.Stop()

        enUsoBtn = False

        If conectar(False, False) = False Then
            MsgBox("There is no conection to the device.")
            Exit Sub
        End If

        ' enUsoBtn stays set while the question is shown, so wheel steps and other conectar calls
        ' are refused in the meantime.
        enUsoBtn = True

        'msg
        Dim result As DialogResult = MsgBox("Write calibration tables?", MsgBoxStyle.Question + MsgBoxStyle.YesNo)
        If result <> DialogResult.Yes Then
            enUsoBtn = False
            tmr1Start()
            Exit Sub
        End If
        Const LINEAS_MAX = 90

        Dim r As Tablas = New Tablas(Me, LINEAS_MAX)

        Try
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            Dim i As Integer = 0

            Timer1.Stop()
            ' A 200 ms pause plus DoEvents lets pending work and messages drain before the write
            ' starts.
            Thread.Sleep(200)
            Application.DoEvents()

            'hay que controlar si es reentrante...
            enUsoBtn = False

            ' i is passed to grabar and, on failure, logged as nErr.
            If r.grabar(i) Then
                Me.Cursor = System.Windows.Forms.Cursors.Default
                MsgBox("Write tables succeeded.", MsgBoxStyle.Information)

                ' A successful write reloads the frequency tables so the new values take effect
                ' right away.
                setFrTable()
                tmr1Start()

                enUsoBtn = False
            Else
                logfile(Nothing, "Error while writting tables, nErr=" & i.ToString)
                Me.Cursor = System.Windows.Forms.Cursors.Default
                MsgBox("Error while writting tables.")
                RS232.bErr(20) = True
                desconectarDummy2()
                bError = True
            End If

        Catch ex As Exception
            logfile(ex, "")
            Me.Cursor = System.Windows.Forms.Cursors.Default
            RS232.bErr(21) = True
            desconectarDummy2()
            bError = True
            Exit Sub
        End Try

    End Sub
    '--------------------------------------------------
    '           USB EVENTS


    '-----------------------------
    Private Sub USBPort_USBDeviceAttached(ByVal sender As Object,
                                            ByVal e As xjjh.USBClass.USBDeviceEventArgs)

        ' Does nothing if already connected. A message is shown only when an earlier removal set
        ' bConnLost, so a first plug-in stays silent.
        Try

            '---- YA ESTA CONECTADO: NO SIGA---- ---- Return; no hace nada.
            If bIsConnected Then
                Exit Sub
            End If

            Dim bDevice = USBClass.GetUSBDevice(VID, PID, DP, True)
            If bDevice Then

                Dim bDspMsg = False
                If bConnLost Then
                    bDspMsg = True
                End If

                If conectar(bDspMsg) Then
                    Try
                        bStopPaso_x_1 = False
                        ' Reconnection resets to band 0 and clears bStopPaso_x_1; any error here
                        ' is ignored so that polling still restarts below.
                        state.setBand(0, True)
                    Catch ex As Exception
                    End Try

                    ' conectar can return True without a connection (the prueba path), in which
                    ' case the status form is shown again.
                    If bIsConnected = False Then
                        RS232.bErr(-1) = False
                        devStatus = New formDevStatus
                        devStatus.lbltxt = ""
                        TmrStart.Interval = 50
                        TmrStart.Start()
                    End If

                    Try
                        Application.DoEvents()
                        tmr1Start()
                    Catch ex As Exception
                    End Try
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub


    '-----------------------
    Private Sub USBPort_USBDeviceRemoved(ByVal sender As Object,
                                        ByVal e As xjjh.USBClass.USBDeviceEventArgs)
        ' The Static flag drops a second removal event while one is still being handled; Finally
        ' clears it again.
        Static inProcess As Boolean = False
        If inProcess Then Exit Sub

        Try
            'NO debe caer dos veces
            inProcess = True
            bIsConnected = False
            ' bConnLost makes the next attach show its messages.
            bConnLost = True  ' el connect coloca en false.

            Timer1.Stop()

            bIsConnected = False

            Try
            Catch ex As Exception
            End Try

            'hay que prevenir excepciones en closing con "inprocess" y 
            'botón de accept disabled..
            devStatus = New formDevStatus
            devStatus.lbltxt = "off"
            TmrStart.Interval = 50
            TmrStart.Start()


        Catch ex As Exception
            logfile(ex, "")
        Finally
            ' Always runs, even after an exception: it resets state to band 0, refreshes the
            ' display and closes the port if it is still open.
            Try
                If Not state Is Nothing Then
                    state.setBand(0, False)
                    dspAll()
                End If

                SyncLock "removed"
                    If RS232.xj.IsOpen Then RS232.xj.close()

                End SyncLock
            Catch ex As Exception
            End Try
            inProcess = False
        End Try
    End Sub


    '-----------------------
    '------------------
    '-----------------------
    Public Sub dspPictBoxes()
        'ALL son estáticos
        Try
            ' A single loop over the seven bands also fills the shorter step, memory and text-box
            ' arrays, each guarded by its own length check.
            If Not initiated Then Exit Sub

            'vpbBands tienen las imagenes
            Dim i As Integer
            For i = 0 To vpbBands.Length - 1


                'Pasos -----------
                If i < vpbStep.Length Then
                    ' Maps step position to step size: 0→1, 1→2, 2→5, 3→10. The picture whose size
                    ' equals curState.Paso shows step_on; for example, Paso = 5 lights index 2.
                    Dim paso As Integer = -1
                    Select Case i
                        Case 0
                            paso = 1
                        Case 1
                            paso = 2
                        Case 2
                            paso = 5
                        Case 3
                            paso = 10
                    End Select

                    If state.curState.Paso <> paso Then
                        vpbStep(i).Image = My.Resources.step_off
                    Else
                        vpbStep(i).Image = My.Resources.step_on
                    End If
                End If


                '---- Memorias------
                If i < vpbMem.Length Then
                    ' Image 0 marks an empty memory slot and image 1 a stored one.
                    If state.memory(i) Is Nothing Then
                        vpbMem(i).Image = ImageMemBand.Images(0)
                    Else
                        vpbMem(i).Image = ImageMemBand.Images(1)
                    End If
                End If

                '---tb memories-----
                If i < vtbTxtMem.Length AndAlso Not state Is Nothing AndAlso Not state.memory(i) Is Nothing Then
                    vtbTxtMem(i).Text = state.memory(i).txt
                ElseIf i < vtbTxtMem.Length Then
                    vtbTxtMem(i).Text = ""
                End If
            Next


            'LEDS
            i = state.cur_iBand
            ' The band LED is placed over the current band with the same offsets used in Load.
            pbLedBand.Location = New Point(vpbBands(i).Location.X + 7, vpbBands(i).Bottom - pbLedBand.Height)

            ' Band 0 (bypass) hides the amplifier and attenuator LEDs and clears bmpFr and bmpC.
            If state.cur_iBand = 0 Then
                pbLedAmp.Visible = False
                pbLedAtt.Visible = False
                bmpFr = Nothing
                bmpC = Nothing
            Else
                pbLedAmp.Visible = True
                ' The band's Att value is used directly as an index into vpbAtt, so it must be
                ' 0–3; Ant likewise must be 0 or 1 for vpbAnt.
                i = state.bandas(state.cur_iBand).Att
                pbLedAtt.Location = New Point(vpbAtt(i).Location.X + 7, vpbAtt(i).Bottom - pbLedBand.Height)


                If state.bandas(state.cur_iBand).Ampl <> 0 Then
                    pbLedAmp.Visible = True
                Else
                    pbLedAmp.Visible = False
                End If
            End If
            i = state.bandas(state.cur_iBand).Ant

            pbLedAnt.Location = New Point(vpbAnt(i).Location.X + 7, vpbAnt(i).Bottom - pbLedAnt.Height - 2)

        Catch ex As Exception
            logfile(ex, "")
        End Try

    End Sub
    '--------
    Private Sub Form1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        ' The Static timestamps persist across calls. tx0 is set on the very first call, so that
        ' first event is always dropped by the 100 ms check below.
        Static tx0 As New TimeSpan(Now.Ticks)

        Static iDelta As Integer = 0

        Static tLastX As New TimeSpan(0)
        Dim haceX As TimeSpan = New TimeSpan(Now.Ticks - tLastX.Ticks)

        If tLastX.Ticks Then
            If haceX.TotalMilliseconds < 5 Then 'historia 10
            End If
        End If

        tLastX = New TimeSpan(Now.Ticks)


        'acumula velocid
        Dim tx As TimeSpan = New TimeSpan(Now.Ticks - tx0.Ticks)
        ' Events that arrive within 100 ms of the last processed step are dropped, which limits
        ' the step rate.
        If tx.TotalMilliseconds < 100 Then   'historia 20 mín est 100
            'espera a la señal idle
            Exit Sub
        End If


        If bStopPaso_x_1 Then
        End If

        'De más está decir que sólo puede funcionar x uno a la vez
        '1.- click up
        '2.- evento tick

        '¿que pasa si el delta se invierte? 

        If iDelta Then
            Exit Sub
        End If


        Try
            bStopPaso_x_1 = False
            enUsoBtn = True

            ' The step count is the delta divided by 120, with at least 1. For example, 120→1 and
            ' 360→3, while 60 gives 0.5, which VB rounds to 0 and is then forced to 1. Wheel up
            ' subtracts Paso×steps from CVal: with Paso 5 and delta 240, CVal drops by 10.
            iDelta += e.Delta

            If iDelta > 0 Then
                'sumar
                Try
                    conectar(False, True)
                    Dim iVel As Integer = iDelta / 120
                    If iVel = 0 Then iVel = 1
                    'su satula o resta pasos por la vel
                    state.curState.setC(state.curState.CVal - (state.curState.Paso * iVel), True)
                    desconectarDummy()
                Catch ex As Exception
                    bError = True
                End Try
            ElseIf iDelta < 0 Then
                'restar
                Try
                    conectar(False, True)
                    Dim iVel As Integer = (-iDelta) / 120
                    If iVel = 0 Then iVel = 1
                    ' Wheel down adds Paso×steps to CVal instead.
                    state.curState.setC(state.curState.CVal + (state.curState.Paso * iVel), True)
                    desconectarDummy()
                Catch ex As Exception
                    bError = True
                End Try
            End If
            iDelta = 0
            dspAll()
            ' tx0 is reset only after a processed step, so the 100 ms window counts from the end
            ' of the last change.
            tx0 = New TimeSpan(Now.Ticks)

        Catch ex As Exception
            bError = True
        Finally
            enUsoBtn = False
        End Try


    End Sub

    ''' <summary>
    ''' Finds the index by matching the control name and draws "x" plus vPaso at that index. The
    ''' last entry is drawn 3 px further left, leaving room for a longer label.
    ''' </summary>
    Private Sub Step_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbStep1.Paint, pbStep2.Paint, pbStep5.Paint, pbStep10.Paint
        Dim p As PictureBox = DirectCast(sender, PictureBox)

        Dim i As Integer
        For i = 0 To vpbStep.Length - 1
            If vpbStep(i).Name = p.Name Then Exit For
        Next

        ' The Static font is created once and reused for every paint.
        Static f As New Font("Arial", 10, FontStyle.Bold)
        If i = vPaso.Length - 1 Then

            e.Graphics.DrawString("x" & vPaso(i).ToString, f, Brushes.White, New Point(2, 7))
        Else
            e.Graphics.DrawString("x" & vPaso(i).ToString, f, Brushes.White, New Point(5, 7))
        End If

    End Sub

    Private Sub MemBand_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbMem1.Paint, pbMem2.Paint, pbMem3.Paint, pbMem4.Paint, pbMem5.Paint
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        ' The memory number comes from the last character of the control name; for example, pbMem3
        ' gives 3.
        Dim i As Integer = Integer.Parse(Strings.Right(p.Name, 1))

        Static f As New Font("Arial", 10, FontStyle.Bold)
        e.Graphics.DrawString(i.ToString, f, Brushes.White, New Point(3, -2))

    End Sub


    ''' <summary>
    ''' A right click opens the context menu. A left click starts a knob drag and records the screen
    ''' position of the mouse in KnobPos.
    ''' </summary>
    Private Sub ctrKnob_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ctrKnob.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            menuContexto(sender, e)
            Exit Sub
        End If

        bKnobDrag = True
        KnobPos = New Point(CType(Control.MousePosition, Size))
    End Sub

    Private Sub ctrKnob_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctrKnob.MouseLeave
        ' Leaving the knob ends any drag, so a drag cannot continue outside the control.
        bKnobDrag = False
    End Sub

End Class
