<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RemoteServer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.btnListen = New System.Windows.Forms.Button()
        Me.lstCmds = New System.Windows.Forms.ListBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblPort
        '
        Me.lblPort.Location = New System.Drawing.Point(8, 11)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(50, 20)
        Me.lblPort.TabIndex = 0
        Me.lblPort.Text = "Port:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(60, 8)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(60, 20)
        Me.txtPort.TabIndex = 1
        Me.txtPort.Text = "51001"
        '
        'btnListen
        '
        Me.btnListen.Location = New System.Drawing.Point(130, 6)
        Me.btnListen.Name = "btnListen"
        Me.btnListen.Size = New System.Drawing.Size(75, 23)
        Me.btnListen.TabIndex = 2
        Me.btnListen.Text = "Listen"
        Me.btnListen.UseVisualStyleBackColor = True
        '
        'lstCmds
        '
        Me.lstCmds.Location = New System.Drawing.Point(8, 64)
        Me.lstCmds.Name = "lstCmds"
        Me.lstCmds.Size = New System.Drawing.Size(284, 160)
        Me.lstCmds.TabIndex = 5
        Me.lstCmds.IntegralHeight = False
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(8, 232)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(284, 20)
        Me.lblStatus.TabIndex = 6
        '
        'RemoteServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(300, 260)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lstCmds)
        Me.Controls.Add(Me.btnListen)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.lblPort)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "RemoteServer"
        Me.Text = "Remote Server"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents btnListen As System.Windows.Forms.Button
    Friend WithEvents lstCmds As System.Windows.Forms.ListBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
End Class
