' Holds one band's settings (att1, ant1, paso1, ampl1, Cval1 and free text), turns them into a
' "||"-joined string and parses that string back. The Att, Ant, Paso and Ampl setters store a
' value, send it through parent.cat1 (connecting first if the serial port is closed), then call
' verifyC_and_Dsp and refresh the form. setC fills the shared setCobj1 and calls setC2, which
' clamps the target to the Form1.tblIniFin limits and, when Paso is 1, walks Cval1 one unit at a
' time, validating and displaying each value. Band index 0 acts as a placeholder, and most setters
' ignore it.
Imports System.Threading

Public Class estadoBanda
    Private att1 As Integer
    Private ant1 As Integer
    ''' <summary>
    ''' Step used by AddToC. setC2 only walks unit by unit when this is 1. The constructor replaces
    ''' the default 2 with -1 for band 0.
    ''' </summary>
    Private paso1 As Integer = 2
    Private ampl1 As Integer
    Private Cval1 As Integer
    Private iBanda As Integer
    Private parent As estado
    Private ts As New TimeSpan(Now.Ticks)
    Public txt As String
    Private t As New Threading.Thread(AddressOf setC2)
    ''' <summary>
    ''' Shared by every instance. setC2 waits up to 39 ms on it, skips the move if it becomes
    ''' signaled, and resets it afterwards in both cases.
    ''' </summary>
    Public Shared mtxEB As New ManualResetEvent(False)
    ''' <summary>
    ''' A single request object shared by all instances. setC writes into it, and both stepping
    ''' loops in setC2 poll its bCancel, so a cancel stops whichever instance is currently stepping.
    ''' </summary>
    Public Shared setCobj1 As New setCObj() 'object of class setCObj

    Public Sub New(ByVal iBanda As Integer, ByVal parent As estado)
        Me.iBanda = iBanda
        Me.parent = parent
        ' Band 0 gets -1 for att, ant, step and ampl. AddToC and the Att, Paso and Ampl setters
        ' return early for it.
        If (iBanda = 0) Then
            Me.att1 = -1
            Me.ant1 = -1
            Me.paso1 = -1
            Me.ampl1 = -1
        End If
    End Sub

    Public Overrides Function ToString() As String
        Dim arr() As String = Nothing
        Try
            ' A non-zero Len counts as True. The "||" separator and line breaks are removed from
            ' the text so that it cannot add extra fields when parseEstadoBanda splits the string.
            If Len(txt) Then
                txt = Replace(txt, "||", "")
                txt = Replace(txt, vbCr, "")
                txt = Replace(txt, vbLf, "")
            Else
                txt = ""
            End If
            ' The field order is att, ant, step, ampl, C, band, text, and parseEstadoBanda reads
            ' indices 0 to 6 in this same order. For example, att 0, ant 1, step 2, ampl 0, C 150,
            ' band 3 and empty text give "0||1||2||0||150||3||".
            arr = New String() {att1.ToString(), ant1.ToString(), Paso.ToString(), ampl1.ToString(), Cval1.ToString(), iBanda.ToString(), txt}
        Catch x As Exception
            Try
                parent.frm.desconectarDummy2()
            Catch y As Exception
                Form1.bError = True
                Call dlg_Log.logfile(x, "")
                Call dlg_Log.logfile(y, "")
                Form1.Close()
            End Try
        End Try
        Dim ret As String
        ' arr stays Nothing only when building it threw, so a failure returns an empty string
        ' rather than a partial record.
        If (arr Is Nothing) Then
            ret = ""
        Else
            ret = Join(arr, "||")
        End If
        Return ret
    End Function

    Public Shared Function parseEstadoBanda(ByVal txt As String, ByVal parent As estado) As estadoBanda 'static method -> returns estadoBanda object constructed from string point
        Dim ret As estadoBanda = Nothing
        Try
            If Len(txt) < 3 Then ' like "||0||0||2||0||0||1||"
                Exit Try
            End If
            ' At least seven elements are needed, and fewer throws on the index so the result
            ' stays Nothing. Each field that fails TryParse becomes 0, and a trailing "||" gives
            ' arr(6) = "".
            Dim arr() As String = Split(txt, "||")
            Dim att1 As Integer
            Integer.TryParse(arr(0), att1)
            Dim ant1 As Integer
            Integer.TryParse(arr(1), ant1)
            Dim paso1 As Integer
            Integer.TryParse(arr(2), paso1)
            Dim ampl1 As Integer
            Integer.TryParse(arr(3), ampl1)
            Dim Cval1 As Integer
            Integer.TryParse(arr(4), Cval1)

            Dim iBanda As Integer
            Integer.TryParse(arr(5), iBanda)

            ' For band 0 the constructor's -1 defaults are immediately overwritten by the parsed
            ' values.
            ret = New estadoBanda(iBanda, parent)
            ret.att1 = att1
            ret.ant1 = ant1
            ret.paso1 = paso1
            ret.ampl1 = ampl1
            ret.Cval1 = Cval1
            ret.txt = arr(6)
        Catch x As Exception
            Try
                parent.frm.desconectarDummy2()
                Call dlg_Log.logfile(x, "")
            Catch y As Exception
                Form1.bError = True
                Call dlg_Log.logfile(x, "")
                Call dlg_Log.logfile(y, "")
                Form1.Close()
            End Try
        End Try
        Return ret
    End Function


    Public ReadOnly Property CVal() As Integer
        Get
            Return Cval1
        End Get
    End Property

    ''' <summary>
    ''' When bUseStep is set, only incr values of exactly 1 or -1 move Cval1, by paso1, and any
    ''' other value leaves it unchanged. For example, with paso1 = 2 and Cval1 = 100, AddToC(-1)
    ''' gives 98. Without bUseStep, incr is added as is. verifyC_and_Dsp then clamps the result,
    ''' sends it and redraws.
    ''' </summary>
    Public Sub AddToC(ByVal incr As Integer, Optional bUseStep As Boolean = True)

        If Me.iBanda = 0 Then
            Exit Sub
        End If


        If bUseStep Then 'increase Cval by step amount
            If incr = 1 Then
                Cval1 += paso1
            ElseIf incr = -1 Then
                Cval1 -= paso1
            End If
        Else
            Cval1 += incr
        End If

        verifyC_and_Dsp()
    End Sub
    ''' <summary>
    ''' Clamps Cval1 into the current band's range, connects if needed, sends the value through
    ''' cat1.CP and redraws. It returns True on success or when parent.cur_iBand is 0. It returns
    ''' False when there is no state yet, when connecting fails outside prueba and bCli, or on an
    ''' exception.
    ''' </summary>
    Public Function verifyC_and_Dsp(Optional sendCATcmd As Boolean = True, Optional bDsp As Boolean = True) As Boolean
        Dim ret As Boolean = False
        If parent.cur_iBand = 0 Then
            Return True 'not in band 1 P2 thru 6
        End If
        If parent.frm.state Is Nothing Then 'user is not yet connected
            Return False
        End If
        Try

            ' tblIniFin is indexed by cur_iBand - 1. Column 0 is the upper limit, and column 3 is
            ' subtracted from it to get the lower limit. For example, a row with 500 in column 0
            ' and 100 in column 3 allows 400 to 500, so a Cval1 of 520 beeps and becomes 500.
            Dim LO_lower_limit As Integer = (Form1.tblIniFin(parent.frm.state.cur_iBand - 1)(0) - Form1.tblIniFin(parent.frm.state.cur_iBand - 1)(3))

            If Cval1 > Form1.tblIniFin(parent.frm.state.cur_iBand - 1)(0) Then
                Beep()
                Cval1 = Form1.tblIniFin(parent.frm.state.cur_iBand - 1)(0)
            ElseIf Cval1 < LO_lower_limit Then
                Beep()
                Cval1 = LO_lower_limit
            End If

            If parent.frm IsNot Nothing Then

                If sendCATcmd AndAlso Form1.bIsConnected = False Then 'connect if not connected
                    Try
                        If parent.frm.conectar(False, True) = False Then
                            ' In prueba or bCli mode a failed connection does not stop the update.
                            If Form1.prueba = False AndAlso Not Form1.bCli Then
                                Return False
                            End If
                        End If

                    Catch x As Exception
                        Form1.bError = True
                        Return False
                    End Try
                End If


                If sendCATcmd AndAlso (parent.cat1 IsNot Nothing) AndAlso (Form1.prueba = False OrElse Form1.bCli) Then
                    parent.cat1.CP(Cval1)
                End If

                If bDsp Then
                    parent.frm.dspDial() 'update LCD
                    parent.frm.panel1_refresh()
                End If
            End If

            ret = True
        Catch x As ThreadAbortException
        Catch x As Exception
            Try
                If (parent IsNot Nothing) AndAlso (parent.frm IsNot Nothing) Then
                    parent.frm.desconectarDummy2()
                End If
            Catch y As Exception
                Form1.bError = True
                Call dlg_Log.logfile(x, "")
                Call dlg_Log.logfile(y, "")
                Form1.Close()
            End Try
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Bands above 5 are always set to 0. The timer is stopped while the synchronous setC2 runs and
    ''' restarted only if it was running before. Every exception is swallowed.
    ''' </summary>
    Public Sub setC(ByVal val As Integer, Optional sendCATcmd As Boolean = True)
        Try
            If (iBanda > 5) Then
                val = 0
            End If
            setCobj1.val = val
            setCobj1.bCancel = False
            setCobj1.sendCATcmd = sendCATcmd

            Dim timerEnabled As Boolean = Form1.mi.Timer1.Enabled
            Form1.Timer1.Stop()
            Call setC2(setCobj1)
            If timerEnabled Then
                Form1.mi.Timer1.Start()
            End If
        Catch x As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Carries setC2's arguments, which lets setC2 match the setC2Del signature.
    ''' </summary>
    Public Class setCObj
        Public val As Integer
        Public sendCATcmd As Boolean
        Public bCancel As Boolean
        Public Sub New()
            sendCATcmd = True
        End Sub
    End Class

    Public Delegate Sub setC2Del(o As setCObj)

    Public Sub setC2(o As setCObj)
        Dim val As Integer = o.val
        Dim sendCATcmd As Boolean = o.sendCATcmd
        ' Static locals in an instance method keep their values between calls on the same instance
        ' and record the last target and band.
        Static G_iLast_Cval As Integer = -1, G_iLast_iBand As Integer = -1
        Try
            If parent.frm IsNot Nothing Then
            End If

            If iBanda <> 0 Then
                ' Captured before val is clamped and before any stepping, so the walk starts from
                ' the value held on entry.
                Dim initial_Cval As Integer = Cval1

                If Form1.tblIniFin IsNot Nothing Then
                    If Form1.state IsNot Nothing Then
                        Dim LO_lower_limit As Integer = (Form1.tblIniFin(Form1.state.cur_iBand - 1)(0) - Form1.tblIniFin(Form1.state.cur_iBand - 1)(3))
                        If val > Form1.tblIniFin(Form1.state.cur_iBand - 1)(0) Then
                            Beep()
                            val = Form1.tblIniFin(Form1.state.cur_iBand - 1)(0)
                        ElseIf val < LO_lower_limit Then
                            Beep()
                            val = LO_lower_limit
                        End If
                    End If
                End If

                If G_iLast_Cval = val AndAlso G_iLast_iBand = iBanda Then
                End If
                G_iLast_Cval = val
                G_iLast_iBand = iBanda

                ' If mtxEB is signaled within 39 ms, the whole move is skipped and Cval1 is left
                ' unchanged.
                If mtxEB.WaitOne(39) Then
                Else
                    Form1.bStopPaso_x_1 = False

                    ' When Paso is 1, the loop walks down one unit at a time. For example, with
                    ' Cval1 = 105 and val = 100, i = 105 fails i < Cval1, and then 104 down to 100
                    ' are each set, validated and sent. Any other step skips the loop and jumps
                    ' straight to val.
                    If Cval1 >= val Then 'frequency is decreasing
                        If Me.Paso = 1 Then
                            For i As Integer = initial_Cval To val Step -1 * Me.Paso
                                If i < Cval1 Then
                                    Cval1 = i
                                    If parent.frm IsNot Nothing Then
                                        If verifyC_and_Dsp() = False Then
                                            Try
                                                parent.frm.desconectarDummy2()
                                            Catch x As Exception
                                                Form1.bError = True
                                                Call dlg_Log.logfile(x, "")
                                                Form1.Close()
                                            End Try
                                        End If
                                    Else
                                        If verifyC_and_Dsp() = False Then
                                            Try
                                                parent.frm.desconectarDummy2()

                                            Catch x As Exception
                                                Form1.bError = True
                                                Call dlg_Log.logfile(x, "")
                                                Form1.Close()
                                            End Try
                                        End If
                                    End If

                                    Thread.Sleep(0)

                                    ' Pumping messages every tenth value keeps the UI responsive
                                    ' and lets handlers that set the stop flags run during the
                                    ' walk.
                                    If i Mod 10 = 0 Then
                                        Application.DoEvents()
                                    End If
                                    If (parent.frm IsNot Nothing AndAlso Form1.bStopPaso_x_1) OrElse setCobj1.bCancel Then
                                        ' A stop only ends the walk early. The display briefly
                                        ' shows val + 1 without a CAT command, and Cval1 is still
                                        ' set to val and sent right after the loop.
                                        Cval1 = val + 1
                                        verifyC_and_Dsp(False) 'update to current freq, but don't send CAT command
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        ' This runs whether or not the loop ran or stopped, so the final target is
                        ' always applied with the caller's sendCATcmd.
                        Cval1 = val
                        verifyC_and_Dsp(sendCATcmd)
                    ElseIf Cval1 < val Then 'frequency is increasing
                        If Me.Paso = 1 Then
                            For i As Integer = initial_Cval To val Step 1 * Me.Paso
                                If i > Cval1 Then
                                    Cval1 = i

                                    If parent.frm IsNot Nothing Then
                                        If verifyC_and_Dsp() = False Then
                                            Try
                                                parent.frm.desconectarDummy2()
                                            Catch x As Exception
                                                Form1.bError = True
                                                Call dlg_Log.logfile(x, "")
                                                Form1.Close()
                                            End Try
                                        End If
                                    Else
                                        If verifyC_and_Dsp() = False Then
                                            Try
                                                parent.frm.desconectarDummy2()
                                            Catch x As Exception
                                                Form1.bError = True
                                                Call dlg_Log.logfile(x, "")
                                                Form1.Close()
                                            End Try
                                        End If
                                    End If

                                    Thread.Sleep(0)

                                    If i Mod 10 = 0 Then
                                        Application.DoEvents()
                                    End If
                                End If

                                ' Unlike the decreasing walk, this stop check sits outside the i >
                                ' Cval1 test, so it also runs on the first iteration. Its
                                ' verifyC_and_Dsp call also sends the command.
                                If (parent.frm IsNot Nothing AndAlso Form1.bStopPaso_x_1) OrElse setCobj1.bCancel Then
                                    Cval1 = val - 1
                                    verifyC_and_Dsp()
                                    Exit For
                                End If
                            Next
                        End If
                        Cval1 = val
                        verifyC_and_Dsp(sendCATcmd)
                    End If
                End If
                mtxEB.Reset()
            Else
                ' Band 0 skips clamping, stepping and the event, and only validates and displays.
                verifyC_and_Dsp(sendCATcmd)
            End If

        Catch x1 As ThreadAbortException
        Catch x As Exception
            Call dlg_Log.logfile(x, "")
        End Try
    End Sub

    ''' <summary>
    ''' Band 0 writes are ignored. There is no Try here, so errors from connecting, sending or
    ''' redrawing reach the caller.
    ''' </summary>
    Public Property Att() As Integer
        Get
            Return Me.att1
        End Get
        Set(ByVal value As Integer)
            If Me.iBanda = 0 Then
                Exit Property
            End If
            Me.att1 = value

            If Me.parent.cat1 IsNot Nothing Then
                If Form1.prueba = False OrElse Form1.bCli Then
                    If RS232.xj.IsOpen Then
                    Else
                        parent.frm.conectar(False, True)
                    End If
                    parent.cat1.RA(Me.att1)
                End If
            End If
            verifyC_and_Dsp()
            parent.frm.dspAll()
        End Set
    End Property

    Public Property Ant() As Integer
        Get
            Return ant1
        End Get
        Set(ByVal value As Integer)
            Try
                ' Unlike Att, Paso and Ampl, band 0 is not skipped here, so the value is stored
                ' and sent for every band.
                If Me.iBanda = 0 Then

                End If
                Me.ant1 = value

                If Me.parent.cat1 IsNot Nothing Then
                    If Form1.prueba = False OrElse Form1.bCli Then
                        If RS232.xj.IsOpen Then
                        Else
                            parent.frm.conectar(False, True)
                        End If
                        parent.cat1.AN(Me.ant1)
                    End If
                End If

                Me.verifyC_and_Dsp()

                parent.frm.dspAll()
            Catch x As Exception
                Try
                    parent.frm.desconectarDummy2()
                    Call dlg_Log.logfile(x, "")
                Catch y As Exception
                    Form1.bError = True
                    Call dlg_Log.logfile(x, "")
                    Call dlg_Log.logfile(y, "")
                    Form1.Close()
                End Try
            End Try
        End Set
    End Property

    Public Property Paso() As Integer
        Get
            Return Me.paso1

        End Get
        Set(ByVal value As Integer)
            Try
                If Me.iBanda = 0 Then
                    Exit Property
                End If
                Me.paso1 = value

                If Me.parent.cat1 IsNot Nothing Then
                    If Form1.prueba = False OrElse Form1.bCli Then
                        ' The step is sent only if the port is already open or conectar succeeds,
                        ' whereas Ant, Att and Ampl send even after a failed conectar.
                        If Not RS232.xj.IsOpen Then
                            If parent.frm.conectar(False, True) Then
                                Me.parent.cat1.CS(value)
                            End If
                        Else
                            Me.parent.cat1.CS(value)
                        End If
                    End If
                End If

                verifyC_and_Dsp()
                ' A full redraw is done only once a state exists, because the step can be set
                ' before the user connects.
                If parent.frm.state IsNot Nothing Then
                    parent.frm.dspAll()
                End If
            Catch x As Exception
                Try
                    parent.frm.desconectarDummy2()
                    Call dlg_Log.logfile(x, "")
                Catch y As Exception
                    Form1.bError = True
                    Call dlg_Log.logfile(x, "")
                    Call dlg_Log.logfile(y, "")
                    Form1.Close()
                End Try
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Follows the same store, connect, send, verify and redraw sequence as Att, wrapped in the
    ''' shared disconnect-and-log error handling.
    ''' </summary>
    Public Property Ampl() As Integer
        Get
            Return ampl1
        End Get
        Set(ByVal value As Integer)
            Try
                If Me.iBanda = 0 Then
                    Exit Property
                End If
                Me.ampl1 = value

                If Me.parent.cat1 IsNot Nothing Then
                    If Form1.prueba = False OrElse Form1.bCli Then
                        If RS232.xj.IsOpen Then
                        Else
                            parent.frm.conectar(False, True)
                        End If
                        Me.parent.cat1.PA(Me.ampl1)
                    End If
                End If
                verifyC_and_Dsp()
                parent.frm.dspAll()
            Catch x As Exception
                Try
                    parent.frm.desconectarDummy2()
                    Call dlg_Log.logfile(x, "")
                Catch y As Exception
                    Form1.bError = True
                    Call dlg_Log.logfile(x, "")
                    Call dlg_Log.logfile(y, "")
                    Form1.Close()
                End Try
            End Try
        End Set
    End Property

End Class
