' Turns lists of addresses and values into rows of a hex display table, provides hex formatting
' and parsing helpers, and looks up address records in a Jet database. fillRows reads three
' parallel arrays and writes into the first table of ds, either rebuilding it or appending to it.
' obtFuncion1 opens a connection through openConn, queries the address table for the current
' nomPic, and copies the chosen row into its ByRef arguments and the form fields extra, zona and
' devId. A timer tick shows the devStatus window once.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
#Region "Declaraciones"

#End Region
    ''' <summary>
    ''' Each row covers one block of eight addresses (address divided by 8). Up to four consecutive
    ''' dr1 entries in the same block fill columns 1 to 4 in array order, not by offset within the
    ''' block, and each value comes from val(ind(m)). Column 0 is the six-digit hex address of the
    ''' row's first entry, and unused cells stay FFFF.
    ''' </summary>
    Sub fillRows(ByVal dr1() As Integer, ByVal val() As Integer, ByVal ind() As Integer, ByVal nuevaTabla As Boolean)
#Region "fillGrid"
        Try
            'Regresa data a DataTable 
            Dim i, j, k, n, m As Integer
            Dim r1 As DataRow

            ' True discards every table in ds and builds a new six-column string table. False
            ' appends to the existing first table, which must already exist.
            If nuevaTabla Then
                ds.Tables.Clear()
                DT1 = New System.Data.DataTable

                'Agrega las columnas
                For i = 0 To 5
                    DT1.Columns.Add(New DataColumn(i.ToString, GetType(String)))
                Next
                ds.Tables.Add(DT1)

            Else
                DT1 = ds.Tables(0)
            End If

            For i = 0 To dr1.Length - 1
                ' Int of a floating division floors, so addresses 16 to 23 all give block 2.
                k = Int(dr1(i) / 8)
                r1 = DT1.NewRow()
                r1(5) = ""

                If dr1(i) < 65536 Then
                    r1(0) = H6(dr1(i))
                Else
                    r1(0) = H6(dr1(i))
                End If

                For m = 1 To 4
                    r1(m) = H4(65535)
                    r1(5) = r1(5) + Chr(maxByte) + Chr(maxByte)
                Next m

                n = 1
                ' m = the index of the first memory tp be shown
                For m = i To i + 3
                    If m = i Then
                        r1(5) = ""
                    End If
                    If m >= dr1.Length Then
                        Exit For
                    End If
                    j = Int(dr1(m) / 8)
                    ' With dr1 = {16, 18, 24}, 16 and 18 share block 2 and fill columns 1 and 2.
                    ' 24 is in block 3, so it ends this row and starts the next.
                    If j = k Then 'Add the data to current row
                        r1(n) = H4(val(ind(m)))
                        ' Column 5 shows the low byte (the last two hex digits) before the high
                        ' byte. Any byte outside printable ASCII 33 to 126 appears as '+' (43).
                        Dim i1 As Integer = Integer.Parse(Mid(r1(n), 3, 2), System.Globalization.NumberStyles.HexNumber)
                        Dim i0 As Integer = Integer.Parse(Mid(r1(n), 1, 2), System.Globalization.NumberStyles.HexNumber)
                        If i1 < 33 Or i1 > 126 Then i1 = 43
                        If i0 < 33 Or i0 > 126 Then i0 = 43
                        r1(5) += Chr(i1) & Chr(i0)
                        n += 1
                    Else
                        Exit For
                    End If
                Next
                ' Sets i so the outer loop's Next lands on m, the first entry not placed in this
                ' row.
                i = m - 1
                ' Keeps the text column exactly eight characters, two per cell, with Chr(maxByte)
                ' padding for empty cells.
                While Len(r1(5)) < 8
                    r1(5) += Chr(maxByte)
                End While
                If Len(r1(5)) > 8 Then r1(5) = Mid(r1(5), 1, 8)

                DT1.Rows.Add(r1)
            Next
        Catch err As Exception
            ' Rows added before the failure stay in the table.
            dlg_Log.logfile(err, "")
            Dim s = err.ToString
            MsgBox(s)
        End Try
