' Extends the main form with memory persistence, the frequency calibration tables, the shutdown
' sequence and image swapping for the title buttons. setFrTable loads calibration text files into
' tblFr, which holds rows of capacity position and frequency in hertz for each band, and into the
' tblIniFin summaries. getFr, getPosFromFreq and SetFrOLD interpolate linearly between
' neighbouring rows to convert in either direction. Memories are written to and read from
' propbag.txt beside the executable, with state producing and parsing the text. Errors are logged
' and raise the shared bError flag, which the closing handler checks before saving memories.
Imports ZBobb
Imports System.Threading
Imports System.IO
Imports System.Drawing.Image
Imports System.Security.Permissions
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Imports System.Windows.Forms

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "MEMORIES"

    ''' <summary>
    ''' Receives keyboard focus each time the form is activated (see Form1_Activated).
    ''' </summary>
    Public WithEvents tbMemDummy As ZBobb.AlphaBlendTextBox

    ''' <summary>
    ''' Setting the flag logs the name of the calling method, taken from stack frame 1. If the stack
    ''' cannot be inspected, an empty log line is written instead. The value is stored in either
    ''' case.
    ''' </summary>
    Public Shared Property bError As Boolean
        Get
            Return bError1
        End Get
        Set(value As Boolean)
            Try
                Dim st As New StackTrace()
                Dim sf As StackFrame = st.GetFrame(1)
                Dim c = sf.GetMethod()
                dlg_Log.logfile(Nothing, "bError: " & c.Name)
            Catch ex As Exception
                dlg_Log.logfile(Nothing, "")
            End Try
            bError1 = value
        End Set
    End Property

    ''' <summary>
    ''' Saves every memory as text to propbag.txt in the executable's folder. The folder is found by
    ''' splitting the executable path on backslashes and dropping the last piece. FileMode.Create
    ''' overwrites any earlier file. On failure the error is logged, bError is raised and the
    ''' exception text is shown to the user.
    ''' </summary>
    Private Sub ArchivoGuardar()

            Dim fs As System.IO.FileStream = Nothing
            Try
                Dim Filename As String
                Filename = Application.ExecutablePath
                Dim FilenameDivided() As String = Split(Filename, "\")
                ' Setting the upper bound to Length - 2 drops the final element. For a path split
                ' into four pieces, the bound becomes 2 and the fourth piece, the file name, is
                ' dropped.
                ReDim Preserve FilenameDivided(FilenameDivided.Length - 2)
                Filename = Join(FilenameDivided, "\") & "\propbag.txt"
                fs = New System.IO.FileStream(Filename, System.IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.Read)
                Dim sr As New System.IO.StreamWriter(fs)
                sr.Write(state.memAllToString())
                sr.Close()
                fs.Close()
            Catch ex As Exception
                dlg_Log.logfile(ex, "")
                bError = True
                MessageBox.Show(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Reads the propbag.txt written by ArchivoGuardar and hands the whole text to
        ''' state.parseAllMemories. A missing file is not an error and leaves the memories
        ''' untouched. Read or parse errors are logged and raise bError without a message box.
        ''' </summary>
        Private Sub ArchivoLeer()
            Try
                Dim fs As System.IO.FileStream
                Dim Filename As String = "\propbag.txt"
                Dim action As String
                Dim sr As IO.StreamReader

                Filename = Application.ExecutablePath
                Dim FilenameDivided() As String = Split(Filename, "\")
                ReDim Preserve FilenameDivided(FilenameDivided.Length - 2)
                Filename = Join(FilenameDivided, "\") & "\propbag.txt"
                If (File.Exists(Filename)) Then
                    fs = New System.IO.FileStream(Filename, IO.FileMode.Open)
                    sr = New System.IO.StreamReader(fs)
                    action = sr.ReadToEnd
                    sr.Close()
                    fs.Close()
                    state.parseAllMemories(action)
                End If
            Catch ex As Exception
                dlg_Log.logfile(ex, "")
                bError = True
            End Try
        End Sub


#End Region

    ''' <summary>
    ''' A right-click on any of the three title buttons opens the context menu through menuContexto,
    ''' while any other mouse button swaps in the pressed image. The sender is late-bound, so its
    ''' Image property is resolved at run time.
    ''' </summary>
    Private Sub btnAbout_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnAbout.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            menuContexto(sender, e)
        Else
            sender.image = My.Resources.Boton_INTERR_ON
        End If
    End Sub

    ''' <summary>
    ''' Hover and leave set the over and off images, giving btnAbout and btnMinimize the same
    ''' three-state look.
    ''' </summary>
    Private Sub btnAbout_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles btnAbout.MouseHover
        sender.Image = My.Resources.Boton_INTERR_OVER
    End Sub

    Private Sub btnAbout_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles btnAbout.MouseLeave
        sender.Image = My.Resources.Boton_INTERR_OFF
    End Sub

    Private Sub btnMinimize_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnMinimize.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            menuContexto(sender, e)
        Else
            sender.image = My.Resources.Boton_ON
        End If
    End Sub

    Private Sub btnMinimize_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles btnMinimize.MouseHover
        sender.Image = My.Resources.Boton_OVER
    End Sub

    Private Sub btnMinimize_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles btnMinimize.MouseLeave
        sender.Image = My.Resources.Boton_OFF
    End Sub

    ''' <summary>
    ''' The close button follows the same pattern with its own X images. Here each handler logs and
    ''' raises bError if the image swap throws.
    ''' </summary>
    Private Sub btnClose_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnClose.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                menuContexto(sender, e)
            Else
                sender.Image = My.Resources.Boton_X_OFF
            End If
        Catch ex As Exception
            dlg_Log.logfile(ex, "")
            bError = True
        End Try
    End Sub

    Private Sub btnClose_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.MouseHover
        Try
            sender.Image = My.Resources.Boton_X_ON
        Catch ex As Exception
            dlg_Log.logfile(ex, "")
            bError = True
        End Try
    End Sub

    Private Sub btnClose_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.MouseLeave
        Try
            sender.Image = My.Resources.Boton_X_OVER
        Catch ex As Exception
            dlg_Log.logfile(ex, "")
            bError = True
        End Try
    End Sub

    ''' <summary>
    ''' Shows Form3 modally with this form as owner, so this form stays blocked until Form3 is
    ''' closed.
    ''' </summary>
    Private Sub btnAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAbout.Click
        Dim f As New Form3
        f.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Converts a capacity position into a frequency label for a 1-based band by interpolating
    ''' between two neighbouring rows of tblFr. The search stops at the first row after row 0 whose
    ''' capacity is below the requested one, so rows are expected in falling capacity order. If no
    ''' row is lower, the loop leaves i at the last row and the last segment is extrapolated. An
    ''' out-of-range band returns an empty string. Any exception, such as one from a band with fewer
    ''' than two rows, is swallowed, and the empty string is returned.
    ''' </summary>
    Public Function getFr(capacity As Integer, iBand As Integer) As String
        Dim freq As String = ""
        Try
            Try
                iBand -= 1  'llega desde menú contextual 1..n
                If iBand >= tblFr.Length Then Return ""
                '--- interpolate pos (capacity) to freq 
                Dim i As Integer = -1
                Dim f1 As Double = -1
                Dim i1, i2 As Integer
                For i = 0 To tblFr(iBand).Length - 2
                    If i <> 0 Then If tblFr(iBand)(i)(0) < capacity Then Exit For
                Next
                i1 = CInt(maxByte - tblFr(iBand)(i - 1)(0))
                i2 = CInt(maxByte - tblFr(iBand)(i)(0))
                ' The two mirrorings about maxByte cancel, so i1 and i2 end up as the raw table
                ' positions.
                i2 = maxByte - i2
                i1 = maxByte - i1
                ' Example: with rows (200, 7000000) and (100, 7200000) and capacity 150, the
                ' result is 7000000 + (150 - 200) * 200000 / (100 - 200) = 7100000, shown as
                ' "7.100 MHz".
                f1 = CDbl(tblFr(iBand)(i - 1)(1) + (capacity - i1) * (tblFr(iBand)(i)(1) - tblFr(iBand)(i - 1)(1)) / (i2 - i1))
                freq = String.Format(us, "{0:##0.000} MHz", f1 / 1000000)
            Catch

            End Try
        Catch ex As Exception
            dlg_Log.logfile(ex, "")
            bError = True
        End Try
        Return freq
    End Function

    '------------------- 
    Public Function SetFrOLD(ByRef frKHz As Double) As Boolean
        ' Tunes to a frequency given in kilohertz; F is converted to hertz to match tblFr.
        ' enUsoBtn blocks re-entry by returning False at once. The tables are loaded on demand
        ' when fewer than two bands exist.
        If enUsoBtn Then Return False
        Try
            enUsoBtn = True
            Dim band As Integer
            Dim j As Integer = 0
            Dim F As Double = frKHz * 1000
            If tblFr.GetLength(0) < 2 Then setFrTable()
            'multilevel
            Dim i As Integer
            ' Picks the first band whose last row reaches F. With bands in rising frequency order,
            ' this is the lowest band covering F.
            For i = 0 To tblFr.Length - 1
                If Convert.ToDouble(tblFr(i)(tblFr(i).Length - 1)(1)) >= F Then Exit For
            Next
            If i < tblFr.Length Then
                band = i + 1
                If i < 0 Then i = 0
                ' The band index is capped at 5, the sixth band. An F below the first frequency of
                ' band 0 is raised to that frequency, so low requests land at the start of band 0.
                If i > 5 Then i = 5
                If F < Convert.ToDouble(tblFr(0)(0)(1)) Then F = Convert.ToDouble(tblFr(0)(0)(1))
                Dim bandN As Integer = i
                Dim pos1, j2, posSet As Integer
                Dim f1 As Double
                ' Inside the band, j2 is the first row after row 0 whose frequency is above F, or
                ' the last row when there is none. The position is then interpolated between rows
                ' j2 - 1 and j2. Example: rows (200, 7000000) and (100, 7200000) with frKHz 7100
                ' give 200 - 100000 * 100 / 200000 = 150.
                For j2 = 1 To tblFr(i).Length - 1
                    If Convert.ToDouble(tblFr(bandN)(j2)(1)) > F Then Exit For
                Next
                If j2 >= tblFr(bandN).Length Then
                    j2 = tblFr(bandN).Length - 1
                End If
                pos1 = Convert.ToInt32(tblFr(bandN)(j2 - 1)(0))
                posSet = Convert.ToInt32(tblFr(bandN)(j2)(0))
                f1 = pos1 - (F - Convert.ToDouble(tblFr(bandN)(j2 - 1)(1))) * (pos1 - posSet) / (tblFr(bandN)(j2)(1) - tblFr(bandN)(j2 - 1)(1))
                j = CInt(f1)
                band = bandN + 1
            Else 'choose max freq, Max band
                i = tblFr.Length - 1
                band = i + 1    ' tblFr.Length
                j = 0
            End If
            bSetFr = True
            ' Negative positions are clamped to 0.
            If j < 0 Then j = 0
            Try
                enUsoBtn = False
                ' If conectar fails, the band and position are left unchanged, but
                ' desconectarDummy still runs in Finally and the function still returns True.
                ' False is returned only on re-entry or when the outer block throws.
                If conectar(False, True) = False Then Exit Try
                state.setBand(band, True)
                state.curState.Paso = 2
                state.curState.setC(j, True)
                lblFr.Text = String.Format(us, "{0:##.##0 MHz}", F / 1000000)
            Catch ex As Exception
                dlg_Log.logfile(ex, "")
                bError = True
            Finally
                desconectarDummy()
            End Try
        Catch ex As Exception
            dlg_Log.logfile(ex, "")
            bError = True
            bSetFr = False
            Return False
        Finally
            enUsoBtn = False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Works the other way from getFr: interpolates the capacity value for a frequency in hertz
    ''' within a 1-based band. It uses the first row after row 0 whose frequency exceeds freq, so
    ''' rising frequencies are expected, then maps the result through getPosFromCVal with the same
    ''' band number. When an exception is caught, the function runs off its end and returns 0.
    ''' </summary>
    Public Function getPosFromFreq(ByRef freq As Double, iBand As Integer) As Integer
        Try
            Try
                iBand -= 1  'llega 1..n
                If iBand >= tblFr.Length Then Return ""
                Dim p1, p2, i As Integer
                Dim f1 As Double
                For i = 0 To tblFr(iBand).Length - 2
                    If i <> 0 Then If Convert.ToDouble(tblFr(iBand)(i)(1)) > freq Then Exit For
                Next
                p1 = Convert.ToInt32(tblFr(iBand)(i - 1)(0))
                p2 = Convert.ToInt32(tblFr(iBand)(i)(0))
                ' Example: with rows (200, 7000000) and (100, 7200000), freq 7100000 gives 200 +
                ' 100000 * (100 - 200) / 200000 = 150 before the getPosFromCVal mapping.
                f1 = p1 + (freq - Convert.ToDouble(tblFr(iBand)(i - 1)(1))) * (p2 - p1) / (tblFr(iBand)(i)(1) - tblFr(iBand)(i - 1)(1))
                Return getPosFromCVal(CInt(f1), iBand + 1)
            Catch ex As Exception
                dlg_Log.logfile(ex, "")
                bError = True
            End Try
        Catch ex As Exception
            dlg_Log.logfile(ex, "")
            bError = True
        End Try

    End Function

    ''' <summary>
    ''' Finds a data file, first in the executable's folder and then in each immediate subdirectory
    ''' of the current working directory, returning the first path that exists. When nothing is
    ''' found, the last path tried is returned anyway; it is empty only if building the first path
    ''' failed. Errors while listing folders are swallowed.
    ''' </summary>
    Public Shared Function getNomPath(nom As String) As String
        Dim sSalida As String = ""
        Try
            Dim sExeName As String = Application.ExecutablePath
            Dim sFilenameDivided() As String = Split(sExeName, "\")
            ReDim Preserve sFilenameDivided(sFilenameDivided.Length - 2)
            Dim sPath As String = Join(sFilenameDivided, "\")
            sSalida = sPath & "\" & nom
            If File.Exists(sSalida) Then Return sSalida
            Dim subdirectoryEntries As String() = Directory.GetDirectories(Directory.GetCurrentDirectory())
            Dim sD As String
            For Each sD In subdirectoryEntries
                sSalida = sD & "\" & nom
                If File.Exists(sSalida) Then Return sSalida
            Next
        Catch
        End Try
        Return sSalida
    End Function

    ''' <summary>
    ''' Loads one calibration table for each name in tblFrNoms into tblFr and tblIniFin, first
    ''' resetting the band to 1 when state exists. Each file is split on CRLF. A non-blank line
    ''' needs a whitespace-separated integer capacity and a frequency in MHz, read with the us
    ''' culture; extra fields are ignored. A bad field shows a message and skips only that line. A
    ''' file that cannot be opened ends the whole load through the outer handler, with bError set.
    ''' </summary>
    Public Sub setFrTable()     '2017-04-07... // Multi-Table...
        Try
            Dim iTable As Integer
            Dim i As Integer
            Dim posDouble As Double
            Dim nn As Integer = 0
            If state IsNot Nothing Then state.setBand(1, True)
            For iTable = 0 To tblFrNoms.Length - 1
                Dim fs As New System.IO.FileStream(getNomPath(tblFrNoms(iTable)), IO.FileMode.Open, IO.FileAccess.Read)
                Dim sr As New System.IO.StreamReader(fs)
                Dim fr As String = sr.ReadToEnd
                sr.Close()
                Dim v() As String = Split(fr, vbCrLf)
                ' ReDim Preserve with nn at 0 and an upper bound of 4 also shrinks arrays left
                ' from an earlier load, so a reload starts each table fresh.
                ReDim Preserve tblFr(iTable)
                ReDim Preserve tblIniFin(iTable)
                nn = 0
                ReDim Preserve tblFr(iTable)(nn)
                ReDim Preserve tblIniFin(iTable)(4)
                Dim f As Double = 0
                Dim x As Integer = 0
                For i = 0 To v.Length - 1
                    v(i) = Trim(v(i))
                    If v(i) = "" Then Continue For
                    Dim s() As String = Regex.Split(v(i), "\s+")
                    Try
                        If (s.Length > 1) Then
                            If Not Integer.TryParse(s(0), x) Then
                                MsgBox("Found error for capacity in line " & (1 + i).ToString & vbCrLf & "in " _
                                & tblFrNoms(iTable) & ": " & s(0))
                                Continue For
                            End If
                            If Not Double.TryParse(s(1), Globalization.NumberStyles.Number, us, posDouble) Then
                                MsgBox("Found error for frequency in line " & (1 + i).ToString & vbCrLf & "in " _
                                    & tblFrNoms(iTable) & ": " & s(1))
                                Continue For
                            End If
                            ReDim Preserve tblFr(iTable)(nn)
                            ' Each row becomes a two-element array holding the capacity and the
                            ' frequency in hertz.
                            ReDim Preserve tblFr(iTable)(nn)(1)

                            tblFr(iTable)(nn)(0) = x
                            tblFr(iTable)(nn)(1) = CDec(posDouble * 1000000)

                            ' tblIniFin layout: 0 is the first capacity, 1 the first frequency in
                            ' MHz, 2 its getPosFromCVal value, 3 the first capacity minus the
                            ' latest, and 4 getPosFromCVal of the latest. Slots 3 and 4 are
                            ' overwritten on every row, so they end up describing the last row.
                            If nn = 0 Then
                                tblIniFin(iTable)(0) = x
                                tblIniFin(iTable)(1) = (posDouble)
                                tblIniFin(iTable)(2) = getPosFromCVal(x, -1)
                            End If
                            tblIniFin(iTable)(3) = (tblIniFin(iTable)(0) - x)
                            tblIniFin(iTable)(4) = getPosFromCVal(x, -1)
                            nn += 1
                            ' From the second row on, each change in the whole-MHz part appends
                            ' two slots: the new whole-MHz value and a placeholder for its
                            ' position. Raising the upper bound to Length + 1 adds two elements,
                            ' and Length - 2 is the first of them. Example: rows at 7.05, 7.10 and
                            ' 8.02 MHz add one pair holding 8.
                            If nn > 1 Then
                                If Math.Floor(posDouble) <> Math.Floor(f) Then
                                    ReDim Preserve tblIniFin(iTable)(tblIniFin(iTable).Length + 1)
                                    tblIniFin(iTable)(tblIniFin(iTable).Length - 2) = Math.Floor(posDouble)
                                End If
                            End If
                            f = posDouble
                        End If
                    Catch ex As Exception
                        MsgBox("Found error in line " & (1 + i).ToString & vbCrLf & "in " _
                               & tblFrNoms(iTable) & ": " & s(0))
                    End Try
                Next
                ' The placeholders are filled only after all rows are read, because getPosFromFreq
                ' needs this table's tblFr to be complete. Pairs start at index 5, so each
                ' position sits at i + 1. For the pair holding 8, getPosFromFreq is asked for
                ' 8000000 Hz.
                For i = 5 To tblIniFin(iTable).Length - 1 Step 2
                    f = tblIniFin(iTable)(i)
                    tblIniFin(iTable)(i + 1) = getPosFromFreq(f * 1000000, iTable + 1)
                Next
            Next
        Catch ex As Exception
            dlg_Log.logfile(ex, "")
            bError = True
        End Try
    End Sub

    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        tbMemDummy.Focus()
    End Sub

    ''' <summary>
    ''' Shutdown runs in a fixed order, with each step in its own Try so that a failure cannot stop
    ''' the later ones. XJ0 runs first while still connected; then tareasClose disconnects and the
    ''' status form closes; then memories are saved; then the exit line is logged.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Static bSaliendo As Boolean = False

        Try
            Try
                '-->This Disconnects XJ0 if NOT inlive
                Try
                    state.cat1.XJ0()  'save mem ... need to be connected
                Catch ex As Exception

                End Try
                'calls tareasclose()
                Try
                    bSaliendo = True
                    bNeedsToClose = True
                    tareasClose()

                    If formDevStatus IsNot Nothing Then formDevStatus.Close()  'closes Ours

                Catch ex As Exception

                End Try
                Try
                    ' Memories are written only when no error has been flagged; otherwise the user
                    ' is warned instead.
                    If Not bError Then
                        If Not state Is Nothing Then writeMemoriesString(state.memAllToString())
                    Else
                        MsgBox("There has been an error. Application is about to close.")
                    End If
                    ' Len returns a nonzero count for a non-empty PTTmsg, which counts as True.
                    ' The message is then logged, shown and followed by the closing warning.
                    If Len(PTTmsg) Then
                        dlg_Log.logfile(Nothing, PTTmsg)
                        MsgBox(PTTmsg)
                        MsgBox("There has been an error. Application is about to close.")
                    End If
                Catch ex As Exception

                End Try
                Try
                    ' propbag.txt is likewise written only when no error is flagged. The exit line
                    ' is logged in Finally whether or not the write succeeds.
                    If Not bError Then ArchivoGuardar()
                Catch ex As Exception

                Finally

                    Try
                        Dim nw As New Date(Now.Ticks)
                        dlg_Log.logfile(Nothing, "------------- EXIT ------------" & nw.ToLongDateString & " " & nw.ToLongTimeString)
                    Catch ex As Exception

                    End Try
                End Try
            Catch ex As Exception

            End Try
        Finally
            Try
                ' The serial link is closed in the outer Finally, so this runs even if every
                ' earlier step threw.
                RS232.xj.close()
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer, signals bStopPaso_x_1 and disconnects, swallowing any error. The static
    ''' bSaliendo guard returns at once for a call made while one is already running. The guard is
    ''' cleared in Finally, so a later call does the work again.
    ''' </summary>
    Public Sub tareasClose()
        Static bSaliendo As Boolean = False
        If bSaliendo Then Exit Sub
        Try
            bSaliendo = True
            Timer1.Stop()
            bStopPaso_x_1 = True
            Try
                desconectar()
            Catch ex As Exception
            End Try

        Catch ex As Exception
        Finally
            bSaliendo = False
        End Try
    End Sub

End Class
