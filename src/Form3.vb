' An About dialog that shows the application's product version and has a close button. Its help
' button opens the PDF user manual kept in the same folder as the executable, using Explorer.
Imports System
Imports System.Windows.Forms

Public Class Form3

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub Form3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Label2.Text = "Version " & System.Windows.Forms.Application.ProductVersion
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click
        Try
            ' The last path segment is the executable's file name, and it is replaced by the
            ' manual's name, so C:\App\Prog.exe becomes C:\App\ followed by the PDF name. Any
            ' failure is ignored silently.
            Dim TexStr() As String = Split(Application.ExecutablePath, "\")
            TexStr(TexStr.Length - 1) = "Tiny_CAT_User_manual.pdf"
            Dim sFilename As String = Join(TexStr, "\")
            Shell("explorer.exe """ & sFilename & """", AppWinStyle.NormalFocus)
        Catch ex As Exception
        End Try

    End Sub

End Class
