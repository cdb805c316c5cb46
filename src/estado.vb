''' <summary>
''' Holds the tuning state: one estadoBanda per band in bandas, a band-by-slot table of stored
''' memories, and the current band index that curState, memory and memToString all follow. The
''' constructor creates the CAT link and gives each band a start value. setBand sends the band
''' command through that link before switching. Most changes end by having the form redraw through
''' dspAll. memAllToString writes the memories as text in the layout that parseAllMemories reads
''' back.
''' </summary>
Public Class estado
    ''' <summary>
    ''' VB array bounds are upper bounds, so bandas and each side of mem hold numBandas + 1 entries;
    ''' band i uses tblIniFin(i - 1), and index 0 has no table entry.
    ''' </summary>
    Private numBandas As Integer = Form1.tblFrNoms.Length
    Public bandas() As estadoBanda = New estadoBanda(numBandas) {}
    Dim mem(numBandas, numBandas) As estadoBanda
    Private iBand As Integer = 1
    Dim curEstado1 As estadoBanda
    Public cat1 As CAT
    Dim frm1 As Form1
    Sub New(ByVal frm As Form1)
        Try
            frm1 = frm
            cat1 = New CAT(Form1.rs, frm)

            For i As Integer = 0 To bandas.Length - 1
                bandas(i) = New estadoBanda(i, Me)
                If Not RS232.xj.IsOpen Then frm.conectar(False, True)
                If i <> 0 Then
                    ' The start value is the entry's first number minus half its fourth; for
                    ' example, 100 and 20 give 90.
                    bandas(i).setC(Form1.tblIniFin(i - 1)(0) - Form1.tblIniFin(i - 1)(3) / 2, True)
                Else
                    bandas(i).setC(0, True)
                End If
                ' A failure while setting Paso is ignored, so the remaining bands are still built.
                Try
                    bandas(i).Paso = 2
                Catch ex As Exception

                End Try
            Next

        Catch err As Exception
            dlg_Log.logfile(err, "")
        End Try
    End Sub

    Public Property frm As Form1
        Get
            Return frm1
        End Get

        Set(value As Form1)
            frm1 = value

            ' CP is sent only when a CAT exists and conectar returns True. It uses the start entry
            ' of the band that the form's state holds as current.
            If cat1 IsNot Nothing AndAlso frm1.conectar(False, True) Then cat1.CP(Form1.tblIniFin(frm.state.cur_iBand - 1)(0))
        End Set
    End Property

    Public ReadOnly Property curState() As estadoBanda
        Get
            Return bandas(iBand)
        End Get
    End Property
    Public ReadOnly Property cur_iBand As Integer
        Get
            Return iBand
        End Get
    End Property
    Sub setBand(ByVal newBand As Integer, Optional ByVal sendCATcmd As Boolean = True)
        ' Band 0 is mapped to 1, so index 0 never becomes current.
        If newBand = 0 Then newBand = 1
        ' omitCmd is read before BN is sent, so its earlier value decides whether the form
        ' redraws.
        Dim om As Boolean = CAT.omitCmd
        If sendCATcmd AndAlso cat1 IsNot Nothing Then
            If Not Form1.bIsConnected Then
                ' With no connection, the switch is dropped and iBand stays unchanged, unless
                ' prueba or bCli is set.
                If Not Form1.prueba AndAlso Not Form1.bCli Then Exit Sub
            End If
            cat1.BN(newBand)
        End If

        iBand = newBand
        If Not om Then dspAll()
    End Sub
    Function PTT() As String
        If cat1 IsNot Nothing Then
            Return cat1.PTT
        Else
            Return "PTT0;"
        End If
    End Function


    Function xrj(Optional numPTT As Integer = -1) As String
        If cat1 IsNot Nothing Then
            Return cat1.xrj(numPTT)
        Else
            Return ""
        End If

    End Function
    Private Sub dspAll()
        If frm Is Nothing Then Exit Sub
        frm.dspAll()
    End Sub
    Function memAllToString() As String
        Dim lSt As String = ""
        Try
            For i As Integer = 0 To mem.GetLength(0) - 1
                For j As Integer = 0 To mem.GetLength(1) - 1
                    If mem(i, j) Is Nothing Then
                        ' An empty cell is written as a single space so that no blank line falls
                        ' inside a row, which would break the split in parseAllMemories. For
                        ' example, a row of a, b and an empty slot becomes a, b and a space,
                        ' followed by a blank line.
                        lSt &= " " & vbCrLf
                    Else
                        lSt &= mem(i, j).ToString & vbCrLf
                    End If
                Next
                lSt &= vbCrLf
            Next
        Catch err As Exception
            Form1.bError = True
        End Try
        Return lSt
    End Function
    Sub parseAllMemories(ByVal txt As String)
        Try
            Dim aLines() As String = Split(txt, vbCrLf & vbCrLf)
            Dim aCells() As String
            For i As Integer = 0 To mem.GetLength(0) - 1
                aCells = Split(aLines(i), vbCrLf)
                For j As Integer = 0 To mem.GetLength(1) - 1
                    ' Trim turns the space back into an empty cell.
                    If Len(Trim(aCells(j))) <> 0 Then
                        mem(i, j) = estadoBanda.parseEstadoBanda(aCells(j), Me)
                    Else
                        mem(i, j) = Nothing
                    End If
                Next
            Next
        Catch err As Exception
            ' Input that is too short throws here; rows already read keep their new values, and
            ' the rest keep their old ones.
            dlg_Log.logfile(err, "")
        End Try
    End Sub

    'No escribe el contenido al Shack del momento, 
    'pero si hay cambios de frecuencia
    Public Property memory(ByVal iMem As Integer) As estadoBanda
        Get
            Return mem(iBand, iMem)
        End Get
        Set(ByVal value As estadoBanda)
            mem(iBand, iMem) = value
            dspAll()
        End Set
    End Property

    Default Public ReadOnly Property memToString(ByVal iMem As Integer) As String
        Get
            If mem(iBand, iMem) Is Nothing Then Return "" Else Return mem(iBand, iMem).ToString
        End Get
    End Property

    Sub STOMem(ByVal iMem As Integer)
        Try
            Dim cur As String = bandas(iBand).ToString
            ' The slot stores what parseEstadoBanda builds from the current band's text, not the
            ' bandas entry itself.
            mem(iBand, iMem) = estadoBanda.parseEstadoBanda(cur, Me)
            dspAll()
        Catch err As Exception
            Form1.bError = True
        End Try
    End Sub
End Class
