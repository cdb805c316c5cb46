Imports System.IO

''' <summary>The main window's jobs, through Form1's own handlers, against the unit's stand-in.</summary>
<Collection("program")>
Public Class JobsTests

    Public Sub New()
        App.Ensure()
    End Sub

    <Fact>
    Public Sub BandButtonsSelectTheBandItsTableAndTellTheUnit()
        App.Press("pbBandC")
        Assert.Equal(3, App.UI(Function() Form.state.cur_iBand))
        Assert.Contains("BN3;", App.Received())
        Dim led As PictureBox = App.Ctl(Of PictureBox)("pbLedBand")
        Assert.Equal(App.Ctl(Of PictureBox)("pbBandC").Left + 7, led.Left)
        ' The dial's range is table C's: its first capacity at the scale's start.
        Assert.Equal(Form.scaleIni, App.UI(Function() Form.getPosFromCVal(CInt(Form1.tblFr(2)(0)(0)))))
        Assert.Equal(Form1.tblFr(2)(0)(0) - Form1.tblFr(2)(23)(0), CDec(Form1.tblIniFin(2)(3)))
        ' The state, handed the window again on the last band, tunes the unit to that band's top.
        App.Press("pbBandE")
        App.ClearPrinted()
        App.UI(Sub() Form.state.frm = Form)
        Assert.Equal({"CP" & Form1.tblIniFin(4)(0) & ";"}, App.Received())
    End Sub

    <Fact>
    Public Sub ABandChangeRedrawsTheFrequencyAtTheSameCapacitor()
        ' Bands C and A both at CP125: the frequency readout is band C's, not band A's.
        App.Press("pbBandC")
        App.Tune(125)
        App.Press("pbBandA")
        App.Tune(125)
        Dim before As Bitmap = App.Copy(Function() Form.bmpFr)
        App.Press("pbBandC")
        Assert.True(App.Differ(before, App.Copy(Function() Form.bmpFr)))
    End Sub

    <Fact>
    Public Sub TuningMovesTheCapacitorByTheStepWithinTheBandsLimits()
        App.Press("pbBandB")
        App.Run("pbStep_Click", App.Ctl(Of PictureBox)("pbStep5"), EventArgs.Empty)
        App.Tune(150)
        App.ClearPrinted()

        App.Key(Keys.Right)
        Assert.Equal(145, App.CVal)
        App.Key(Keys.Left)
        Assert.Equal(150, App.CVal)
        Assert.Equal({"CP145;", "CP150;"}, App.Received())

        App.Run("Form1_MouseWheel", Form, New MouseEventArgs(MouseButtons.None, 0, 0, 0, -120))
        Threading.Thread.Sleep(150)
        Dim c As Integer = App.CVal
        App.Run("Form1_MouseWheel", Form, New MouseEventArgs(MouseButtons.None, 0, 0, 0, 120))
        Assert.Equal(c - 5, App.CVal)

        Dim knob As PictureBox = App.Ctl(Of PictureBox)("ctrKnob")
        c = App.CVal
        App.UI(Sub() Cursor.Position = New Point(200, 200))
        App.Run("ctrKnob_MouseDown", knob, New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        App.UI(Sub() Cursor.Position = New Point(204, 200))
        App.Run("ctrKnob_MouseMove", knob, New MouseEventArgs(MouseButtons.Left, 0, 10, 10, 0))
        App.Run("ctrKnob_MouseUp", knob, New MouseEventArgs(MouseButtons.Left, 0, 10, 10, 0))
        Assert.Equal(c - 1, App.CVal)

        ' A click on the dial: the scale's start is the band's top, its end the bottom.
        App.Run("Panel1_MouseClick", Form.Controls("Panel1"), New MouseEventArgs(MouseButtons.Left, 1, Form.scaleIni + Form.scaleW, 10, 0))
        Assert.Equal(10, App.CVal)
        App.Key(Keys.Right)
        Assert.Equal(10, App.CVal)
        App.Tune(999)
        Assert.Equal(240, App.CVal)
        Assert.Contains("CP240;", App.Received())

        ' The knob's frame and the readouts follow.
        Assert.Equal(35 - 240 Mod 36, App.Field(Of Integer)("numKnobImg"))
        Assert.Equal(App.UI(Function() Form.getFr(240, 2)), "3.500 MHz")
        Assert.NotNull(Form.bmpFr)
    End Sub

    <Fact>
    Public Sub StepBoxesAndTheUpKeySetTheStep()
        App.Press("pbBandA")
        App.Run("pbStep_Click", App.Ctl(Of PictureBox)("pbStep10"), EventArgs.Empty)
        Assert.Equal(10, App.UI(Function() Form.state.curState.Paso))
        App.Key(Keys.Up)
        Assert.Equal(1, App.UI(Function() Form.state.curState.Paso))
        ' The boxes show which step is on: x1 differs from the three others, which are alike.
        Dim faces = Form.vpbStep.Select(Function(p) New Bitmap(p.Image).GetPixel(1, 1)).ToArray()
        Assert.NotEqual(faces(0), faces(1))
        Assert.Equal(faces(1), faces(3))
    End Sub

    <Fact>
    Public Sub SetFrequencyPicksBandAndCapacitorFromTheTables()
        Assert.True(CBool(App.Run("SetFrOLD", 14200.0)))
        ' 14.2 MHz is in table C (7 to 14.5 MHz), between its rows at 20 and 10 pF.
        Assert.Equal(3, App.UI(Function() Form.state.cur_iBand))
        Dim c As Integer = App.CVal
        Assert.InRange(c, 10, 20)
        Assert.Equal("BN3;", App.Received().First())
        Assert.Equal("CP" & c.ToString("000") & ";", App.Received().Last())
        Assert.Equal("14.200 MHz", App.Ctl(Of Label)("lblFr").Text)
        Dim shown As Double = Double.Parse(Split(App.UI(Function() Form.getFr(c, 3)))(0), Globalization.CultureInfo.InvariantCulture)
        Assert.InRange(shown, 14.1, 14.3)
    End Sub

    <Fact>
    Public Sub WritingTablesSendsThemInTheUnitsByteProtocolAndReadsThemBack()
        ' Answering No to the question writes nothing and leaves the poll and the buttons working.
        Dim asked As IAsyncResult = Form.BeginInvoke(New Action(AddressOf Form.grabarTablas))
        App.Answer(DialogResult.No)
        Form.EndInvoke(asked)
        Assert.True(App.UI(Function() App.Field(Of Timer)("Timer1").Enabled))
        Assert.False(Form1.enUsoBtn)

        Dim tables As New Tablas(Form, 90)
        Dim nErr As Integer
        Assert.True(App.UI(Function() tables.grabar(nErr)))
        Dim loads As String() = App.Received().Where(Function(l) l.StartsWith("PRG load")).ToArray()
        Assert.Equal(20, loads.Length)
        ' Table A's first row, 240 pF at 1.800 MHz, as words high byte first: 00 F0, 07 08.
        Assert.StartsWith("PRG load 5A00: 00 F0 07 08", loads(0))
        Assert.StartsWith("PRG load 5E00: 00 F0 6D 60", loads(16))
        Assert.Equal(640, App.Received().Count(Function(l) l.StartsWith("PRG read")))
        Assert.Equal("PRG end", App.Received().Last())

        ' A unit that stores a word wrong: the read-back finds it and the write fails.
        App.SpoilNextLoad()
        App.ClearPrinted()
        Assert.False(App.UI(Function() tables.grabar(nErr)))
        Assert.Equal(20, nErr)
        App.UI(Function() Form1.rs.Write(New Byte() {12}))
        App.WaitPrinted("PRG end")

        ' A unit left in the middle of a load by an earlier write answers 33 where 2 is due:
        ' the program stops and writes nothing more.
        Dim stuck As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("PRG;"))
        stuck.AddRange({3, 0, 0, 0})
        stuck.AddRange(New Byte(59) {})
        App.ClearPrinted()
        App.UI(Function() Form1.rs.Write(stuck.ToArray()))
        App.WaitPrinted("PRG;")
        App.ClearPrinted()
        Assert.False(App.UI(Function() tables.grabar(nErr)))
        Assert.Equal(3, nErr)
        Threading.Thread.Sleep(500)
        Assert.Equal(2, App.Received().Length)
        Assert.Equal("PRG address 5A00", App.Received()(1))
        App.UI(Function() Form1.rs.Write(New Byte() {12}))
        App.WaitPrinted("PRG end")
    End Sub

    <Fact>
    Public Sub FirmwareUpdateWithoutTheUnitPutsTheBandStateBack()
        ' The device cannot be found: the band state is put back.
        App.Unplug()
        App.WaitFor(Function() Not Form1.bIsConnected, "the program stayed connected")
        App.Run("fillRows", New Integer() {&H1240}, New Integer() {0}, New Integer() {0}, True)
        Dim update As IAsyncResult = Form.BeginInvoke(New Action(AddressOf Form.reprogram))
        App.Answer(DialogResult.Yes)
        App.Answer(DialogResult.OK)
        App.Answer(DialogResult.OK)
        App.Answer(DialogResult.OK)
        Form.EndInvoke(update)
        Assert.NotNull(App.UI(Function() Form.state))
    End Sub

    <Fact>
    Public Sub SendCatCommandAnswersQueriesAndPassesSettings()
        App.UI(Sub() Form.state.cat1.BN(2))
        Dim cmd As String = "bn"
        App.UI(Sub() Form.state.cat1.sendStringCmd(cmd, True))
        Assert.Equal("BN2;", cmd)
        cmd = "cp120"
        App.UI(Sub() Form.state.cat1.sendStringCmd(cmd, True))
        cmd = "c"
        App.UI(Sub() Form.state.cat1.sendStringCmd(cmd, True))
        Assert.Equal({"BN2;", "BN;", "CP120;"}, App.Received())
    End Sub

    <Fact>
    Public Sub MessagesFromAnotherProgramTuneAndKeepOnTop()
        App.UI(Sub()
                   Form.state.cat1.BN(4)
                   Form.state.cat1.CP(77)
               End Sub)
        Dim m As Message = Message.Create(Form.Handle, Form.WM_USER, New IntPtr(273), New IntPtr(21150))
        App.Run("WndProc", m)
        Assert.Contains("FA00021150000;", App.Received())
        Assert.Equal(4, App.UI(Function() Form.state.cur_iBand))
        Assert.Equal(77, App.CVal)
        App.Run("WndProc", Message.Create(Form.Handle, Form.WM_USER + 1, New IntPtr(275), IntPtr.Zero))
        Assert.True(Form.TopMost)
    End Sub

    <Fact>
    Public Sub CloseTellsTheUnitWritesTheMemoriesAndLogsTheExit()
        Dim memories As String = App.UI(Function() Form.state.memAllToString())
        Dim logged As Integer = File.ReadAllLines(dlg_Log.logPath).Length
        App.CloseProgram()
        Assert.True(Form.IsDisposed)
        Assert.Contains("XJ0;", App.Received())
        Assert.Equal(memories, File.ReadAllText("/propbag.txt"))
        Assert.Contains(File.ReadAllLines(dlg_Log.logPath).Skip(logged), Function(l) l.Contains("------------- EXIT ------------"))
    End Sub

    <Fact>
    Public Sub TheWindowHasItsMenuMovesAndTogglesItsBorder()
        Dim menu As ContextMenuStrip = App.Field(Of ContextMenuStrip)("mnContext")
        App.Run("Form1_MouseDown", Form, New MouseEventArgs(MouseButtons.Right, 1, 300, 300, 0))
        Assert.True(App.UI(Function() menu.Visible))
        App.UI(Sub() menu.Close())
        App.Key(Keys.F2)
        Assert.True(App.UI(Function() menu.Visible))
        App.UI(Sub() menu.Close())

        Dim p As Point = App.UI(Function() Form.DesktopLocation)
        App.Run("Form1_MouseDown", Form, New MouseEventArgs(MouseButtons.Left, 1, 300, 10, 0))
        App.Run("Form1_MouseMove", Form, New MouseEventArgs(MouseButtons.Left, 0, 310, 15, 0))
        App.Run("Form1_MouseUp", Form, New MouseEventArgs(MouseButtons.Left, 0, 310, 15, 0))
        Assert.Equal(New Point(p.X + 10, p.Y + 5), App.UI(Function() Form.DesktopLocation))

        App.Key(Keys.Alt Or Keys.Space)
        Assert.Equal(FormBorderStyle.FixedDialog, Form.FormBorderStyle)
        App.Key(Keys.Alt Or Keys.Space)
        Assert.Equal(FormBorderStyle.None, Form.FormBorderStyle)

        App.Key(Keys.Escape)
        Assert.True(Form1.bStopPaso_x_1)
        App.Run("pbStep_Click", App.Ctl(Of PictureBox)("pbStep2"), EventArgs.Empty)
        Assert.False(Form1.bStopPaso_x_1)
    End Sub

    <Fact>
    Public Sub MinimizeLeavesTheProgramRunning()
        App.Run("btnMinimize_Click", Form, EventArgs.Empty)
        ' Mono's X11 driver asks the window manager for the state; with none under xvfb the
        ' window is not iconified, reports Normal, and OnResize takes the 3D border off again.
        Assert.Equal(FormWindowState.Normal, App.UI(Function() Form.WindowState))
        Assert.Equal(FormBorderStyle.None, App.UI(Function() Form.FormBorderStyle))
        App.ClearPrinted()
        App.Press("pbBandD")
        Assert.Contains("BN4;", App.Received())
    End Sub
End Class
