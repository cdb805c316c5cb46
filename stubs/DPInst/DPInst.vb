' Stand-in for Windows' driver installer DPInst.exe, which setup (MyInstallerClass.Install) starts
' from the folder it is given: it prints its arguments and exits.
Module DPInst
    Sub Main(ByVal args() As String)
        System.Console.WriteLine("DPInst.exe " & String.Join(" ", args))
    End Sub
End Module
