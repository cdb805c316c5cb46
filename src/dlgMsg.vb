''' <summary>
''' Every Form1 creates one (dlgMsg1).
''' </summary>
Public Class dlgMsg
End Class
