Imports System.IO

''' <summary>The start: tables, log, status window; the table reader's rules; the About window.</summary>
<Collection("program")>
Public Class StartTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so App.Ensure runs before every test in this
    ''' class.
    ''' </summary>
    Public Sub New()
        App.Ensure()
    End Sub

    <Fact>
    Public Sub StartReadsTheTablesSelectsBandAAndLogs()
        ' Closing first makes the start run inside this test instead of reusing one begun by an
        ' earlier test.
        App.CloseProgram()
        App.ClearPrinted()
        App.StartProgram()

        Assert.Equal(5, Form1.tblFr.Length)
        ' Each row keeps its first number as read and multiplies the second by 1,000,000, as the
        ' reader test below shows with 1.5 becoming 1500000.
        Assert.Equal(240D, Form1.tblFr(0)(0)(0))
        Assert.Equal(1800000D, Form1.tblFr(0)(0)(1))
        Assert.Equal(54000000D, Form1.tblFr(4)(23)(1))
        Assert.Equal(1, Form.state.cur_iBand)
        ' tblIniFin(0) holds the first row's first field at index 0 and the last row's first field
        ' at index 3.
        Assert.Equal(240.0, Form1.tblIniFin(0)(0))
        Assert.Equal(230.0, Form1.tblIniFin(0)(3))
        Assert.InRange(Form.state.curState.CVal, 10, 240)
        Assert.Contains("BN1;", App.Received())
        ' The status label is waited for rather than read straight away, with the message given
        ' for a timeout.
        App.WaitFor(Function() Form.devStatus.lbltxt = "attached!", "no attached! status")
        Dim log As String() = File.ReadAllLines(dlg_Log.logPath)
        Assert.Contains(log, Function(l) l.Contains("------------- START ------------"))
        Assert.Contains(log, Function(l) l.Contains("sent=BN1;"))
    End Sub

    <Fact>
    Public Sub WithoutTheUnitTheProgramSaysDisconnectedAndGoesOn()
        App.CloseProgram()
        App.Unplug()
        App.StartProgram()

        ' Without the unit the start still finishes: bIsConnected stays False, prueba is set and
        ' band 1 is still chosen.
        Assert.False(Form1.bIsConnected)
        Assert.True(Form1.prueba)
        Assert.Equal(1, Form.state.cur_iBand)
        App.WaitFor(Function() Form.devStatus.lbltxt = "disconnected.", "no disconnected. status")
    End Sub

    <Fact>
    Public Sub TableReaderSkipsBlankAndSingleFieldRowsAndTakesStartAndSpanFromFirstAndLastRows()
        ' The files go into a folder named sub and the working directory moves to its parent,
        ' because the reader finds the tables there.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "tinycat-tables", "sub")
        Directory.CreateDirectory(dir)
        For Each nom As String In Form1.tblFrNoms
            File.WriteAllText(Path.Combine(dir, nom), vbCrLf & "200 1.5" & vbCrLf & "  " & vbCrLf & "123" & vbCrLf & "150" & vbTab & "2.25" & vbCrLf & "100 3.0" & vbCrLf)
        Next
        Dim cwd As String = Directory.GetCurrentDirectory()
        Try
            Directory.SetCurrentDirectory(Path.GetDirectoryName(dir))
            App.Run("setFrTable")
            Assert.Equal(3, Form1.tblFr(0).Length)
            Assert.Equal({200D, 1500000D}, Form1.tblFr(0)(0))
            Assert.Equal({150D, 2250000D}, Form1.tblFr(0)(1))
            Assert.Equal({100D, 3000000D}, Form1.tblFr(0)(2))
            ' Index 1 keeps the first row's second field unscaled, 1.5, while the row itself
            ' stores 1500000.
            Assert.Equal(200.0, Form1.tblIniFin(0)(0))
            Assert.Equal(1.5, Form1.tblIniFin(0)(1))
            Assert.Equal(100.0, Form1.tblIniFin(0)(3))
            ' Whole-MHz crossings 2 and 3 are marked on the dial.
            Assert.Equal({2.0, 3.0}, {Form1.tblIniFin(0)(5), Form1.tblIniFin(0)(7)})
        Finally
            ' Restoring the directory and reading again puts the real tables back for later tests,
            ' as the 24-row check confirms.
            Directory.SetCurrentDirectory(cwd)
            App.Run("setFrTable")
        End Try
        Assert.Equal(24, Form1.tblFr(0).Length)
    End Sub

    <Fact>
    Public Sub LogKeepsMessagesAndExceptionsAndTheWindowShowsItsEnd()
        ' One call writes both the message and the exception, as Type: Message, onto the log
        ' file's last line.
        dlg_Log.logfile(New InvalidOperationException("the link broke"), "test message")
        Dim last As String = File.ReadAllLines(dlg_Log.logPath).Last()
        Assert.Contains("test message", last)
        Assert.Contains("InvalidOperationException: the link broke", last)

        ' The log window ends with that last line followed by a line break.
        Assert.EndsWith(last & vbCrLf, Loaded(Of formLog)("txtLog"))
    End Sub

    <Fact>
    Public Sub AboutWindowShowsTheProgramVersion()
        ' ProductVersion is the entry assembly's, here the runner's; the program's own is its
        ' informational version, with no source revision appended.
        Assert.Equal("Version " & Application.ProductVersion, Loaded(Of Form3)("Label2"))
        Assert.Equal("2.0.1.3", FileVersionInfo.GetVersionInfo(GetType(Form1).Assembly.Location).ProductVersion)
    End Sub

    ''' <summary>The text of a control of one of the program's windows, once that window has loaded.</summary>
    Private Shared Function Loaded(Of T As {Form, New})(ByVal control As String) As String
        ' The window is shown so its load code fills the control, then found by name among its
        ' direct controls and disposed by Using.
        Return App.UI(Function()
                          Using f As New T
                              f.Show()
                              Return f.Controls(control).Text
                          End Using
                      End Function)
    End Function
End Class
