Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs the program as it starts itself (Form1.Main on a thread of its own) against the unit's
''' stand-in, whose printout of received commands the tests read.
''' </summary>
Public Module App
    Public Const Port As String = "/tmp/tinycat-test/COM1"
    Private ReadOnly all As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    Private ReadOnly printed As New List(Of String)
    Private unit As Process
    Private uiThread As Thread

    Public ReadOnly Property Form As Form1
        Get
            Return Form1.mi
        End Get
    End Property

    ''' <summary>Unit plugged in, program running and connected, no flag left from a test.</summary>
    Public Sub Ensure()
        Plug()
        If Form IsNot Nothing AndAlso Not Form.IsDisposed AndAlso Form1.bIsConnected AndAlso Not RS232.xj.IsOpen Then
            ' A test that failed left the link closed: start afresh.
            Form1.bError1 = False
            CloseProgram()
        End If
        If Form Is Nothing OrElse Form.IsDisposed Then StartProgram()
        WaitFor(Function() Form1.bIsConnected, "the program did not connect to the unit")
        UI(Sub()
               Form1.bError1 = False
               RS232.bErr1 = False
               Form1.enUsoBtn = False
               Form1.enUsoBtns = False
               Form1.bStopPaso_x_1 = False
               Form1.curTab = 0
           End Sub)
        Thread.Sleep(250)
        ClearPrinted()
    End Sub

    Public Sub Plug()
        If unit IsNot Nothing AndAlso Not unit.HasExited Then Exit Sub
        Environment.SetEnvironmentVariable("TINYCAT_PORT", Port)
        Dim si As New ProcessStartInfo("mono", """" & Path.Combine(Path.GetDirectoryName(GetType(ProgramCollection).Assembly.Location), "Unit.exe") & """ " & Port)
        si.UseShellExecute = False
        si.RedirectStandardInput = True
        si.RedirectStandardOutput = True
        unit = Process.Start(si)
        AddHandler unit.OutputDataReceived, Sub(s, e)
                                                If e.Data Is Nothing Then Exit Sub
                                                SyncLock printed
                                                    printed.Add(e.Data)
                                                End SyncLock
                                            End Sub
        unit.BeginOutputReadLine()
        WaitFor(Function() File.Exists(Port), "the unit's link did not appear")
    End Sub

    Public Sub Unplug()
        If unit Is Nothing OrElse unit.HasExited Then Exit Sub
        unit.Kill()
        unit.WaitForExit()
        WaitFor(Function() Not File.Exists(Port), "the unit's link did not go away")
    End Sub

    ''' <summary>A line on the stand-in's standard input: 1 transmit, 0 receive.</summary>
    Public Sub SetPTT(ByVal transmit As Boolean)
        unit.StandardInput.WriteLine(If(transmit, "1", "0"))
        WaitPrinted(If(transmit, "PTT1", "PTT0"))
    End Sub

    ''' <summary>The line spoil: the unit stores the next table load with its first byte wrong.</summary>
    Public Sub SpoilNextLoad()
        unit.StandardInput.WriteLine("spoil")
        WaitPrinted("spoil")
    End Sub

    ''' <summary>From the repository's root, as the README starts it: the tables are in src/.</summary>
    Public Sub StartProgram()
        Directory.SetCurrentDirectory(Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(ProgramCollection).Assembly.Location), "..", "..", "..", "..")))
        Form1.mi = Nothing
        uiThread = New Thread(AddressOf Form1.Main)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        WaitFor(Function() Form IsNot Nothing AndAlso Form.IsHandleCreated, "the program did not start")
        ' A call that the load's own message pumping serves still sees Form1_Load on the stack.
        WaitFor(Function() UI(Function() Not New StackTrace().ToString().Contains("Form1_Load")), "the load did not end")
    End Sub

    Public Sub CloseProgram()
        UI(Sub() Form.Close())
        uiThread.Join(30000)
    End Sub

    ''' <summary>
    ''' Runs f on the program's thread. A call that does not return is held by a modal box: the box
    ''' is closed, so that the run goes on, and the test fails.
    ''' </summary>
    Public Function UI(Of T)(ByVal f As Func(Of T)) As T
        Dim ar As IAsyncResult = Form.BeginInvoke(f)
        If Not ar.AsyncWaitHandle.WaitOne(60000) Then
            Dim boxes As String = ""
            Form.Invoke(Sub()
                            For Each b As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                If b.Modal Then boxes &= b.Text & " " : b.Close()
                            Next
                        End Sub)
            Throw New TimeoutException("a call to the program did not return; modal boxes closed: " & boxes)
        End If
        Return CType(Form.EndInvoke(ar), T)
    End Function

    Public Sub UI(ByVal a As Action)
        UI(Function()
               a()
               Return True
           End Function)
    End Sub

    ''' <summary>Calls one of Form1's own methods, by name, on the program's thread.</summary>
    Public Function Run(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Dim m As MethodInfo = GetType(Form1).GetMethod(name, all)
        Return UI(Function() m.Invoke(Form, args))
    End Function

    ''' <summary>One of Form1's fields (or WithEvents controls), by name.</summary>
    Public Function Field(Of T)(ByVal name As String) As T
        Dim f As FieldInfo = GetType(Form1).GetField(name, all)
        If f IsNot Nothing Then Return CType(f.GetValue(Form), T)
        Return CType(GetType(Form1).GetProperty(name, all).GetValue(Form), T)
    End Function

    ''' <summary>Gives the message box that the program shows next the answer a, as a user would.</summary>
    Public Sub Answer(ByVal a As DialogResult)
        Dim box As Form = Nothing
        WaitFor(Function()
                    box = UI(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(b) b.Modal))
                    Return box IsNot Nothing
                End Function, "no message box came")
        UI(Sub() box.DialogResult = a)
        WaitFor(Function() UI(Function() Not Application.OpenForms.Cast(Of Form).Contains(box)), "the message box stayed")
    End Sub

    Public Sub Key(ByVal k As Keys)
        Run("Form1_KeyDown", Form, New KeyEventArgs(k))
    End Sub

    Public Sub Press(ByVal button As String)
        Run("buttons_MouseDown", Ctl(Of PictureBox)(button), Nothing)
        Run("buttons_MouseUp", Ctl(Of PictureBox)(button), Nothing)
        ' The buttons take one press in 200 ms.
        Threading.Thread.Sleep(250)
    End Sub

    Public Sub Tune(ByVal c As Integer)
        UI(Sub() Form.state.curState.setC(c, True))
    End Sub

    Public ReadOnly Property CVal As Integer
        Get
            Return UI(Function() Form.state.curState.CVal)
        End Get
    End Property

    Public Function Ctl(Of T As Control)(ByVal name As String) As T
        Return CType(Form.Controls(name), T)
    End Function

    Public Sub ClearPrinted()
        SyncLock printed
            printed.Clear()
        End SyncLock
    End Sub

    ''' <summary>The commands the unit received since the last clear, PTT polls left out.</summary>
    Public Function Received() As String()
        ' What the unit prints reaches this process a moment later.
        Thread.Sleep(300)
        SyncLock printed
            Return printed.Where(Function(l) Not l.StartsWith("PTT")).ToArray()
        End SyncLock
    End Function

    Public Sub WaitPrinted(ByVal line As String)
        WaitFor(Function()
                    SyncLock printed
                        Return printed.Contains(line)
                    End SyncLock
                End Function, "the unit did not print " & line)
    End Sub

    Public Sub WaitFor(ByVal cond As Func(Of Boolean), ByVal what As String, Optional ByVal seconds As Integer = 20)
        Dim limit As Date = Now.AddSeconds(seconds)
        Do Until cond()
            If Now > limit Then Throw New TimeoutException(what)
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>A copy, made on the program's thread, of an image the program holds.</summary>
    Public Function Copy(ByVal f As Func(Of Image)) As Bitmap
        Return UI(Function() New Bitmap(f()))
    End Function

    Public Function Differ(ByVal a As Bitmap, ByVal b As Bitmap) As Boolean
        Return Drawn(a, b) + Drawn(b, a) > 0
    End Function

    ''' <summary>Pixels of bmp that are neither transparent nor the colour of background.</summary>
    Public Function Drawn(ByVal bmp As Image, Optional ByVal background As Bitmap = Nothing) As Integer
        Dim b As New Bitmap(bmp)
        For y As Integer = 0 To b.Height - 1
            For x As Integer = 0 To b.Width - 1
                Dim c As Color = b.GetPixel(x, y)
                If c.A <> 0 AndAlso (background Is Nothing OrElse c <> background.GetPixel(x, y)) Then Drawn += 1
            Next
        Next
    End Function
End Module

<CollectionDefinition("program", DisableParallelization:=True)>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class

''' <summary>Closes the program and unplugs the unit when the tests end.</summary>
Public Class ProgramFixture
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        If App.Form IsNot Nothing AndAlso Not App.Form.IsDisposed Then App.CloseProgram()
        App.Unplug()
    End Sub
End Class
