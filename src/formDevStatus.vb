Public Class formDevStatus
    ''' <summary>
    ''' Counts blink steps in mostrar; both Load and mostrar reset it to zero.
    ''' </summary>
    Dim cnt As Integer = 0
    ''' <summary>
    ''' Holds Label2's starting position, captured the first time lbltxt is set (while X is still
    ''' 0), so each later re-centering uses that same Y minus 3 instead of moving the label up
    ''' again.
    ''' </summary>
    Dim lbl2Loc As New Point(0, 0)

    Private Sub formDevStatus_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    End Sub

    Private Sub formDevStatus_Load(sender As Object, e As EventArgs) Handles Me.Load

        Label1.Text = "Tiny-CAT:"
        Label2.Text = lbltxt
        ' Centers this form over Form1, then lifts it 125 pixels higher.
        Me.Location = New Point(Form1.Location.X + Form1.Width / 2 - Me.Width / 2, _
                                Form1.Location.Y + Form1.Height / 2 - Me.Height / 2 - 125)
        cnt = 0
    End Sub

    Public Property lbltxt As String
        Get
            Return Label2.Text
        End Get
        Set(ByVal value As String)
            ' The value is a keyword, not the text to show: "update" and "tables" give green
            ' messages, an empty string or Nothing (Len returns 0) gives green "attached!", and
            ' anything else gives red "disconnected.".
            If value = "update" Then

                Label2.Text = "Updated!"
                Label2.ForeColor = Color.Green
            ElseIf value = "tables" Then
                Label2.Text = "Tables written!"
                Label2.ForeColor = Color.Green
            Else
                If Len(value) = 0 Then
                    Label2.Text = "attached!"
                    Label2.ForeColor = Color.Green
                Else
                    Label2.Text = "disconnected."
                    Label2.ForeColor = Color.Red
                End If
            End If

            If lbl2Loc.X = 0 Then lbl2Loc = Label2.Location
            ' Re-centers Label2 for its new width; for example, a 300-wide form and an 80-wide
            ' label give X = 110.
            Label2.Location = New Point(Me.Width / 2 - Label2.Width / 2, lbl2Loc.Y - 3)

        End Set
    End Property

    Public Delegate Sub setlbl2clrdel(ByVal clr As System.Drawing.Color)
    Public Sub setlbl2clr(ByVal clr As System.Drawing.Color)
        ' Invoke runs the call on the UI thread and waits for it, so these helpers can be called
        ' from a worker thread.
        If Label2.InvokeRequired Then
            Dim d As New setlbl2clrdel(AddressOf setlbl2clr)
            Me.Invoke(d, New Object() {clr})
        Else
            Label1.Refresh()
            Label2.ForeColor = clr
            Label2.Refresh()
        End If
    End Sub

    Public Delegate Sub setlbl2del(ByVal txt As String)
    Public Sub setlbl2(ByVal txt As String)
        If Label2.InvokeRequired Then
            Dim d As New setlbl2del(AddressOf setlbl2)
            Me.Invoke(d, New Object() {txt})
        Else
            Label1.Refresh()
            Label2.Text = txt
            Label2.Refresh()
        End If
    End Sub

    Public Delegate Sub lbl2dspdel(ByVal bDsp As Boolean)
    Public Sub lbl2dsp(ByVal bdsp As Boolean)
        If Label2.InvokeRequired Then
            Dim d As New lbl2dspdel(AddressOf lbl2dsp)
            Me.Invoke(d, New Object() {bdsp})
        Else
            Label1.Refresh()
            Label2.Visible = bdsp
            Label2.Refresh()
        End If
    End Sub

    Public Delegate Sub meclosedel()
    Public Sub meclose()
        If Me.InvokeRequired Then
            Dim d As New meclosedel(AddressOf meclose)
            Me.Invoke(d)
        Else
            Me.Close()
        End If
    End Sub

    Public Sub mostrar()

        Try

            cnt = 0
            Do

                ' Steps run for cnt 0 to 6, about 1.7 seconds in all; at cnt 7 the form closes
                ' through the thread-safe meclose.
                If Not cnt < 7 Then
                    meclose()
                    Exit Sub
                End If

                ' Even steps show Label2 and odd steps hide it, so the label is visible on the
                ' last step before the form closes.
                If (cnt Mod 2) = 0 Then
                    lbl2dsp(True)
                Else
                    lbl2dsp(False)
                End If

                System.Threading.Thread.Sleep(240)
                cnt += 1

            Loop While cnt <= 7

            Me.Close()

        Catch ex As Exception


        End Try

    End Sub

End Class
