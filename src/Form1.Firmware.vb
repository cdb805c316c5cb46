' Builds memory-transfer data from a loaded hex file and, in reprogram mode, writes it to the
' device over the serial port. grabaPaquetes takes an address window given as hex strings and
' collects bytes either from the rows of ds.Tables(0) or from a space-separated hex string. It
' places them in br2 behind a 10-byte header, or as bare 64-byte blocks when reprogramming. Each
' reprogram block is sent with address and command bytes and then read back pair by pair to check
' it. fileOpen parses a hex file into a HexPic, pads its addresses into full aligned rows with
' blank values, clears ds and passes the rows to fillRows. The family flags np1012 and np1216
' steer row width, blank values and address limits in both methods.
Imports System.Text
Imports System.Threading
Imports Tiny_CAT.RS232
Imports System.ComponentModel
Imports System.IO
Imports System.Globalization
Imports System.Data.OleDb

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Function grabaPaquetes(ini As String, fin As String, esEEPROM As Boolean, rdwr As Integer, datos As String, REPROGRAMAR As Boolean) As Boolean
        ' Timer1 is stopped for the whole exchange and nothing in this method starts it again.
        Timer1.Stop()

        ' The progress window is closed by the Finally block on every exit path, including the
        ' early returns.
        Dim prg As progress = New progress
        prg.Show()

        ' Packet buffer of 200001 bytes, filled through the index i2 and trimmed to the exact
        ' packet length further down.
        Dim br2(200000) As Byte
        ' b1 holds extra command bytes that go after the header; it is empty, so the length field
        ' below is 0 and the copy loop adds nothing.
        Dim b1() As Byte = {}

        Try
            ' Requests below 100 need data, either a loaded hex table or an explicit datos string.
            If rdwr < 100 And ds.Tables.Count = 0 And datos = "" Then
                MsgBox("There is no opened hex file.")
                Return False
            End If

            Dim iiniReprog, ifinReprog1, ifinReprog2 As Integer
            Dim iini, ifin As Integer

            Dim i As Integer
            Dim w As Integer = Integer.Parse(fin, NumberStyles.HexNumber) - Integer.Parse(ini, NumberStyles.HexNumber) + 1
            If rdwr >= 100 And rdwr <= 101 Then
                ifin = Integer.Parse(ini, NumberStyles.HexNumber)
                w = 0
            End If

            ' w is the inclusive byte count of the window: ini "100" and fin "13F" give 0x13F -
            ' 0x100 + 1 = 64.
            w = Integer.Parse(fin, NumberStyles.HexNumber) - Integer.Parse(ini, NumberStyles.HexNumber) + 1

            iini = Integer.Parse(ini, NumberStyles.HexNumber)
            ifin = Integer.Parse(fin, NumberStyles.HexNumber)

            Dim sm As Integer

            Dim fMA As Integer

            ' Keeps the last six hex digits, so ini "800" becomes "000800", three address bytes
            ' from high to low.
            ini = Mid("000000" + ini, Len("000000" + ini) - 6 + 1, 6)
            fin = "000000" + fin

            ' For group commands the end address sent is the start of the last group, not the last
            ' byte: fin "FFF" with rdwr 0 becomes "FF8". rdwr 12 subtracts Bulk-1 instead.
            If rdwr = 0 Or rdwr = 10 Or rdwr = 11 Then
                fin = "000000" + Hex(Integer.Parse(fin, NumberStyles.HexNumber) - 7)
            ElseIf rdwr = 12 Then
                fin = "000000" + Hex(Integer.Parse(fin, NumberStyles.HexNumber) - (Integer.Parse(Bulk) - 1))
            End If

            fin = Mid("000000" + fin, Len("000000" + fin) - 6 + 1, 6)

            If rdwr = 100 Then

            ElseIf rdwr = 101 Then

            End If


            Dim i2 As Integer = 0

            ' Byte 0 of a non-reprogram packet is 3. Bytes 1-2 carry the length of b1 and a flag,
            ' which is 1 under 256 and 2 otherwise.
            br2(i2) = 3
            i2 += 1

            If REPROGRAMAR = False Then

                If b1 Is Nothing Then
                    MsgBox("rdwr=" & rdwr.ToString & " " & ini & " " & fin)
                    Throw New Exception("Error in command length.")
                End If

                If b1.Length < 256 Then
                    br2(i2) = b1.Length
                    i2 += 1
                    br2(i2) = 1
                    i2 += 1
                Else
                    br2(i2) = b1.Length - 256
                    i2 += 1
                    br2(i2) = 2
                    i2 += 1
                End If
            Else


                ' iiniReprog and ifinReprog2 fix the ends of the full range for the progress bar
                ' and the stop test. ifinReprog1 may be shortened to where the hex data ends.
                iiniReprog = iini
                ifinReprog1 = ifin
                ifinReprog2 = ifin

                Dim iic As Integer

                ' iic becomes the address of the last table row, parsed from hex column 0.
                iic = ds.Tables(0).Rows.Count
                iic = Integer.Parse(CStr(ds.Tables(0).Rows(iic - 1)(0)), NumberStyles.HexNumber)
                ' fMA is the address from which read-back mismatches end the block instead of
                ' failing. It is normally 15 past the last row, or the third-last row's address
                ' when the last row is 0x300008; if that lookup fails, the first value stays.
                fMA = iic + 15
                If Hex(iic) = "300008" Then
                    Try
                        fMA = Integer.Parse(CStr(ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 3)(0)), NumberStyles.HexNumber)
                    Catch ex As Exception

                    End Try


                End If
                ' When the data ends before the requested end, the block stepping is limited to 8
                ' past the last row address.
                If iic < ifinReprog1 Then
                    ifinReprog1 = iic + 8
                End If

                ' Each reprogram pass covers 64 addresses, iini to iini+63.
                ifin = iini + 63

                dlg_Log.logfile(Nothing, "iiniReprog=" & Hex(iiniReprog) & " ifinReprog2=" & Hex(ifinReprog2))

