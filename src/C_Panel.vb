' Paints a dial display as stacked bitmaps on a panel that places itself on the owning form. The
' world map is drawn as the background. The Paint handler then stacks the scale, the vpbTxt
' images, per-band MHz labels, the needle, a band indicator and an "ON AIR" caption, with the
' glass image over all of them. Positions come from the form's state and its getPosFromCVal and
' getPosFromFreq helpers, and mouse presses go to the form.
Imports System.Drawing.Drawing2D

Public Class C_Panel
    Inherits Panel

    Public frm As Form1

    Private Shared fntMHz As Font = New Font("Arial Narrow", 11, FontStyle.Bold, GraphicsUnit.World)
    Private Shared fntONAIR As Font = New Font("Arial", 124, FontStyle.Bold, GraphicsUnit.World)
    ' Each read of a My.Resources bitmap makes a new Bitmap, so the dial's art is read once.
    Private Shared bmpMapaMundi As Bitmap = My.Resources.MapaMundi
    Private Shared bmpScale As Bitmap = My.Resources.Scale2_20100319
    Private Shared bmpAguja As Bitmap = My.Resources.Aguja
    Private Shared bmpBandON As Bitmap = My.Resources.BandON
    Private Shared bmpCristal As Bitmap = My.Resources.cristal_dial

    Private redPen2 As New Pen(Color.Red, 2)

    Public Sub New(ByVal frm As Form1, ByVal width As Integer, ByVal height As Integer, ByVal location As Point)
        ' With these styles, background and foreground are painted during WM_PAINT into one double
        ' buffer, so the separate layers don't flicker.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.CacheText, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.BorderStyle = Windows.Forms.BorderStyle.None

        Me.frm = frm
        Me.Width = width
        Me.Height = height
        Me.Location = location
        Me.AutoScroll = True
        Me.frm.Controls.Add(Me)

        Me.Name = "Panel1"
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        e.Graphics.DrawImage(bmpMapaMundi, New Point(0, 0))
    End Sub

    ''' <summary>
    ''' Right-button presses open the form's context menu. Every other button goes to the form's
    ''' mouse-down handler with the same arguments.
    ''' </summary>
    Private Sub C_Panel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            frm.menuContexto(sender, e)
        Else
            frm.Form1_MouseDown(sender, e)
        End If

    End Sub

    Private Sub C_Panel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        'Pintar botones, posicion 0 de frm.vpbTxt
        Try

            ' An exception anywhere below ends this paint pass silently, and the later layers stay
            ' undrawn.
            Dim aguja As Single = Form1.getPosFromCVal(frm.state.curState.CVal, -1)
            Dim srcRect As New Rectangle(0, 0, bmpScale.Width, bmpScale.Height)
            Dim dstRect As New Rectangle(83, 5, srcRect.Width, srcRect.Height)

            Dim cant As Integer = 0
            Dim posInic As Integer = 42
            Dim i As Integer
            Dim pos, posVPB, height, banda_height As Integer


            e.Graphics.DrawImage(bmpScale, dstRect, srcRect, GraphicsUnit.Pixel)
            cant = 0
            While cant <= frm.vpbTxt.Length - 1
                ' Each image is drawn 13 px right of and 4 px below its control's location.
                e.Graphics.DrawImage(frm.vpbTxt(cant).BackgroundImage, New Point(frm.vpbTxt(cant).Location.X + 13, frm.vpbTxt(cant).Location.Y + 4))
                cant = cant + 1
            End While

            'Pintar Bandas
            posVPB = 32
            posInic = 42 + 32
            posInic = frm.scaleIni
            height = 7
            banda_height = 34
            'Dibujar Bandas M
            For cant = 0 To Form1.tblIniFin.Length - 1
                'Pintar bandas
                Dim bd_pos_col As Integer = 0
                For pos = 0 To Form1.tblIniFin(cant).Length - 1

                    ' Labels start at index 5 and step by 2, each converted from MHz to an x
                    ' position for band cant + 1. A label is drawn only if it lies more than 20 px
                    ' past the previous position, and that position updates even when a label is
                    ' skipped. For positions 100, 115 and 140, labels are drawn at 100 and 140.
                    For i = 5 To Form1.tblIniFin(cant).Length - 1 Step 2
                        Dim pos_fcy As Integer = frm.getPosFromFreq(Form1.tblIniFin(cant)(i) * 1000000, cant + 1)
                        If (pos_fcy - bd_pos_col) > 20 Then
                            Dim Mhz As String = Form1.tblIniFin(cant)(i).ToString() & "M"
                            Dim sz As SizeF
                            sz = e.Graphics.MeasureString(Mhz, fntMHz)
                            ' Each label is centered on its position. The first row sits at y 4,
                            ' and each later row is 34 px lower.
                            e.Graphics.DrawString(Mhz, fntMHz, Brushes.White, (pos_fcy - sz.Width / 2), posVPB - 28)
                        End If
                        bd_pos_col = pos_fcy
                    Next

                Next
                posVPB = posVPB + banda_height
            Next

            'Pintar aguja
            e.Graphics.DrawImage(bmpAguja, aguja, 8)
            ' posVPB now holds the y of the indicator row, 22 px above the glass's bottom.
            posVPB = bmpCristal.Height - 22
            ' Band 6 shows BandON at x 158. Other non-zero bands show bmpFr at 292 and bmpC at
            ' 391, clear of the frequency text. Band 0 shows neither.
            If frm.state.cur_iBand = 6 Then
                e.Graphics.DrawImage(bmpBandON, New Point(32 * 4 + 30, posVPB + 4))
            ElseIf frm.state.cur_iBand <> 0 Then
                If Not frm.bmpFr Is Nothing Then
                    e.Graphics.DrawImage(frm.bmpFr, (9 + 2) * (32 + 1) - 2 - 64 - 5, posVPB)
                    e.Graphics.DrawImage(frm.bmpC, (12 + 2) * (32 + 1) - 2 - 64 - 5, posVPB)
                End If
            End If

            If Form1.bPTT Then
                Dim Texto As String = "ON AIR"

                Dim sz As SizeF
                sz = e.Graphics.MeasureString(Texto, fntONAIR)
                ' The caption is centered on the average of scaleIni and scaleW, then shifted 15
                ' px right.
                e.Graphics.DrawString(Texto, fntONAIR, Brushes.Red, (frm.scaleIni + frm.scaleW) / 2 - sz.Width / 2 + 15, 30)
            End If

            ' The glass is drawn last so it covers everything painted before it.
            e.Graphics.DrawImage(bmpCristal, New Point(0, 0))
        Catch ex As Exception
        End Try
    End Sub



End Class
