''' <summary>
''' Declares ShowWindow from user32.dll and four entry points of scr-preselector.dll, which is
''' loaded by a relative path. read and write take a ByRef first buffer byte and a length, and
''' report the byte count through a ByRef argument.
''' </summary>
Public Class dll

    Public Declare Function ShowWindow Lib "user32.dll" (hWnd As IntPtr, nCmdShow As Integer) As Integer

    Public Declare Function openIO Lib ".\scr-preselector.dll" () As Integer
    Public Declare Function read Lib ".\scr-preselector.dll" Alias "read_dev" (ByVal hRead As Integer, ByRef pInBuffer As Byte, ByVal ReadLen As Integer, ByRef nBytesRead As Integer) As Integer
    Public Declare Function write Lib ".\scr-preselector.dll" Alias "write_dev" (ByVal hwrite As Integer, ByRef pOutBuffer As Byte, ByVal Writelen As Integer, ByRef nBytesWrite As Integer) As Integer
    Public Declare Function close Lib ".\scr-preselector.dll" Alias "closeHandle" () As Integer
End Class