' Start of each 64-byte block pass. i2 restarts at 0, so the block's data begins at br2(0) with no
' header.
NV0:            i2 = 0
                w = 64
                ini = Strings.Right("000000" + Hex(iini), 6)
                fin = Strings.Right("000000" + Hex(ifin), 6)

                dlg_Log.logfile(Nothing, "ini=" & ini & " fin=" & fin)

            End If

            If REPROGRAMAR = False Then


                ' Start and end go out as three bytes each, high byte first: "000800" gives 0x00,
                ' 0x08, 0x00.
                br2(i2) = Integer.Parse(Mid(ini, 1, 2), NumberStyles.HexNumber)
                i2 += 1
                br2(i2) = Integer.Parse(Mid(ini, 3, 2), NumberStyles.HexNumber)
                i2 += 1
                br2(i2) = Integer.Parse(Mid(ini, 5, 2), NumberStyles.HexNumber)
                i2 += 1

                br2(i2) = Integer.Parse(Mid(fin, 1, 2), NumberStyles.HexNumber)
                i2 += 1
                br2(i2) = Integer.Parse(Mid(fin, 3, 2), NumberStyles.HexNumber)
                i2 += 1
                br2(i2) = Integer.Parse(Mid(fin, 5, 2), NumberStyles.HexNumber)
                i2 += 1
            Else


            End If
            If REPROGRAMAR = False Then
                ' Group size byte: 8 for 0/10/11, Bulk for 12, and 1 for every other command.
                If rdwr = 0 Or rdwr = 10 Or rdwr = 11 Then
                    br2(i2) = 8
                    i2 += 1
                ElseIf rdwr = 3 Then
                    br2(i2) = 1
                    i2 += 1
                ElseIf rdwr = 10 Then
                    br2(i2) = 8
                    i2 += 1
                ElseIf rdwr = 12 Then
                    br2(i2) = Integer.Parse(Bulk)
                    i2 += 1
                Else
                    br2(i2) = 1
                    i2 += 1

                End If
                For i = 0 To b1.Length - 1
                    br2(i2) = b1(i)
                    i2 += 1
                Next
                ' Commands 100 and 101 carry no data: w is 0 and the packet is the header alone.
                If rdwr >= 100 And rdwr <= 101 Then
                    w = 0
                    GoTo xy
                End If

                ' Finds the first table row whose address is within one of iini on either side; i
                ' keeps that row index for NV1.
                If datos = "" Then
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        If Math.Abs(Integer.Parse(CStr(ds.Tables(0).Rows(i)(0)), NumberStyles.HexNumber) - iini) < 2 Then
                            GoTo NV1
                        End If
                    Next

                    ' With no matching row there are four outcomes. For np1012 in a config zone,
                    ' the last row is used. For np1216 outside a code zone, each address gets the
                    ' 3-byte {4,0,6} command and the method returns. For np1216 code, NV1 starts
                    ' with i past the last row, so the packet is all padding. Otherwise True is
                    ' returned with nothing sent.
                    If np1012 AndAlso InStr(LCase(zona), "config") <> 0 Then
                        i = ds.Tables(0).Rows.Count - 1
                    Else
                        If np1216 AndAlso (InStr(LCase(zona), "code") = 0) Then
                            Dim b0() As Byte = {4, 0, 6}
                            For i = iini To ifin
                                If rs.Write(b0) <> b0.Length Then
                                    Return False
                                End If
                            Next
                        ElseIf np1216 Then
                            '16 bits instruction : write block as is
                            GoTo NV1
                        End If
                        Return True
                    End If

                End If
            Else


            End If
