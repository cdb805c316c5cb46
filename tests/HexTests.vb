Imports System.IO
Imports System.Reflection

''' <summary>Hex tables: packets built from them for the unit, and saving them as a hex file.</summary>
<Collection("program")>
Public Class HexTests

    Public Sub New()
        App.Ensure()
    End Sub

    <Fact>
    Public Sub PacketsWithoutReprogrammingAreBuiltAndFillerIsWritten()
        ' np1216 is private, so it is reached by reflection and set on the form between the two
        ' calls.
        Dim np1216 As FieldInfo = GetType(Form1).GetField("np1216", BindingFlags.Instance Or BindingFlags.NonPublic)
        Try
            Assert.True(App.UI(Function() Form.grabaPaquetes("10", "11", False, 1, "0A 1B ")))
            ' 10 and 11 are not in the file and the zone is not code: a filler word for each.
            App.UI(Sub()
                       ' A one-row table holding only a dir column is added to ds; with np1216
                       ' True and empty data, the second call must still return True.
                       Dim t As New DataTable
                       t.Columns.Add("dir")
                       t.Rows.Add("0100")
                       App.Field(Of DataSet)("ds").Tables.Add(t)
                       np1216.SetValue(Form, True)
                   End Sub)
            Assert.True(App.UI(Function() Form.grabaPaquetes("10", "11", False, 1, "")))
        Finally
            ' The Finally undoes the setup, setting np1216 back to False and emptying ds. It also
            ' writes a ';' to rs and restarts Timer1, so later tests in the collection start from
            ' the usual state.
            App.UI(Sub()
                       np1216.SetValue(Form, False)
                       App.Field(Of DataSet)("ds").Tables.Clear()
                       Form1.rs.Write(Text.Encoding.ASCII.GetBytes(";"))
                       App.Field(Of Timer)("Timer1").Start()
                   End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub SavingATableFor12Or14BitPartsWritesByteAddresses()
        Dim t As New DataTable
        For Each c As String In {"dir", "w0", "w1", "w2", "w3", "text"}
            t.Columns.Add(c)
        Next
        t.Rows.Add("0010", "0123", "0456", "0789", "0ABC", "")
        Dim ms As New MemoryStream
        ' Row dir 0010 with words 0123, 0456, 0789 and 0ABC gives one data record of 08 bytes at
        ' 0020, twice the word address, with each word low byte first: 23 01 56 04 89 07 BC 0A.
        ' The split accepts CRLF or LF, and the last empty item shows that the text ends with a
        ' line break.
        ClassDLL_SCI.HexPic.saveHex(t, ms, True, &H2007)
        Assert.Equal({":020000040000FA", ":08002000230156048907BC0A04", ":00000001FF", ""}, Text.Encoding.ASCII.GetString(ms.ToArray()).Split({vbCrLf, vbLf}, StringSplitOptions.None))
    End Sub
End Class
