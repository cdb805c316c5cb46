''' <summary>The memory boxes: Store, Recall, Clear, and memories that outlive the program.</summary>
<Collection("program")>
Public Class MemoryTests

    Public Sub New()
        App.Ensure()
        ' Each test here starts by pressing band B, so stores and recalls happen on that band.
        App.Press("pbBandB")
    End Sub

    ''' <summary>
    ''' vtbTxtMem is private and is read through App.Field; Box(i) is its i-th text box.
    ''' </summary>
    Private Shared Function Box(ByVal i As Integer) As ZBobb.AlphaBlendTextBox
        Return App.Field(Of ZBobb.AlphaBlendTextBox())("vtbTxtMem")(i)
    End Function

    ''' <summary>
    ''' Store, Recall and Clear are expected to act on the slot whose box has focus. Focus therefore
    ''' waits until the box reports Focused before any button is run.
    ''' </summary>
    Private Shared Sub Focus(ByVal i As Integer)
        App.UI(Sub() Box(i).Focus())
        App.WaitFor(Function() App.UI(Function() Box(i).Focused), "the memory box took no focus")
    End Sub

    ''' <summary>
    ''' Tuning comes first so the slot gets that CVal, and the name must be in the box before
    ''' pbStore_Click runs, since the stored txt must equal it.
    ''' </summary>
    Private Shared Sub Store(ByVal i As Integer, ByVal c As Integer, ByVal name As String)
        App.Tune(c)
        Focus(i)
        App.UI(Sub()
                   Box(i).Clear()
                   Box(i).AppendText(name)
               End Sub)
        App.Run("pbStore_Click", Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Slot reads memory(i) on the UI thread; an empty slot comes back as Nothing.
    ''' </summary>
    Private Shared Function Slot(ByVal i As Integer) As estadoBanda
        Return App.UI(Function() Form.state.memory(i))
    End Function

    <Fact>
    Public Sub StoreKeepsTheBandsStateAndTheNameInTheFocusedSlot()
        Store(1, 150, "40m DX")
        Assert.Equal(150, Slot(1).CVal)
        Assert.Equal("40m DX", Slot(1).txt)
        Assert.Equal("40m DX", App.UI(Function() Box(1).Text))
    End Sub

    <Fact>
    Public Sub RecallTakesTheSlotsStateAndTunesTheUnitToIt()
        Store(2, 160, "net")
        ' Tuning away to 100 first makes the recall visible: CVal must return to 160 and CP160;
        ' must be sent.
        App.Tune(100)
        Focus(2)
        App.ClearPrinted()
        App.Run("pbRecall_Click", Nothing, EventArgs.Empty)
        Assert.Equal(160, App.CVal)
        Assert.Contains("CP160;", App.Received())
    End Sub

    <Fact>
    Public Sub ClearMakesTheSlotANewEmptyStateOfTheBand()
        Store(3, 170, "old")
        Focus(3)
        App.Run("pbClear_Click", Nothing, EventArgs.Empty)
        Assert.Equal(0, Slot(3).CVal)
        Assert.True(String.IsNullOrEmpty(Slot(3).txt))
        Assert.Equal("", App.UI(Function() Box(3).Text))
    End Sub

    <Fact>
    Public Sub MemoriesRoundTripThroughTheirTextWithEmptySlotsAndAwkwardNames()
        Dim text As String = App.UI(Function()
                                        ' The name is given the || separator and a CR LF, and slot
                                        ' 4 is emptied. After both slots are changed and the text
                                        ' is parsed back, the name reads abc, slot 4 is Nothing
                                        ' again, and the text round-trips unchanged.
                                        Dim m As estadoBanda = estadoBanda.parseEstadoBanda("1||0||5||1||123||2||x", Form.state)
                                        m.txt = "a||b" & vbCrLf & "c"
                                        Form.state.memory(0) = m
                                        Form.state.memory(4) = Nothing
                                        Return Form.state.memAllToString()
                                    End Function)
        App.UI(Sub()
                   Form.state.memory(0) = Nothing
                   Form.state.memory(4) = New estadoBanda(2, Form.state)
                   Form.state.parseAllMemories(text)
               End Sub)
        Assert.Equal("1||0||5||1||123||2||abc", Slot(0).ToString())
        Assert.Null(Slot(4))
        Assert.Equal(text, App.UI(Function() Form.state.memAllToString()))
    End Sub

    <Fact>
    Public Sub MemoriesOutliveTheProgram()
        Store(0, 140, "kept")
        ' The memories are written out on close, so after the restart slot 0 and its box must
        ' still hold kept and 140.
        App.CloseProgram()
        App.StartProgram()
        App.Press("pbBandB")
        Assert.Equal("kept", Slot(0).txt)
        Assert.Equal(140, Slot(0).CVal)
        Assert.Equal("kept", App.UI(Function() Box(0).Text))
    End Sub
End Class
