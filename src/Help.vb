' Loads help.htm from the folder that holds the running executable into the form's WebBrowser
' control. If anything fails, the exception text is shown unless Form1.bNeedsToClose is set.
Imports System.Windows.Forms
Public Class Help
    Private Sub Help_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            'Use the HTML version of help in the application folder
            Dim str As String = Application.ExecutablePath
            Dim arr() As String = Split(str, "\")
            ' Dropping the last path element removes the executable's file name. For example,
            ' "C:\app\prog.exe" splits into three parts and keeps "C:\app".
            ReDim Preserve arr(arr.Length - 2)

            Dim parentFolder As String = Join(arr, "\")



            If parentFolder(Len(parentFolder) - 1) = "\" Then
                parentFolder = Mid(parentFolder, 1, Len(parentFolder) - 1)
            End If

            Dim helpFolder As String = parentFolder


            If parentFolder(Len(parentFolder) - 1) = "\" Then
                parentFolder = Mid(parentFolder, 1, Len(parentFolder) - 1)
            End If

            WebBrowser1.Navigate(helpFolder & "\help.htm")
        Catch x As Exception
            Dim msg = x.ToString
            If Form1.bNeedsToClose Then
                Exit Sub
            End If
            MessageBox.Show(msg)
        End Try
    End Sub
End Class