NV1:
            ' iAS is the row index to start from. In reprogram mode it carries over between
            ' blocks, because GoTo xy leaves i on the row that was being copied.
            Dim iAS As Integer = i
            Dim iAS2 As Integer = iini - 8
            If np1012 Then
                iAS2 = iini - 4
            End If
            If datos = "" Then
                ' Each row holds a hex base address in column 0 and four 4-digit hex words in
                ' columns 1 to 4.
                For i = iAS To ds.Tables(0).Rows.Count - 1

                    Dim fila1 As Integer

                    fila1 = Integer.Parse(CStr(ds.Tables(0).Rows(i)(0)), NumberStyles.HexNumber)

                    ' For np1216 the row at 0x2006 (8198) is skipped unless it is the last row.
                    If np1216 AndAlso fila1 = 8198 AndAlso i < ds.Tables(0).Rows.Count - 1 Then
                        Continue For
                    End If
                    Dim ifila As Integer

                    ' ifila is the first address of the next row, so no byte past this row's span
                    ' is taken from it. fila1 = 0x10 gives 0x18, or 0x14 for np1012.
                    ifila = Math.Floor((fila1 + 8) / 8) * 8
                    Dim fc As Integer = 8
                    If np1012 Then
                        ifila = Math.Floor((fila1 + 4) / 4) * 4
                        fc = 4
                    End If
                    iAS2 = fila1

                    ' c1 is the address offset within the row. Each word goes out low byte first
                    ' (characters 3-4), then high byte (characters 1-2).
                    Dim c1 As Integer = 0
nv2:
                    For j1 As Integer = 1 To 4

                        iAS2 = fila1 + c1
                        ' A byte is copied only when its address is in the window and inside this
                        ' row. For np1012 outside reprogramming, the low byte does not advance c1,
                        ' so both bytes of a word share one address.
                        If (iini <= iAS2) And (iAS2 <= ifin) And (iAS2 < ifila) Then
                            br2(i2) = Integer.Parse(Mid(CStr(ds.Tables(0).Rows(i)(j1)), 3, 2), NumberStyles.HexNumber)

                            If REPROGRAMAR = False AndAlso np1012 Then

                            Else
                                c1 += 1
                            End If
                            iAS = iAS2
                            i2 += 1

                        ElseIf iAS2 > ifin Then
                            ' An address past ifin ends the copy for this packet; when
                            ' reprogramming, ifinReprog1 is also pulled down to this block's end.
                            If REPROGRAMAR And iAS2 > ifinReprog1 Then
                                ifinReprog1 = ifin
                            End If
                            GoTo xy
                        Else
                            ' For an address below the window or past the row, c1 advances by one
                            ' and the high byte of this word is skipped.
                            c1 += 1
                            GoTo nv3
                        End If
                        iAS2 = fila1 + c1

                        ' rdwr 3 sends each data byte twice, which is why sm adds w again for it.
                        If rdwr = 3 Then
                            br2(i2) = br2(i2 - 1)
                            i2 += 1
                        End If
                        If (iini <= iAS2) And (iAS2 <= ifin) And (iAS2 < ifila) Then
                            br2(i2) = Integer.Parse(Mid(CStr(ds.Tables(0).Rows(i)(j1)), 1, 2), NumberStyles.HexNumber)

                            If np1012 Then

                            Else

                            End If
                            iAS = iAS2
                            i2 += 1
                            c1 += 1

                        ElseIf iAS2 > ifin Then
                            If REPROGRAMAR And iAS2 > ifinReprog1 Then
                                ifinReprog1 = ifin
                            End If
                            GoTo xy
                        Else
                            ' A high byte outside the window or row is written as maxByte in its
                            ' place, without advancing c1.
                            br2(i2) = maxByte
                            i2 += 1
                            If REPROGRAMAR Then

                            End If

                        End If
                        If rdwr = 3 Then
                            br2(i2) = br2(i2 - 1)
                            i2 += 1
                        End If
