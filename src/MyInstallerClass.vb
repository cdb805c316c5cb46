Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Windows.Forms
Imports System.IO

''' <summary>
''' Setup calls Install, which starts DPInst.exe from the folder passed in the "name" context
''' parameter.
''' </summary>
<RunInstallerAttribute(True)>
Public Class MyInstallerClass
	Inherits Installer

	Public path As String = ""

	Protected Overrides Sub OnBeforeInstall(ByVal savedState As System.Collections.IDictionary)
		MyBase.OnBeforeInstall(savedState)
	End Sub

	Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
		MyBase.Install(stateSaver)
		Dim nomWin As String = ""
		Dim nomDrv As String = ""
		Try
			'Look for the subdirectory of "TARGETDIR" that contains the standard CATx service:
			path = Me.Context.Parameters("name") & "\DPInst.exe"
			'Convert double backslash into a single one
			path = Replace(path, "\\", "\")
			' When the folder value ends in a backslash, appending "\DPInst.exe" gives "\\". The
			' Replace above collapses it to one.
			If Not File.Exists(path) Then
				Throw (New InstallException("File not found: " & path))
			End If
			' Process.Start does not wait, so Install returns while DPInst may still be running.
			System.Diagnostics.Process.Start(path, " /F /LM /el")
		Catch ex As Exception
			' Every error, including a missing DPInst.exe, is shown here and then rethrown, so
			' setup does not report success without the driver.
			messageboxshow(ex.ToString & vbCrLf & nomWin & vbCrLf & nomDrv & vbCrLf & path _
						  & vbCrLf & nomWin)
			Throw
		End Try

	End Sub

	Public Sub messageboxshow(ByVal txt As String)

		MessageBox.Show(txt)

	End Sub

	Protected Overrides Sub OnAfterInstall(ByVal savedState As System.Collections.IDictionary)
		MyBase.OnAfterInstall(savedState)
	End Sub

	Protected Overrides Sub OnCommitting(ByVal savedState As System.Collections.IDictionary)
		MyBase.OnCommitting(savedState)
	End Sub

	Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
		MyBase.Commit(savedState)
	End Sub

	Protected Overrides Sub OnCommitted(ByVal savedState As System.Collections.IDictionary)
		MyBase.OnCommitted(savedState)
	End Sub

	Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
		MyBase.Rollback(savedState)
	End Sub

	Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
		MyBase.Uninstall(savedState)
	End Sub

End Class
