' Serves the memory panel, the menu and the firmware update of the main form. The Clear, Store and
' Recall buttons act on the memory slot whose text box in vtbTxtMem has focus, then return focus
' to tbMemDummy and redraw through dspAll. Keys and menu items are passed on to Form1_KeyDown, so
' both share the keyboard path. The reprogram routine takes state away while it runs a byte
' handshake over the serial port and sends the firmware packets. It puts state back before it
' returns.
Imports System.Data.OleDb
Imports System.Threading
Imports System.IO
Imports ZBobb
Imports Tiny_CAT.Utils
Imports System.Globalization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Propiedades y variables"

#Region "Manejo del puerto serie"
#End Region

    'Los elementos visuales del Form

    'PAra llevar el control


    'PAra reprogramar

#End Region

    Private Sub tbMem_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbMemDummy.KeyDown
        ' Arrow keys and Enter move focus to the dummy box, so the memory box stops taking input,
        ' and then the form-wide key handler processes the key.
        If e.keycode = Keys.Left OrElse e.keycode = Keys.Right OrElse e.keycode = Keys.Up OrElse e.keycode = Keys.Down OrElse e.keycode = Keys.Enter Then
            tbMemDummy.focus()
            Me.Form1_KeyDown(sender, e)
            e.handled = True
        ElseIf sender.tabstop = True Then
            sender.lostfocus()
            e.handled = True
        ElseIf e.KeyCode = Keys.Tab Then
            ' Tab is forwarded first, and then TabStop is turned off on the box that sent it.
            Me.Form1_KeyDown(sender, e)
            With DirectCast(sender, AlphaBlendTextBox)
                .TabStop = False
            End With
            e.Handled = True
        ElseIf e.KeyCode = Keys.Enter Then
            ' curTab2 values 20, 21 and 22 select clear, store and recall. Zero, or no current
            ' band, does nothing.
            If curTab2 = 0 OrElse state.cur_iBand = 0 Then Return
            If curTab2 = 20 Then
                Me.pbClear_Click(pbClear, Nothing)
            ElseIf curTab2 = 21 Then
                Me.pbStore_Click(pbClear, Nothing)
            ElseIf curTab2 = 22 Then
                Me.pbRecall_Click(pbClear, Nothing)
            End If
        End If
    End Sub

#Region "Inicializacion del pictbox desde disco"


#Region "Memory Clear"
    Private Sub pbClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbClear.Click
        Try
            ' Band index 0 means no band is selected, so no slot is changed.
            If state.cur_iBand = 0 Then Return
            Dim i As Integer
            ' The loop index of the focused memory box is the slot number. For example, if the
            ' third box has focus, Memory(2) is reset.
            For i = 0 To Me.vtbTxtMem.Length - 1
                If vtbTxtMem(i).Focused Then Exit For
            Next
            ' The slot is emptied by putting a new band state for the current band into it. Any
            ' exception only raises bError.
            state.Memory(i) = New estadoBanda(state.cur_iBand, state)
            tbMemDummy.Focus()
            dspAll()
        Catch ex As Exception
            bError = True
        End Try
    End Sub
    Private Sub pbClear_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbClear.MouseDown
        ' A right click opens the context menu and skips the pressed image. The MouseUp handler
        ' also ignores the right button, so the released image is not shown either.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Me.menuContexto(sender, e)
            Return
        End If
        ' Image index 0 is Clear, 1 is Store and 2 is Recall, in both bmpBtnMemON and
        ' bmpBtnMemOFF.
        pbClear.Image = bmpBtnMemON(0)
    End Sub
    Private Sub pbClear_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbClear.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Return
        End If
        pbClear.Image = bmpBtnMemOFF(0)
    End Sub
#End Region

#Region "Memory Store"
    Private Sub pbStore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbStore.Click
        If state.cur_iBand = 0 Then Return
        ' A slot is stored only when one of the memory boxes has focus. If none has focus, the
        ' loop does nothing.
        For i As Integer = 0 To Me.vtbTxtMem.Length - 1
            If vtbTxtMem(i).Focused Then
                state.STOMem(i)
                Exit For
            End If
        Next
        tbMemDummy.Focus()
        dspAll()
    End Sub
    Private Sub pbStore_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbStore.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Me.menuContexto(sender, e)
            Return
        End If
        pbStore.Image = bmpBtnMemON(1)
    End Sub
    Private Sub pbStore_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbStore.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Return
        End If
        pbStore.Image = bmpBtnMemOFF(1)
    End Sub