nv3:
                    Next
                    iAS2 = fila1 + c1

                    ' Yields the rest of the time slice between rows; it does not pump window
                    ' messages.
                    Thread.Sleep(0)

                Next
            Else
                ' For explicit data, tokens are split on single spaces and the last token is
                ' neither copied nor counted: "0A 1B " gives w = 2.
                Dim ec = Split(datos, " ")
                w = ec.Length - 1

                For i = 0 To ec.Length - 2
                    Try
                        ' A token that is not hex makes the method return False.
                        br2(i2) = Integer.Parse(ec(i), NumberStyles.HexNumber)
                        i2 += 1
                    Catch ex As Exception
                        MsgBox("Error in data: " & datos)
                        Return False
                    End Try

                    If rdwr = 3 Then
                        br2(i2) = br2(i2 - 1)
                        i2 += 1
                    End If

                Next
                ' For rdwr 20, halving w makes sm = w + 10 + w equal the token count plus 10 when
                ' that count is even.
                If rdwr = 20 Then
                    w = w / 2
                End If

            End If

xy:

            ' sm is the full packet length: 10 header bytes (marker, two length bytes, six address
            ' bytes, group size) plus b1 and the data. Example: rdwr 0 over 0x000-0x00F gives w 16
            ' and sm 26.
            If REPROGRAMAR = False Then
                sm = w + 10 + b1.Length
                If rdwr = 3 Then
                    sm = sm + w
                End If
                If rdwr = 20 Then
                    sm = sm + w
                End If


            Else
                ' A reprogram block is exactly 64 data bytes with no header.
                sm = w
            End If
            iAS2 = iAS + 1

            ' Short data is padded with maxByte up to sm. Having more bytes than sm is reported as
            ' an error and returns False.
            While i2 < sm
                br2(i2) = maxByte
                i2 += 1
                iAS2 += 1
            End While

            If i2 <> sm Then
                MsgBox("Error in writing length.")
                Return False
            End If

            ' Trims br2 to exactly i2 bytes; in reprogram mode this array is the block written at
            ' step 1.
            ReDim Preserve br2(i2 - 1)

            ' Per-block handshake, skipped when prueba is set.
            If REPROGRAMAR Then
                If prueba = False Then
                    ' The block's start address as three bytes, high to low, taken from the
                    ' six-digit ini.
                    Dim i1b As Integer = Integer.Parse(Mid(ini, Len(ini) - 5, 2), NumberStyles.HexNumber)
                    Dim i2b As Integer = Integer.Parse(Mid(ini, Len(ini) - 3, 2), NumberStyles.HexNumber)
                    Dim i3b As Integer = Integer.Parse(Mid(ini, Len(ini) - 1, 2), NumberStyles.HexNumber)
                    If i3b > maxByte Then
                        i3b = maxByte
                        Stop
                    End If

                    If i2b < 32 Then

                    End If
                    Dim NVG As Integer

                    ' Two-digit hex of the middle and low address bytes, used only in the log and
                    ' the window caption.
                    Dim i2bs As String = Hex(i2b)

                    If Len(i2bs) < 2 Then
                        i2bs = "0" & i2bs
                    End If
                    Dim i3bs As String = Hex(i3b)
                    If Len(i3bs) < 2 Then
                        i3bs = "0" & i3bs
                    End If
                    If Len(i3bs) < 2 Then
                        i3bs = "0" & i3bs
                    End If

                    dlg_Log.logfile(Nothing, "Updating...   address: " & i2bs & i3bs)
                    prg.Text = "Updating...   address: " & i2bs & i3bs

                    ' NVG runs from 0 to br2.Length, which is 65 for a 64-byte block. Step 0 sends
                    ' command 8 and expects reply 2. Step 1 sends 9, then the whole block, and
                    ' expects 33. Each later pass sends 7 and reads back two bytes to compare with
                    ' the block, advancing by 2.
                    For NVG = 0 To br2.Length - 1 + 1

                        ' Every step starts by sending the current three-byte address.
                        Dim b3() As Byte = {i1b, i2b, i3b}

                        If rs.Write(b3) = 0 Then

                            Throw New Exception("Error while updating. Parameters UHL")
                        End If


                        ' Percentage of the whole reprogram range done: start 0x1000, end 0x1FFF
                        ' and address 0x1800 give 0x800*100/0xFFF, about 50.
                        prg.ProgressBar1.Value = ((i1b * 65536 + i2b * 256 + i3b - (iiniReprog)) * 100) / (ifinReprog2 - iiniReprog)

                        Dim b4() As Byte = {8}
                        If NVG = 1 Then
                            b4(0) = 9
                        End If
                        If NVG > 1 Then
                            b4(0) = 7
                        End If
                        Dim l1 As Integer = rs.Write(b4)
                        If l1 <> b4.Length Then
                            prg.Close()
                            MsgBox(String.Format("Error while sending b2. nv1={0} lb2={1}", NVG, l1))
                            Return False
                        End If

                        If NVG = 0 Then
                            Application.DoEvents()

                        ElseIf NVG = 1 Then


                            Dim l2 As Integer = rs.Write(br2)
                            If l2 <> br2.Length Then
                                prg.Close()
                                dlg_Log.logfile(Nothing, String.Format("Error while trying to write. nv1={0} lbv={1}", NVG, l2))
                                MsgBox(String.Format("Error while trying to write. nv1={0} lbv={1}", NVG, l2))
                                Return False
                            End If
                            Application.DoEvents()


                        ElseIf NVG > 1 Then


                            Application.DoEvents()

                            Dim b5(0) As Byte
                            Dim l1b As Integer = 0

                            ' The first of two read-back bytes, compared with br2(NVG-2).
                            l1b = RS232.xj.Read(b5, b5.Length)
                            If l1b <> b5.Length Then
                                prg.Close()
                                Dim msg2 As String = String.Format("Error in reading length (a): {0} bytes, a,b,c={1},{2},{3}", l1b, Hex(i1b), Hex(i2b), Hex(i3b))
                                dlg_Log.logfile(Nothing, msg2)
                                MsgBox(msg2)
                                Return False
                            End If
                            Application.DoEvents()

                            ' A mismatch below fMA fails the update; at or above fMA it only ends
                            ' verification of this block.
                            If b5(0) <> br2(NVG - 2) Then
                                If (i1b * 256 + i2b) * 256 + i3b < fMA Then
                                Else
                                    Exit For
                                End If
                                prg.Close()
                                Dim msg2 As String = String.Format("Error in reading length (b): {0} bytes, a,b,c={1},{2},{3}", l1b, Hex(i1b), Hex(i2b), Hex(i3b))
                                dlg_Log.logfile(Nothing, msg2)
                                MsgBox(msg2)
                                Return False

                            End If
                            l1b = RS232.xj.Read(b5, b5.Length)
                            If l1b <> b5.Length Then
                                prg.Close()
                                Dim msg2 As String = String.Format("Error in reading length (c): {0} bytes, a,b,c={1},{2},{3}", l1b, Hex(i1b), Hex(i2b), Hex(i3b))
                                dlg_Log.logfile(Nothing, msg2)
                                MsgBox(msg2)
                                Return False
                            End If
                            If b5(0) <> br2(NVG - 1) Then
                                If (i1b * 256 + i2b) * 256 + i3b < fMA Then
                                Else
                                    Exit For
                                End If

                                prg.Close()
                                Dim msg2 As String = String.Format("Error in reading length (d): {0} bytes, a,b,c={1},{2},{3}", l1b, Hex(i1b), Hex(i2b), Hex(i3b))
                                dlg_Log.logfile(Nothing, msg2)
                                MsgBox(msg2)
                                Return False

                            End If
                            ' Together with the loop step, NVG advances by 2. The low address byte
                            ' also advances by 2 with carry into the middle and high bytes, so
                            ' 0x00FE becomes 0x0100.
                            NVG += 1
                            i3b += 2
                            If i3b > maxByte Then
                                i3b = 0
                                i2b += 1
                                If i2b > maxByte Then
                                    i2b = 0
                                    i1b += 1
                                End If
                            End If

                            Continue For
                        End If
                        Dim b1b(0) As Byte
                        Application.DoEvents()
                        ' After steps 0 and 1 one reply byte is read: step 0 needs 2 and step 1
                        ' needs 33.
                        rs.Read(b1b, False)
                        If b1b(0) <> 2 And NVG = 0 Then
                            dlg_Log.logfile(Nothing, "Error while updating. Parameter 2")
                            MsgBox("Error while updating. Parameter 2")
                            Return False
                        End If
                        If NVG = 1 And b1b(0) <> 33 Then
                            dlg_Log.logfile(Nothing, "Error while updating. Parameter 3")
                            MsgBox("Error while updating. Parameter 3")
                            Return False
                        End If
                        If NVG = 1 Then

                        End If
                    Next
                End If

                ' While this block's end has not passed ifinReprog1, the window moves 64 on and
                ' repeats from NV0 until its start passes ifinReprog2. Otherwise the range is
                ' finished.
                If ifin <= ifinReprog1 Then
                    iini += 64
                    ifin += 64

                    If iini > ifinReprog2 Then
                        Return True
                    Else
                        GoTo NV0
                    End If

                End If

                Return True
            Else


                Try

                Catch ex As Exception

                End Try
            End If
            Return True
        Catch ex As Exception


            Try

            Catch ex1 As Exception

            End Try
            ' Any exception is logged and reported as False; Finally still closes the progress
            ' window.
            dlg_Log.logfile(ex, "")
            Return False
        Finally
            Try
                prg.Close()

            Catch ex As Exception

            End Try
        End Try

    End Function
    Private Sub OpenDialog_FileOk(sender As Object, e As CancelEventArgs) Handles OpenDialog.FileOk
        ' Opens the chosen file as a stream and passes it to fileOpen, which closes it.
        fileOpen(OpenDialog.OpenFile)
    End Sub
    Sub fileOpen(fs As FileStream)

        ' The whole file is read in one call into a buffer sized to its length, then decoded as
        ' ASCII into txt.
        Dim buf(fs.Length - 1) As Byte

        Try

            fs.Read(buf, 0, fs.Length)

            txt = System.Text.Encoding.ASCII.GetString(buf)

            fs.Close()
            ' Text shorter than 4 characters is ignored and ds is left as it was.
            If Len(txt) < 4 Then Exit Sub

            Dim hexFile As New ClassDLL_SCI.HexPic
            hexFile.confPresent = False


            ' Lines are split on CRLF only, so a file with bare LF line ends reaches Add as one
            ' line.
            Dim fila() As String = Split(txt, vbCrLf)

            Dim errMsg As String = ""

            hexFile.initCero = True
            Dim errorl As String = ""
            For j As Integer = 0 To fila.Length - 1

                If Len(fila(j)) Then

                    ' The address limits passed to Add depend on the family: pConfig twice for
                    ' np1216, pConfig and 8190 for np1012, and 0x300000 twice otherwise. Parsing
                    ' stops at the first line Add rejects.
                    If np1216 Then

                        If hexFile.Add(fila(j), nomPic, np1012, pConfig, pConfig, np1216, errorl) = False Then
                            Exit For
                        End If
                    ElseIf np1012 Then

                        If hexFile.Add(fila(j), nomPic, np1012, pConfig, 8190, np1216, errorl) = False Then
                            Exit For
                        End If
                    Else

                        If hexFile.Add(fila(j), nomPic, np1012, &H300000, &H300000, np1216, errorl) = False Then
                            Exit For
                        End If
                    End If
                End If

                ' Only the first error text is kept, and it is shown once after the loop.
                If errMsg = "" And errorl <> "" Then
                    errMsg = errorl
                End If
            Next

            If errMsg <> "" Then
                dlg_Log.logfile(Nothing, errMsg)
                MsgBox(errMsg)
            End If

