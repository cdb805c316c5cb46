Namespace Utils

    Public Class Images

        ''' <summary>
        ''' Draws text at (x, y) on a copy of background, or on a new transparent bitmap of width x
        ''' height when background is Nothing. When id equals curTab the face is framed and its text
        ''' drawn in yellow: it is the one that Enter will press.
        ''' </summary>
        Public Shared Function textToImage(ByVal text As String, ByVal height As Integer, ByVal width As Integer, ByVal background As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal id As Integer, ByVal curTab As Integer) As Bitmap
            Dim bmp As Bitmap
            If background Is Nothing Then
                bmp = New Bitmap(width, height)
            Else
                bmp = New Bitmap(background)
            End If
            Dim bMarked As Boolean = (id = curTab)
            Using g As Graphics = Graphics.FromImage(bmp), f As New Font("Arial", If(background Is Nothing, 14, 11), FontStyle.Bold, GraphicsUnit.Pixel)
                g.DrawString(text, f, If(bMarked, Brushes.Yellow, Brushes.White), x, y)
                If bMarked Then g.DrawRectangle(Pens.Yellow, 0, 0, bmp.Width - 1, bmp.Height - 1)
            End Using
            Return bmp
        End Function

    End Class

End Namespace
