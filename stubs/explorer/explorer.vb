' Stand-in for Windows' explorer.exe, which the About window's Help button runs to open the user
' manual: it prints the path it is given and whether that file exists, and exits.
Module Explorer
    Sub Main(ByVal args() As String)
        Dim path As String = String.Join(" ", args)
        System.Console.WriteLine("explorer.exe: " & path & If(System.IO.File.Exists(path), " (exists)", " (not found)"))
    End Sub
End Module
