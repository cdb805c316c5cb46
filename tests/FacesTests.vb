''' <summary>Button faces and dial readouts drawn by Images.textToImage.</summary>
<Collection("program")>
Public Class FacesTests

    Public Sub New()
        App.Ensure()
    End Sub

    <Fact>
    Public Sub DialShowsBandLabelsAndReadoutsThatFollowTheTuning()
        ' The four band labels are copied out before any tuning; each must count more than 20
        ' drawn pixels, and labels 0 and 1 must differ, so blank or identical labels fail.
        Dim labels As Bitmap() = Enumerable.Range(0, 4).Select(Function(i) Copy(Function() Form.vpbTxt(i).BackgroundImage)).ToArray()
        Assert.All(labels, Sub(l) Assert.True(App.Drawn(l) > 20))
        Assert.True(Differ(labels(0), labels(1)))

        App.Press("pbBandB")
        App.Tune(100)
        ' fr and c are kept from the tuning at 100 so the readouts redrawn at 200 can be compared
        ' against them; an unchanged readout fails.
        Dim fr As Bitmap = Copy(Function() Form.bmpFr)
        Dim c As Bitmap = Copy(Function() Form.bmpC)
        Assert.True(App.Drawn(fr) > 20)
        Assert.True(App.Drawn(c) > 20)
        App.Tune(200)
        Assert.True(Differ(fr, Copy(Function() Form.bmpFr)))
        Assert.True(Differ(c, Copy(Function() Form.bmpC)))

        ' A redraw asked for from another thread touches the window on its own thread only.
        Dim check As Boolean = Control.CheckForIllegalCrossThreadCalls
        ' With the check on, WinForms throws if dspAll touches a control off the thread that made
        ' it; the Finally puts the earlier setting back for the other tests in the collection.
        Control.CheckForIllegalCrossThreadCalls = True
        Try
            Form.dspAll()
        Finally
            Control.CheckForIllegalCrossThreadCalls = check
        End Try
    End Sub

    <Fact>
    Public Sub EveryButtonShowsItsLabel()
        Dim faces As New List(Of Bitmap)
        ' Eight faces are compared in every pair, i before j, which is 28 comparisons, so any two
        ' buttons sharing a face fail.
        For Each n As String In {"pbBandA", "pbBandB", "pbBandC", "pbBandD", "pbBandE", "pbClear", "pbStore", "pbRecall"}
            faces.Add(Copy(Function() App.Ctl(Of PictureBox)(n).Image))
        Next
        For i As Integer = 0 To faces.Count - 2
            For j As Integer = i + 1 To faces.Count - 1
                Assert.True(Differ(faces(i), faces(j)))
            Next
        Next
    End Sub

    <Fact>
    Public Sub TabMarksTheNextButtonAndEnterPressesIt()
        App.Press("pbBandA")
        For i As Integer = 1 To 3
            App.Key(Keys.Tab)
        Next
        ' Tab place 3 is Band B, the third band button after By-Pass and Band A.
        Assert.Equal(3, Form1.curTab)
        ' The tab mark is read at the top-left pixel: only vpbBands(2) may be yellow, not
        ' vpbBands(1).
        Assert.Equal(Color.Yellow.ToArgb(), Copy(Function() Form.vpbBands(2).Image).GetPixel(0, 0).ToArgb())
        Assert.NotEqual(Color.Yellow.ToArgb(), Copy(Function() Form.vpbBands(1).Image).GetPixel(0, 0).ToArgb())
        ' Printing is cleared first, so Received holds only what Enter sent.
        App.ClearPrinted()
        App.Key(Keys.Return)
        Assert.Equal(2, App.UI(Function() Form.state.cur_iBand))
        Assert.Contains("BN2;", App.Received())
    End Sub
End Class
