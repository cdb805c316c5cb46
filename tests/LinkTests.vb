''' <summary>The serial link to the unit: queries, PTT, unplugging and its error paths.</summary>
<Collection("program")>
Public Class LinkTests

    Public Sub New()
        App.Ensure()
    End Sub

    <Fact>
    Public Sub CatQueriesReturnTheUnitsAnswers()
        ' Three settings go out, then three queries, and Received must hold all six lines in that
        ' order. The settings' numbers are padded: 77 appears as CP077;, with three digits, and
        ' 7100000 as FA00007100000;, with eleven.
        App.UI(Sub()
                   Form.state.cat1.BN(4)
                   Form.state.cat1.CP(77)
                   Form.state.cat1.FA(7100000)
               End Sub)
        Assert.Equal({"BN4;", "CP077;", "FA00007100000;"}, App.UI(Function() New String() {Form.state.cat1.BN(), Form.state.cat1.CP(), Form.state.cat1.FA()}))
        Assert.Equal({"BN4;", "CP077;", "FA00007100000;", "BN;", "CP;", "FA;"}, App.Received())
        ' The poll goes out while the window has no state yet.
        Dim state As estado = App.UI(Function() Form.state)
        App.ClearPrinted()
        ' state is kept in a local so xrj can still be called through it while Form.state is
        ' Nothing; the Finally puts it back even if the call throws.
        App.UI(Sub()
                   Form.state = Nothing
                   Try
                       state.cat1.xrj()
                   Finally
                       Form.state = state
                   End Try
               End Sub)
        Assert.Equal({"XR;"}, App.Received())
    End Sub

    <Fact>
    Public Sub WhileTheRigTransmitsTheDialShowsOnAirAndTheControlsStayLocked()
        App.Press("pbBandC")
        App.Tune(100)
        ' onAir draws Panel1 to a bitmap and samples 60 points on row 100, from x=150 to x=445
        ' every 5 pixels. It counts those with R above 200 and G below 60: fewer than 3 are
        ' expected before PTT and more than 10 during it.
        Dim onAir As Func(Of Integer) = Function() App.UI(Function()
                                                               Dim dial As Control = Form.Controls("Panel1")
                                                               Dim b As New Bitmap(dial.Width, dial.Height)
                                                               dial.DrawToBitmap(b, New Rectangle(Point.Empty, b.Size))
                                                               Return Enumerable.Range(0, 60).Count(Function(i) b.GetPixel(150 + i * 5, 100).R > 200 AndAlso b.GetPixel(150 + i * 5, 100).G < 60)
                                                           End Function)
        Assert.True(onAir() < 3)
        ' The Finally turns PTT off even if an assertion fails, so later tests do not start
        ' transmitting.
        App.SetPTT(True)
        Try
            App.Run("Timer1_Tick", Nothing, EventArgs.Empty)
            Assert.True(Form1.bPTT)
            ' The poll goes on, to see the rig go back to receive.
            Assert.True(App.UI(Function() App.Field(Of Timer)("Timer1").Enabled))
            Assert.True(onAir() > 10)
            ' While transmitting, neither the Right key nor a click at scaleIni may move CVal.
            Dim c As Integer = App.CVal
            App.Key(Keys.Right)
            App.Run("Panel1_MouseClick", Form.Controls("Panel1"), New MouseEventArgs(MouseButtons.Left, 1, Form.scaleIni, 10, 0))
            Assert.Equal(c, App.CVal)
        Finally
            App.SetPTT(False)
        End Try
        ' A second tick after PTT goes off clears bPTT. Band 3 and CVal 100 from before must
        ' survive, and Right must work again, moving CVal from 100 to 98.
        App.Run("Timer1_Tick", Nothing, EventArgs.Empty)
        Assert.False(Form1.bPTT)
        Assert.Equal(3, App.UI(Function() Form.state.cur_iBand))
        Assert.Equal(100, App.CVal)
        App.Key(Keys.Right)
        Assert.Equal(98, App.CVal)
    End Sub

    <Fact>
    Public Sub UnpluggingShowsDisconnectedAndPluggingBackConnects()
        App.Unplug()
        ' Both the flag and the status text must change, and then the port must close. Plugging
        ' back must restore both and print BN1;.
        App.WaitFor(Function() Not Form1.bIsConnected AndAlso App.UI(Function() Form.devStatus.lbltxt) = "disconnected.", "no disconnected. status")
        App.WaitFor(Function() Not App.UI(Function() RS232.xj.IsOpen), "the link stayed open")
        ' A port that cannot be opened is logged and leaves the program running.
        Assert.False(App.UI(Function() Form1.rs.Open({"/nonexistent/tty"})))
        App.ClearPrinted()
        App.Plug()
        App.WaitFor(Function() Form1.bIsConnected AndAlso App.UI(Function() Form.devStatus.lbltxt) = "attached!", "no attached! status")
        App.WaitPrinted("BN1;")
    End Sub

    <Fact>
    Public Sub AReadWithNothingToReadReturnsZeroAfterTheWait()
        Dim b(0) As Byte
        ' The stopwatch runs inside the UI call, so it times only the Read. An empty link must
        ' give 0 after waiting 90 to 500 ms and leave the port open.
        Dim took As Long = App.UI(Function()
                                      Dim sw As Stopwatch = Stopwatch.StartNew()
                                      Assert.Equal(0, Form1.rs.Read(b, True))
                                      Return sw.ElapsedMilliseconds
                                  End Function)
        Assert.InRange(took, 90, 500)
        Assert.True(App.UI(Function() RS232.xj.IsOpen))
    End Sub
End Class
