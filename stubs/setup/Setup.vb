' Stand-in for the setup's custom-action host: on Windows, setup runs the program's installer
' class and hands it the target folder as the context parameter "name". This does that part
' only: it gives Tiny_CAT.MyInstallerClass the folder from the command line and calls Install.
Imports System.Configuration.Install

Module Setup
    Sub Main(ByVal args() As String)
        Dim ctx As New InstallContext()
        ctx.Parameters("name") = args(0)
        Dim installer As New Tiny_CAT.MyInstallerClass()
        installer.Context = ctx
        installer.Install(New Hashtable)
    End Sub
End Module