zz:

            ' When initCero ends False, the first address/value entry is dropped by shifting both
            ' arrays left one place.
            If hexFile.initCero = False Then
                Array.Copy(hexFile.dir, 1, hexFile.dir, 0, hexFile.dir.Length - 1)
                Array.Copy(hexFile.val, 1, hexFile.val, 0, hexFile.val.Length - 1)
                ReDim Preserve hexFile.dir(UBound(hexFile.dir) - 1), hexFile.val(UBound(hexFile.val) - 1)

            End If

            ' Trailing entries whose address is 0 are trimmed.
            While hexFile.dir(UBound(hexFile.dir)) = 0
                ReDim Preserve hexFile.dir(UBound(hexFile.dir) - 1), hexFile.val(UBound(hexFile.val) - 1)
            End While

            ' dirR and valR receive the data laid out in complete aligned rows. They start at the
            ' source size and grow by one whenever j2 reaches their end.
            Dim dirR(hexFile.dir.Length - 1) As Integer
            Dim valR(hexFile.val.Length - 1) As Integer

            Dim j1 As Integer = 0
            Dim j2 As Integer = 0

            Dim ini As Integer
            Dim fin As Integer
            Dim saltoL As Integer
Z0:
            ' np1012 rows span 4 addresses stepping by 1; other rows span 8 addresses stepping by
            ' 2. Example: address 0x0A gives ini 8 and fin 0x0F, so the row holds 8, A, C and E.
            If np1012 Then
                ini = 4 * Math.Floor(hexFile.dir(j1) / 4)
                saltoL = 1
                fin = ini + 3
            Else
                ini = 8 * Math.Floor(hexFile.dir(j1) / 8)
                saltoL = 2
                fin = ini + 7
            End If
