' grabar drives the job: prepararDatos parses every file through open_and_getTable into C and Fr,
' then each table is sent over the serial link, and afterwards all tables are read back. Each
' command byte is followed by the three-byte position: 2 sets the position and waits for an echoed
' 2, 3 starts loading, and 1 reads one word. The unit answers 33 after every 64 bytes loaded, and
' the session ends by sending 0x0C. Any failure returns False, with nErr identifying the step.
Imports System.IO
Imports System.Diagnostics
Imports System.Globalization

''' <summary>
''' Loads the per-band tables named in nomFiles, writes them to the unit over rs, then reads every
''' word back and compares it with what was sent. Table index i maps to file nomFiles(i) and to
''' address high byte initialPosPIC + i.
''' </summary>
Public Class Tablas

	Private us As New CultureInfo("en-US")

	Private frm As Form1

	Private rs As RS232
	''' <summary>
	''' Holds the first-column values of each table. Entries a file does not fill stay 0, and every
	''' loaded table has maxNLn slots.
	''' </summary>
	Private C(-1)() As UShort
	''' <summary>
	''' Stored as Floor(value * 1000), so a value of 65.536 or more does not fit a UShort and fails
	''' the load through the Catch.
	''' </summary>
	Private Fr(-1)() As UShort	 'en kHz * 1000
	Private Const maxNLn As Integer = 64
	''' <summary>
	''' Evaluated once when the type initialises. Its length sets how many tables are loaded,
	''' written and verified.
	''' </summary>
	Public Shared nomFiles As String() = Form1.tblFrNoms

	''' <summary>
	''' Middle byte of the three-byte position. The constructor's Integer argument must lie in
	''' 0..255.
	''' </summary>
	Dim initialPosPIC As Byte

	Public Sub New(ByVal frm As Form1, ByVal initialPos As Integer)
		initialPosPIC = initialPos
		Me.frm = frm
		rs = Form1.rs
	End Sub

	''' <summary>
	''' Accepts tab-separated lines of the form value, frequency in en-US format; the frequency
	''' allows a decimal point but no sign or exponent. Shorter or unparsable lines are skipped
	''' silently. For example, 12 then 3.4567 stores C=12 and Fr=3456.
	''' </summary>
	Private Function open_and_getTable(ByVal numFile As Integer, ByVal nom As String) As Boolean
		Dim i, nline As Integer
		Try
			Dim fstr As New FileStream(Form1.getNomPath(nom), FileMode.Open, FileAccess.Read)
			Dim sr As New StreamReader(fstr)
			Dim Str As String = sr.ReadToEnd
			sr.Close()
			Dim cols() As String = Split(Str, vbCrLf)
			Dim cols2() As String

			Dim f As Double
			Dim cval As Short

			i = 0
			' Grows the outer arrays to numFile+1 and gives this table 64 slots, so tables must be
			' loaded in ascending order from 0, as prepararDatos does.
			ReDim Preserve C(numFile)
			ReDim Preserve Fr(numFile)
			ReDim Preserve C(numFile)(maxNLn - 1)
			ReDim Preserve Fr(numFile)(maxNLn - 1)
			For nline = 0 To cols.Length - 1
				cols(nline) = Trim(cols(nline))
				If Len(cols(nline)) = 0 Then
					Continue For
				End If
				cols2 = Split(cols(nline), vbTab)
				If cols2.Length > 1 Then
					If Short.TryParse(cols2(0), NumberStyles.Integer, us, cval) Then
						If Double.TryParse(cols2(1), NumberStyles.AllowDecimalPoint, us, f) Then
							' A valid line after 64 are stored asks: No aborts the whole load and Yes
							' keeps the first 64.
							If i > maxNLn - 1 Then
								Dim ret = MsgBox(String.Format("More than " & maxNLn.ToString & " lines (maximum allowed) in File={0}. " & vbCrLf & "Further lines will be ignored. Continue?", nom, nline), MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo)
								If ret = vbNo Then
									Return (False)
								End If
								Exit For
							End If
							f *= 1000
							f = Math.Floor(f)
							C(numFile)(i) = cval
							Fr(numFile)(i) = CUShort(f)
							i += 1
							Continue For
						End If
					End If
				End If
			Next

		Catch ex As Exception
			' nline is the 0-based index, in the split text, of the line where reading or a
			' conversion failed.
			MsgBox(String.Format("Error in File={0} line number={1}", nom, nline) & vbCrLf & ex.ToString)
			Return (False)
		End Try
		Return (True)
	End Function

	Private Function prepararDatos() As Boolean
		Try

			Dim i As Integer
			For i = 0 To nomFiles.Length - 1
				If open_and_getTable(i, nomFiles(i)) = False Then
					Return (False)
				End If
			Next
		Catch ex As Exception
			dlg_Log.logfile(ex, "prepararDatos")
			MsgBox(ex.ToString)
			Return (False)
		End Try

		Return (True)
	End Function

	''' <summary>
	''' Returns True only after every word verifies and the final 0x0C is sent. An exception is
	''' logged and returns False, leaving nErr at its last value.
	''' </summary>
	Public Function grabar(ByRef nErr As Integer) As Boolean
		Dim prg As New progress
		Try
			If RS232.xj.IsOpen = False Then
			End If
			prg.Show()

			nErr = 0
			If prepararDatos() = False Then
				nErr = 1
				Return (False)
			End If
			dlg_Log.logfile(Nothing, "Wr.tables: 1")

			Dim i As Integer
			Dim grabaWoVerify As Boolean = False

			frm.state.cat1.PRG()
			Form1.mi.Timer1.Stop()
			Dim en(0) As Byte
			dlg_Log.logfile(Nothing, "Wr.tables: 1002")

			Dim na As Integer = 0

			Dim initialPos As Byte() = {0, initialPosPIC, 0}
			Dim tot_bytes As Integer = 384	 'maxNLn * 3(tablas) * 2(tmanoTbl)

			For i = 0 To nomFiles.Length - 1
				Dim ff As String
				ff = nomFiles(i)
				ff = Split(ff, ".")(0)
				prg.Text = "Writting: " & ff

				en(0) = 2	' receive start waveform
				rs.Write(en)

				'Try load the start frequency
				initialPos = {0, initialPosPIC + i, 0}

				rs.Write(initialPos)
				If rs.Read(en, False) = 0 OrElse en(0) <> 2 Then
					nErr = 3
					If grabaWoVerify Then
						Trace.WriteLine("error")
					End If
					Return (False)
				End If
				dlg_Log.logfile(Nothing, String.Format("Wr.tables (2). nTabla={0}", i))

				en(0) = 3	' receive load waveform
				rs.Write(en)
				rs.Write(initialPos)

				Dim j As Integer
				For j = 0 To maxNLn - 1
					' With three tables, the write phase peaks at (2*64+63)*100/384, about 50, and
					' verification restarts the bar from 0.
					prg.ProgressBar1.Value = (((i * maxNLn) + j) * 100) / tot_bytes
					Dim t(1) As Byte
					t(0) = CByte(C(i)(j) \ &H100)
					t(1) = CByte(C(i)(j) Mod &H100)
					Dim n = rs.Write(t)
					If n <> t.Length Then
						nErr = 4
						Return (False)
					End If
					dlg_Log.logfile(Nothing, String.Format("Wr.tables (4). nTabla={0} i={1}", i, j))

					na += 2
					If na = maxNLn Then
						na = 0
						rs.Read(en, False)
						If en(0) <> 33 Then
							nErr = 5
							If grabaWoVerify Then
								Trace.WriteLine("error")
							End If
							Return (False)
						End If
						dlg_Log.logfile(Nothing, String.Format("Wr.tables (33). nTabla={0} i={1}", i, j))
						If j < maxNLn - 1 Then
							If initialPos(2) + maxNLn < 256 Then
								initialPos(2) += maxNLn
							Else
								initialPos(2) = 0
								initialPos(1) += 1
							End If
							en(0) = 2
							If rs.Write(en) <> en.Length Then
								nErr = 6
								Return (False)
							End If
							If rs.Write(initialPos) = 0 Then
								nErr = 7
								Return (False)
							End If
							dlg_Log.logfile(Nothing, String.Format("Wr.tables (7). nTabla={0} i={1}", i, j))
							If (rs.Read(en, False) = 0) Then
								nErr = 21
								Return False
							End If
							If en(0) <> 2 Then
								If grabaWoVerify Then
									Trace.WriteLine("error")
								End If
								nErr = 1007
								Return (False)
							End If
							en(0) = 3	' receive load waveform
							If rs.Write(en) <> en.Length Then
								nErr = 7
								Return (False)
							End If
							dlg_Log.logfile(Nothing, String.Format("Wr.tables (7). nTabla={0} i={1}", i, j))
							'Return an error
							If Not rs.Write(initialPos) Then
								nErr = 8
								Return (False)
							End If
						End If
					End If

					t(0) = CByte(Fr(i)(j) \ &H100)
					t(1) = CByte(Fr(i)(j) Mod &H100)
					rs.Write(t)
					na += 2
					' Each entry sends four bytes, C then Fr, each high byte first. So na reaches
					' 64 after the Fr of every 16th entry (j = 15, 31, 47, 63), and the unit must
					' then answer 33.
					If na = maxNLn Then	 'Lee
						na = 0
						If rs.Read(en, False) = 0 Then	' Vale esto para que haya timeout
							nErr = 9
							Return (False)
						End If
						If en(0) <> 33 Then
							nErr = 10
							If grabaWoVerify Then
								Trace.WriteLine("error")
							End If
							Return (False)
						End If
						dlg_Log.logfile(Nothing, String.Format("Wr.tables (10). nTabla={0} i={1}", i, j))
						' Except after the last entry, the next block starts 64 bytes further on.
						' The low byte steps 0, 64, 128, 192 and wraps into the middle byte past
						' 255, and the block is reopened with 2 (echoed) then 3.
						If j < maxNLn - 1 Then
							If initialPos(2) + maxNLn < 256 Then
								initialPos(2) += maxNLn
							Else
								initialPos(2) = 0
								initialPos(1) += 1
							End If
							en(0) = 2
							If rs.Write(en) <> en.Length Then
								nErr = 1010
								Return (False)
							End If
							dlg_Log.logfile(Nothing, String.Format("Wr.tables (1010). nTabla={0} i={1}", i, j))
							If (rs.Write(initialPos) <> initialPos.Length) = True Then
								nErr = 11
								Return (False)
							End If
							If (rs.Read(en, False) = 0) = True Then
								nErr = 22
								Return False
							End If
							If en(0) <> 2 Then
								If grabaWoVerify Then
									Trace.WriteLine("error")
								End If
								nErr = 1011
								Return (False)
							End If
							en(0) = 3	' receive load waveform
							If rs.Write(en) <> en.Length Then
								nErr = 12
								Return (False)
							End If
							dlg_Log.logfile(Nothing, String.Format("Wr.tables (12). nTabla={0} i={1}", i, j))
							'Return an error
							If (rs.Write(initialPos) <> initialPos.Length) = True Then
								nErr = 13
								Return (False)
							End If
						End If
					End If
				Next
			Next 'FIN DE GRABAR
			en(0) = 1	' READ
			Dim bRec(1) As Byte
			' Reset once, not per table. Each entry reads two words and advances 4 bytes, so 64
			' entries cover 256 bytes, and the wrap moves the middle byte to the next table's
			' start.
			initialPos = {0, initialPosPIC, 0}
			If grabaWoVerify Then
				Trace.WriteLine("")
			End If

			tot_bytes = 384	'maxNLn * 3(tablas) * 2(bytes por tabla)
			For i = 0 To nomFiles.Length - 1
				Dim e As Integer
				Dim ff As String
				ff = nomFiles(i)
				ff = Split(ff, ".")(0)
				prg.Text = "Verifying: " & ff
				For e = 1 To maxNLn
					If rs.Write(en) = 0 Then
						nErr = 14
						Return (False)
					End If
					If rs.Write(initialPos) <> initialPos.Length Then
						nErr = 15
						Return (False)
					End If
					If rs.Read(bRec, False) = 0 Then
						nErr = 16
						Return (False)
					End If
					dlg_Log.logfile(Nothing, String.Format("Wr.tables (16). nTabla={0} i={1}", i, e))
					' Words come back high byte first, the same order in which they were written.
					Dim b0 = bRec(0) * &H100 + bRec(1)
					If grabaWoVerify Then
						Trace.Write(b0.ToString & " ")
					End If

					If initialPos(2) + 2 < 256 Then
						initialPos(2) += 2
					Else
						initialPos(2) = 0
						initialPos(1) += 1
					End If

					If rs.Write(en) <> en.Length Then
						nErr = 17
						Return (False)
					End If
					If rs.Write(initialPos) <> initialPos.Length Then
						nErr = 18
						Return (False)
					End If
					If rs.Read(bRec, False) = 0 Then
						nErr = 19
						Return (False)
					End If
					dlg_Log.logfile(Nothing, String.Format("Wr.tables (19). nTabla={0} i={1}", i, e))
					Dim b1 = bRec(0) * &H100 + bRec(1)
					If grabaWoVerify Then
						Trace.Write(b1.ToString & vbCrLf)
					End If
					' The first mismatch stops with nErr 20, and no later words are checked.
					If b0 <> C(i)(e - 1) OrElse b1 <> Fr(i)(e - 1) Then
						nErr = 20
						Return (False)
					End If

					If initialPos(2) + 2 < 256 Then
						initialPos(2) += 2
					Else
						initialPos(2) = 0
						initialPos(1) += 1
					End If
					Dim actualPercentCompleted As Integer = (((i * maxNLn) + e) * 100) / tot_bytes
					If actualPercentCompleted <> prg.ProgressBar1.Value Then
						prg.ProgressBar1.Value = (((i * maxNLn) + e) * 100) / tot_bytes
					End If
				Next
			Next

			' 0x0C ends the session; if nothing is written, Form1.bError is also set.
			If rs.Write(New Byte() {&HC}) = 0 Then
				Form1.bError = True
				nErr = 23

				Return (False)
			End If

			prg.Close()
			dlg_Log.logfile(Nothing, "Wr.tables ENDED OK.")
			Return (True)
		Catch ex As Exception
			dlg_Log.logfile(ex, "err in 'grabar()'")
		Finally
			' The progress dialog is closed on every path, including the early returns.
			prg.Close()
		End Try
	End Function
End Class