#End Region
    End Sub
    ''' <summary>
    ''' Keeps only the last four hex digits, so 255 gives 00FF and 65536 gives 0000. H6 does the
    ''' same with six digits.
    ''' </summary>
    Shared Function H4(ByVal dr As Integer) As String
        Dim s As String = "0000" + Hex(dr)
        s = s.Substring(s.Length - 4, 4)
        H4 = s
    End Function
    Shared Function H6(ByVal dr As Integer) As String
        Dim s As String = "0000000000" + Hex(dr)
        s = s.Substring(s.Length - 6, 6)
        H6 = s
    End Function

    ''' <summary>
    ''' Reads digits left to right, so "1F" gives 1*16+15 = 31. An empty string gives 0.
    ''' </summary>
    Shared Function HexToDec(ByVal e As String) As Integer
        Dim i, x As Integer
        For i = 0 To e.Length - 1
            x = x * 16 + HexToDec1car(e.Substring(i, 1))
        Next
        HexToDec = x
    End Function

    Shared Function HexToDec1car(ByVal e As String) As Integer
        e = e.ToUpper
        Select Case e
            Case "A" : Return 10
            Case "B" : Return 11
            Case "C" : Return 12
            Case "D" : Return 13
            Case "E" : Return 14
            Case "F" : Return 15
        End Select
        ' Digits 0 to 9 fall through to Integer.Parse, which throws on any other character.
        Return Integer.Parse(e)
    End Function

    ''' <summary>
    ''' Returns a Boolean converted to text under Option Strict Off: "True" when a row was found,
    ''' "False" otherwise. An empty Addr1 selects the highest address at or below addr, because
    ''' every row is read and the last one wins. A non-empty Addr1 selects the lowest address at or
    ''' above it and stops at the first row.
    ''' </summary>
    Public Function obtFuncion1(ByVal addr As String, ByRef rd As Integer, ByRef wr As Integer, ByRef Addr1 As String, ByRef addr2 As String, ByRef extra1 As Object) As String
        Dim bConsultaIndividual As Boolean = False
        If Addr1 <> "" Then bConsultaIndividual = True
        Dim cn1 As Object
        cn1 = openConn()
        If cn1 Is Nothing Then Return False

        Dim reader As OleDbDataReader
        Dim cm1 As New OleDbCommand
        Dim n As String = "000000000000" & addr
        ' Keeps the last ten characters of a zero-filled string, so "1A" becomes "000000001A".
        ' This gives the <= and >= text comparisons a fixed width.
        n = Mid(n, Len(n) - 9, 10)
        addr = n

        n = "000000000000" & Addr1
        n = Mid(n, Len(n) - 9, 10)
        Addr1 = n

        cm1.CommandText = "SELECT * " & _
                            "FROM address " & _
                            "WHERE pic=? "
        ' OleDb binds ? placeholders by position, so parameters must be added in the order they
        ' appear in the query text.
        cm1.Parameters.AddWithValue("@pic", If(nomPic, ""))

        If Not bConsultaIndividual Then
            cm1.CommandText += " AND address<=? " & _
                                "ORDER BY address"
            cm1.Parameters.AddWithValue("@address", addr)
        Else
            cm1.CommandText += " AND address>=? " & _
                                "ORDER BY address"
            cm1.Parameters.AddWithValue("@address", Addr1)
        End If

        cm1.Connection = cn1

        ' CloseConnection closes the connection when the reader is closed.
        reader = cm1.ExecuteReader(CommandBehavior.CloseConnection)

        Dim bFound As Boolean = False

        While reader.Read = True
            rd = reader("Read")
            wr = reader("Write")
            Addr1 = reader("Address")
            addr2 = reader("last_Address")
            extra1 = reader("extra")
            ' DBNull becomes an empty string here and for zona and devId below.
            If extra1 Is DBNull.Value Then extra1 = ""
            extra = extra1

            If reader("zona") Is DBNull.Value Then
                zona = ""
            Else
                zona = reader("zona")
            End If

            If reader("ID") Is DBNull.Value Then
                devId = ""
            Else
                devId = reader("ID")
            End If

            bFound = True
            If bConsultaIndividual Then Exit While
        End While
        reader.Close()
        cn1.Close()
        cn1 = Nothing

        obtFuncion1 = bFound
    End Function
    Public Function openConn()
        Try
            Dim cn As OleDbConnection = New OleDbConnection
            ' db is appended directly to the startup folder, so db must supply any separator
            ' between the folder and the file name.
            Dim strConn As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Application.StartupPath & db

            cn.ConnectionString = strConn
            cn.Open()
            Return cn
        Catch ex As Exception
            dlg_Log.logfile(ex, db)
            MsgBox("Data base " & db & " not found")
            ' obtFuncion1 tests for Nothing before using the connection.
            Return Nothing
        End Try
    End Function

#Region "Alt-F4-terminacion"

    Delegate Sub delDSPall()

    Delegate Sub dspDialDel()


#End Region
#Region "Inicialización"
    Delegate Sub panel1_refresh_del()

#End Region


#Region "Download de datos"

    Private Sub TmrStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrStart.Tick
        Try
            ' Stopping the timer first makes the tick act once. Any error while showing devStatus
            ' is ignored.
            TmrStart.Stop()
            devStatus.Show()
            devStatus.mostrar()
        Catch err As Exception

        End Try
    End Sub
#End Region
#Region "Close Form"

#End Region

#Region "write CPU data"


#End Region

#Region "options: memories, etc."
#End Region
End Class