#End Region

#Region "Memory Recall"

    Private Sub pbRecall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbRecall.Click
        Try
            If state.cur_iBand = 0 Then Return
            Dim i As Integer
            For i = 0 To Me.vtbTxtMem.Length - 1
                If vtbTxtMem(i).Focused Then Exit For
            Next
            ' The current band entry is replaced by the value parseEstadoBanda builds from the
            ' stored memory's string form, not by the memory object itself.
            state.bandas(state.cur_iBand) = estadoBanda.parseEstadoBanda(state.Memory(i).ToString, state)
            ' The C value is applied to the live state as a separate step, because it is read
            ' straight from the memory slot.
            state.curState.setC(state.Memory(i).CVal, True)
            tbMemDummy.Focus()
            dspAll()
        Catch ex As Exception
            bError = True
        End Try
    End Sub
    Private Sub pbRecall_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbRecall.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Me.menuContexto(sender, e)
            Return
        End If
        pbRecall.Image = bmpBtnMemON(2)
    End Sub
    Private Sub pbRecall_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbRecall.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Return
        End If
        pbRecall.Image = bmpBtnMemOFF(2)
    End Sub
#End Region
#End Region

#Region "Dibuja el formulario principal"
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        ' When maximized, the form keeps a fixed border. Otherwise it is borderless and snapped to
        ' the size of the background image.
        If WindowState = FormWindowState.Maximized Then
            FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        Else
            FormBorderStyle = Windows.Forms.FormBorderStyle.None
            Width = My.Resources.Background.Width
            Height = My.Resources.Background.Height
        End If
        MyBase.OnResize(e)
    End Sub
#End Region

#Region "eventos varios del formulario"

    Private Sub Form1_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
    End Sub