Z1:
            ' Row addresses before the next data address get the blank value: 65535, or 16383 for
            ' np1012, or 4095 for np1012 without np1216.
            While ini < hexFile.dir(j1)
                If j2 >= dirR.Length Then
                    ReDim Preserve dirR(j2), valR(j2)
                End If
                dirR(j2) = ini
                valR(j2) = 65535

                If np1012 Then
                    valR(j2) = 16383
                End If
                If np1012 And np1216 = False Then
                    valR(j2) = 4095
                End If

                ini += saltoL
                j2 += 1
            End While

            ' Copies consecutive data entries while they match the expected address and stay
            ' within the row.
            While j1 < hexFile.dir.Length AndAlso ini = hexFile.dir(j1) And ini <= fin
                If j2 >= dirR.Length Then
                    ReDim Preserve dirR(j2), valR(j2)
                End If
                dirR(j2) = hexFile.dir(j1)
                valR(j2) = hexFile.val(j1)

                ini += saltoL
                j1 += 1
                j2 += 1
            End While

            ' Fills the rest of the row with the same blank value.
            While ini <= fin
                If j2 >= dirR.Length Then
                    ReDim Preserve dirR(j2), valR(j2)
                End If
                dirR(j2) = ini
                valR(j2) = 65535

                If np1012 Then
                    valR(j2) = 16383
                End If
                If np1012 And np1216 = False Then
                    valR(j2) = 4095
                End If

                ini += saltoL
                j2 += 1
            End While
            ' Repeats row by row until every source entry has been placed.
            If j1 < hexFile.dir.Length Then
                GoTo Z0

            End If

            hexFile.dir = dirR
            hexFile.val = valR

            ' The padded arrays are sorted, ds is cleared, and the rows are handed to fillRows.
            hexFile.sort()
            ds.Tables.Clear()
            fillRows(hexFile.dir, hexFile.val, hexFile.ind, True)

            If hexFile.confPresent = False Then

                Dim DirHex1 As Integer
                ' Parses the first row address of DT1 as hex; a non-hex value there raises into
                ' the handler below.
                DirHex1 = Integer.Parse(CStr(DT1.Rows(0)(0)), NumberStyles.HexNumber)

            End If

            Try

            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Any failure while parsing is logged and shown with its message.
            dlg_Log.logfile(ex, "")
            MsgBox("Error in hex file: " & ex.Message)
        End Try
    End Sub
End Class
