' Keeps one text string in a file in the temp folder, named after the running executable. Reading
' returns the whole file and writing replaces it; both return quietly on any error, and a failed
' read yields an empty string.
Imports System.IO

Public Class Memories
	Private Shared path As String

	Shared Sub New()
		Dim ss() As String = Split(Application.ExecutablePath, "\")
		Dim s As String = ss(ss.Length - 1)
		path = System.IO.Path.GetTempPath & "\" & s & "_mem.txt"
	End Sub

	Public Shared Function readMemoriesString() As String
		Dim ret As String = ""
		Try
			Dim fstr As New FileStream(path, FileMode.Open, FileAccess.Read)
			Dim sr As New StreamReader(fstr)
			ret = sr.ReadToEnd
			sr.Close()
			fstr.Close()
		Catch ex As Exception

		End Try
		Return (ret)
	End Function

	Public Shared Sub writeMemoriesString(ByVal txt As String)
		Try
			Dim fstr As New FileStream(path, IO.FileMode.Create, IO.FileAccess.Write)
			Dim sr As New StreamWriter(fstr)
			sr.Write(txt)
			sr.Close()
			fstr.Close()
		Catch ex As Exception

		End Try

	End Sub

End Class