#End Region

    Private Sub ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetFrequencyToolStripMenuItem.Click, I2CSlavesAddressesToolStripMenuItem.Click, WriteTablesIntoHwToolStripMenuItem.Click, LogfileToolStripMenuItem.Click, FirmwareUpdateToolStripMenuItem.Click, mnClient.Click, mnServer.Click, mnCATcmd.Click
        Try
            ' Items are told apart by their control name in lower case, so renaming a menu item
            ' changes which branch it takes.
            Select Case LCase(sender.name)
                Case "mnclient"
                    ' Timer1 is stopped before the exclusivity check, so it stays stopped even
                    ' when the window is refused.
                    Timer1.Stop()
                    ' The client window and the server window cannot be open together. bCli and
                    ' bSrv record which one is open.
                    If bSrv Then
                        MsgBox("Server window is already open, close first.")
                        Return
                    End If
                    bCli = True
                    cli = New RemoteClient
                    cli.Show()
                Case "mnserver"
                    Timer1.Stop()
                    If bCli Then
                        MsgBox("Client window is already open, close first.")
                        Return
                    End If
                    bSrv = True
                    srv = New RemoteServer
                    srv.frm = Me
                    srv.Show()
                Case Else
                    Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
                    ' The item's shortcut keys become a synthetic key event, so the menu command
                    ' runs the same code as the keyboard shortcut.
                    Dim k As New KeyEventArgs(item.ShortcutKeys)
                    Me.Form1_KeyDown(sender, k)
            End Select
        Catch ex As Exception
            dlg_Log.logfile(ex, "")
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub reprogram()
        Try
            Dim ini As Integer
            Dim fin As Integer
            Dim dif As Integer

            ' The first and last rows of DT1 give the start and end addresses as hexadecimal text
            ' in column 0.
            ini = Integer.Parse(DT1.Rows(0)(0), Globalization.NumberStyles.HexNumber)
            fin = Integer.Parse(DT1.Rows(DT1.Rows.Count - 1)(0), Globalization.NumberStyles.HexNumber)
            ' Rounds fin up to the last byte of its 64-byte block. For example, 4870 gives 4870
            ' mod 64 = 6, dif = 58 and fin = 4927. A value of 4864 gives dif = 64 and fin = 4927.
            dif = 64 - (fin Mod 64)
            fin += (dif - 1)
            Dim siz As Integer = 4672 '1240h
            ' The image must begin exactly at 4672. Any other start address is rejected before
            ' anything is sent.
            If ini <> siz Then
                MessageBox.Show("Imcompatible file.", "Firmware update", MessageBoxButtons.OK)
                Return
            End If

            prueba = False
            isReprogram = False

            If state Is Nothing Then Return
            If MessageBox.Show("Are you sure you want the firmware to be updated?", "Firmware Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                If MsgBox("Don't stop the process, wait untill finished !! Continue?", MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation, "Warning!") <> MsgBoxResult.Ok Then Return
                Dim c As estado = state
                ' state is cleared while the update runs, and the original is kept in c. The
                ' handshake therefore uses c.cat1, and c is put back on the success and the failure
                ' paths, and when the device cannot be found.
                state = Nothing
                enUsoBtn = False
                Timer1.Stop()

                ' If the connection fails, the saved state is put back before returning.
                If Not conectar(True, False) OrElse Not bIsConnected Then
                    MessageBox.Show("Couldn't find the device")
                    state = c
                    Return
                End If

                Timer1.Stop()

                ' A short pause and a message pump run before the port is used.
                Thread.Sleep(200)
                Application.DoEvents()
                ' A command is fetched only when the port is open and a state with cat1 exists.
                If RS232.xj.IsOpen AndAlso state IsNot Nothing AndAlso state.cat1 IsNot Nothing Then
                    state.cat1.getCmd(False, True)
                End If

                Dim bRet As Boolean = False
                ' The reprogram command is sent through c.cat1, because state is Nothing at this
                ' point.
                c.cat1.RPG()
                dlg_Log.logfile(Nothing, "Sent reprogm. cmd")
                Dim b(0) As Byte
                ' Handshake: a byte 10 must be read back, then 23 is written, and only then are
                ' the packets sent from 4672 up to the rounded end.
                If rs.Read(b, False) = b.Length AndAlso b(0) = 10 Then
                    dlg_Log.logfile(Nothing, "read 10 ---> passed")
                    b(0) = 23
                    If rs.Write(b) Then
                        dlg_Log.logfile(Nothing, "sent 23 ---> passed")
                        ' A "{000000}" placeholder is argument index 0, so each address is passed
                        ' as plain Hex text. For example, 4672 becomes "1240".
                        bRet = grabaPaquetes(String.Format("{000000}", Hex(siz)), String.Format("{000000}", Hex(fin)), False, 0, "", True)
                    End If
                    If bRet Then
                        ' After a good transfer, these four bytes are written and a reply byte of
                        ' 21 is logged. The update counts as succeeded even if that reply is not
                        ' read.
                        Dim x() As Byte = {0, 18, 0, 20}
                        If rs.Write(x) Then
                            dlg_Log.logfile(Nothing, "written 20 ---> passed")
                            If rs.Read(b, False) <> 0 AndAlso b(0) = 21 Then
                                dlg_Log.logfile(Nothing, "read 21 ---> passed")
                            End If
                            ' Eight waits of 125 ms, about one second in all, keep the UI pumping
                            ' before the disconnect.
                            For i As Integer = 1 To 8
                                Thread.Sleep(125)
                                Application.DoEvents()
                            Next
                            desconectar()
                            MsgBox("UPDATE SUCCEEDED.", MsgBoxStyle.Information, "Firmware Updated")
                            ' On success the device is reconnected and the original state comes
                            ' back, and the form stays open.
                            conectar(False, True)
                            state = c
                            Return
                        End If
                    End If
                End If
                state = c

                Dim extra As String = vbNewLine & "Please, turn hardware's power off."

                ' If bRet is true here, the transfer worked but the closing write did not. The
                ' user is then told the firmware was updated and asked to power off.
                If Not bRet Then
                    MessageBox.Show("Update has failed.")
                Else
                    MessageBox.Show("Firmware updated." & extra)
                End If

                Try
                    desconectar()
                Catch ex As Exception
                End Try

                ' Every path that reaches this line closes the form after disconnecting. Errors
                ' from the disconnect are ignored.
                Me.Close()

            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        Finally
            ' enUsoBtn is cleared on every exit, including exceptions.
            enUsoBtn = False
        End Try
    End Sub

    Public Function grabaPaquetes(ByVal ini As String, ByVal fin As String, ByVal esEEPROM As Boolean, ByVal rdwr As Integer, ByVal datos As String) As Boolean
        ' This overload forwards to the six-argument version with False as the last argument.
        Return grabaPaquetes(ini, fin, esEEPROM, rdwr, datos, False)
    End Function

End Class
