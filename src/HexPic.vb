' Parses INHX32 text one record per Add call into the index-aligned arrays dir (addresses) and val
' (16-bit words), and writes DataTable rows back out as INHX32. Lines must be fed to Add in file
' order, because a type 4 record sets extAddr for the data records after it. dir, val, extAddr,
' confPresent and initCero persist across calls. sort runs after loading, reorders dir only and
' links it back to val through ind. saveHex and obtChkSum are shared and use none of this state.
Imports System.IO

Namespace ClassDLL_SCI

Public Class HexPic
	Public recLen As Integer
	Public addr As Integer
	Public extAddr As Integer
	Public type As Integer
	Public data As Integer
	Public chk As Integer

	Public dir() As Integer
	Public val() As Integer
	Public ind() As Integer
	Public confPresent As Boolean
	Public initCero As Boolean

	''' <summary>
	''' Returns False on the end-of-file record and after any format or parse error, since the Catch
	''' falls through without a Return. A checksum mismatch is reported in a message box but does
	''' not by itself make the result False.
	''' </summary>
	Public Function Add(ByVal e As String, ByVal nompic As String, ByVal np1012f As Boolean, ByVal posConf As Integer, ByVal posconfHex As Integer, ByVal np1216f As Boolean, ByRef errMessage As String) As Boolean
		Dim oldAddr As Integer
		Dim i As Integer = 0
		Dim f, j, k, m, n As Integer
		Dim offset As Integer = 0
		Dim np10F200 As Boolean = False		 'Style numbering offset (addr and val) as 10F200 from 10f204
		Dim np10F200_addr As Boolean = False
		Dim br As Boolean = False
		'Lee el archivo HEX y lo pasa a la matriz
		errMessage = ""
		e = Trim(e)
		' np10F200 halves record addresses into word addresses. np10F200_addr only picks which
		' comparison below recognises the configuration record.
		If np1012f Or Mid(nompic, 1, 3) = "10F" Or nompic = "12F508" Or nompic = "12F509" Then
			np10F200 = True				 'Style numbering offset (addr and val) as from 10f204
		End If
		If (Mid(nompic, 1, 3) = "10F") Or nompic = "12F508" Or nompic = "12F509" Then
			np10F200_addr = True
		End If
		Try
			chk = 0
			If e.Substring(0, 1) <> ":" Then
				MessageBox.Show("Incorrect file. String doesn't start with colon ':' character.", "Incorrect INHX32 file.")
				Throw New Exception("Incorrect hex file.")
			End If
			If e.Length < 11 Then
				MessageBox.Show("Error in hex string length.start with colon ':' character.", "Incorrect INHX32 file.")
				Throw New Exception("Error in hex string length.")
			End If

			recLen = deHex(e, 1)
			chk += recLen

			addr = deHex(e, 3) * &H100 + deHex(e, 5)
			chk += addr

			If np10F200 Then
				oldAddr = addr
				addr /= 2
			End If

			type = deHex(e, 7)
			chk += type

			Select Case type
				Case 1                 'Fin de datos
					Return False
				Case 4
					extAddr = (deHex(e, 9) * &H100 + deHex(e, 11)) * &H10000
					chk += deHex(e, 9) + deHex(e, 11)
					If &H300000 <= extAddr And extAddr <= &H30000F Then	' Configuration Bits
						confPresent = True
					End If
				Case 0
					Dim va As Integer
					n = extAddr + addr

					' oldAddr holds the undivided record address only when np10F200 was set;
					' otherwise it is 0. A match with posconfHex (halved in the last case) sends
					' the record to posConf instead.
					If ((np1012f = False) And (oldAddr = posconfHex)) OrElse (np1012f = True) And (np10F200_addr = True) And (oldAddr = posconfHex) OrElse (np1012f = True) And (np10F200_addr = False) And (oldAddr / 2 = posconfHex) Then
						confPresent = True
						n = posConf
					End If

					k = 9
					j = 0
					If dir Is Nothing Then
						ReDim dir(0)
						ReDim val(0)
						If addr <> 0 Then
							initCero = False
						End If
					End If
					Dim y As Integer
					br = False

					While j < recLen			 ' j = Cantidad de bytes por linea
						'grava los datos. Cada vuelta graba un Word
						y = n
						' Without np1012f, n advances once per byte and y is the even address of
						' the word: bytes at n=6 and n=7 both land on y=6, and the second is
						' shifted into the high byte.
						If np1012f = False Then y = 2 * Math.Floor(n / 2)
						m = deHex(e, k)
						If np1012f = False Then								' if 12 bits data save each word
							If y <> n Then						' the same in all addresses
								m = m * &H100
								br = True
							End If
						Else
							' With np1012f, br toggles on every byte and n advances only after the
							' high byte. So bytes FF then 0F build 0x0FFF at a single address.
							If br Then							' if 16 bits data save the low
								m = m * &H100					' byte in the even address and
							End If									' high byte in the no-even address
						End If
						' A word already present, for example from a record starting on an odd
						' byte, is merged by keeping its other byte.
						va = Array.IndexOf(dir, y)
						If va > -1 Then	  'Mult bytes grabados al mismo direccion? (pasa con los .hex que no son multiplos de 0x10)
							If br Then
								val(va) = (val(va) And &HFF) + m
							Else
								val(va) = (val(va) And &HFF00) + m
							End If
						Else
							ReDim Preserve dir(dir.Length)	'move +1
							ReDim Preserve val(val.Length)
							dir(UBound(dir)) = y				' addr of waveshaping table
							val(UBound(val)) = m				' shaping table
						End If
						k += 2
						If np1012f = False Then
							n += 1
						End If
						If np1012f Then
							If br Then
								n += 1
							End If
							br = Not br
						End If
						j += 1
					End While
			End Select
			' Recomputed over every byte after the colon, up to but not including the checksum
			' byte. f is the two's complement low byte, with 256 folded to 0.
			chk = 0
			For k = 2 To e.Length - 3 Step 2
				chk += Integer.Parse(Mid(e, k, 2), Globalization.NumberStyles.HexNumber)
			Next
			f = &H100 - (chk And &HFF)
			If f = 256 Then
				f = 0
			End If
			If f <> deHex(e, e.Length - 2) Then
				MessageBox.Show("Error in checksum in: " & e & " at line" & dir.Length)
				i = 3
			End If
			Return (True)
		Catch ex As Exception
			If i <> 0 Then
			Else
				Dim s As String = ex.ToString & vbCrLf & e
				MessageBox.Show(s)
			End If
		End Try
	End Function

	Public Function deHex(ByVal e As String, ByVal i As Integer) As Integer
		Dim el As Integer
		el = Integer.Parse(e.Substring(i, 2), Globalization.NumberStyles.AllowHexSpecifier)
		Return el
	End Function

	''' <summary>
	''' Sorts dir ascending and carries ind along with it, so val(ind(x)) is the word at dir(x). val
	''' keeps its load order.
	''' </summary>
	Public Sub sort()
		If dir Is Nothing Then Return
		ReDim ind(dir.Length - 1)
		Dim i As Integer
		For i = 0 To dir.Length - 1
			ind(i) = i
		Next
		Array.Sort(Of Integer, Integer)(dir, ind)
	End Sub


	''' <summary>
	''' Column 0 of each row is a hex word address, and columns 1 through Count-2 hold four-digit
	''' hex words. Output is framed by an extended-address record for 0 and an end-of-file record,
	''' and closing the writer also closes ws.
	''' </summary>
	Public Shared Sub saveHex(ByVal dt1 As DataTable, ByVal ws As Stream, ByVal es1012F As Boolean, ByVal pconfig As Integer)

		Dim contLin, contCol As Integer
		Dim txtLinHex As String = ""
		Dim sResto As String = ""
		Dim sDir4Inic As String
		Dim sDir4 As String
		Dim sw As New StreamWriter(ws)
		Dim sDirAnt As String = ""
		If es1012F Then
			For contCol = 0 To 3
				sResto &= "01FF"
			Next
		Else
			For contCol = 0 To 7
				sResto &= "FF"
			Next
		End If
		sw.WriteLine(":020000040000FA")
		For contLin = 0 To dt1.Rows.Count - 1
			txtLinHex = ""
			sDir4Inic = CType(dt1.Rows(contLin).Item(0), String)
			Dim DirPalHex = Integer.Parse(sDir4Inic, Globalization.NumberStyles.HexNumber)
			If es1012F And DirPalHex = pconfig Then
				DirPalHex = &H1FFE
				sDir4Inic = Hex(DirPalHex)
			End If

			If es1012F Then
				sDir4Inic = Hex(DirPalHex * 2)
			Else
				sDir4Inic = Hex(DirPalHex)
			End If
			If Len(sDir4Inic) > 8 Then sDir4Inic = Mid(sDir4Inic, 1, 8)

			If Len(sDir4Inic) > 4 Then		'Hay mas de 16 bits de direccion?
				sDir4 = "0000" & Hex(Math.Floor(DirPalHex / &H10000))	'animar msb
				If sDirAnt <> Right(sDir4, 4) Then
					sDirAnt = Right(sDir4, 4)
					sDir4 = ":02000004" & sDirAnt	' Primeros datos InHX32
					sDir4 &= obtChkSum(sDir4)			' Con calculo de checksum
					sw.WriteLine(sDir4)				' La graba como primera linea de datos
					sDir4Inic = Right(sDir4Inic, 4)  ' Y deja 16 bits LSB
				End If
			End If

			With dt1
				' Recorre cada columna y extrae los datos
				For contCol = 1 To .Columns.Count - 2
					Dim s4 As String = UCase(dt1.Rows(contLin).Item(contCol))
					If es1012F And s4 = "FFFF" Then s4 = "0FFF"
					' Words go out low byte first, so 3F0A becomes 0A3F. When es1012F, blank FFFF
					' becomes 0FFF, and a row at word 0x1FFE contributes only its first word.
					txtLinHex &= Mid(s4, 3, 2) & Mid(s4, 1, 2)
					If es1012F And DirPalHex = &H1FFE Then
						Exit For
					End If
				Next
			End With

			' At least one byte survives the trimming, so without es1012F a row of only FFFF words
			' ends as FF and is not written.
			Do While Len(txtLinHex) > 2 AndAlso Right(txtLinHex, 2) = "FF"
				txtLinHex = Mid(txtLinHex, 1, Len(txtLinHex) - 2)
			Loop

			If txtLinHex <> "FF" Then
				sDir4 = ":" & Right("00" & Hex(Len(txtLinHex) / 2), 2)
				sDir4 &= Right("0000" & sDir4Inic, 4)
				sDir4 &= "00"			' tipo de línea
				sDir4 &= txtLinHex
				sDir4 &= obtChkSum(sDir4)
				If Mid(sDir4, 10, Len(sDir4) - 2 - 9) <> "FFFFFFFFFFFFFFFF" Then
					sw.WriteLine(sDir4)
				End If

			End If

		Next
		sw.WriteLine(":00000001FF")
		sw.Close()

	End Sub

	''' <summary>
	''' Sums the bytes of a record written without its checksum. For :00000001 the sum is 1, giving
	''' FF; :020000040000 gives FA.
	''' </summary>
	Public Shared Function obtChkSum(ByVal e As String) As String
		Dim suma As Integer = 0
		Dim nDigitos As Integer
		For nDigitos = 2 To e.Length - 1 Step 2
			suma = suma + Integer.Parse(Mid(e, nDigitos, 2), Globalization.NumberStyles.HexNumber)
		Next
		Dim cc = &H100 - (suma And &HFF)
		If cc = 256 Then cc = 0
		Dim sCc As String = "00" & Hex(cc)
		Return (Right(sCc, 2))
	End Function
End Class

End Namespace
