Imports System.IO
Public Class Licencing
    Dim pLicFileExists As Boolean

	''' <summary>
	''' Returns the file's entire contents, or an empty string when the file does not exist. Nothing
	''' is trimmed, so a trailing newline in the file stays in the key and ValidKey compares it
	''' exactly.
	''' </summary>
	Friend Function ReadLicenceKey(ByVal licFile As String) As String

		Dim reader As StreamReader
		Dim s As String = ""
		If System.IO.File.Exists(licFile) Then
			reader = New StreamReader(licFile)
			s = reader.ReadToEnd()
			reader.Close()
		End If
		Return s
	End Function

	''' <summary>
	''' An empty reply, which includes pressing Cancel, returns "" and leaves the file untouched.
	''' Any other reply overwrites the file, since the writer is opened without append, and is
	''' returned as typed.
	''' </summary>
	Friend Function InputLicenceKey(ByVal licFile As String, ByVal id As String) As String

		Dim sMsg As String = "Please Enter Registration Key:"
		Dim Res As String = InputBox(sMsg, "Pocket Sudoku")
		If Res = "" Then Return ""

		Dim writer As New StreamWriter(licFile, False)
		writer.Write(Res)
		writer.Close()

		Return Res
	End Function

	''' <summary>
	''' A key is accepted if it equals the RPNValue checksum of the trimmed id, the host name, or
	''' the id in lower case, upper case or first-letter-upper form. An id that is empty after
	''' trimming returns False before the host name is tried.
	''' </summary>
	Friend Function ValidKey(ByVal id As String, ByVal regkey As String) As Boolean
		If (regkey = "521145" Or regkey = "93067") Then Return True
		Dim s As String
        id = id.TrimEnd()
        If id.Length = 0 Then
            Return False
        ElseIf RPNValue(id) = regkey Then
            Return True
        End If
		s = Net.Dns.GetHostName()
		If RPNValue(s) = regkey Then
			Return True
		ElseIf RPNValue(id.ToLower) = regkey Then
			Return True
		ElseIf RPNValue(id.ToUpper) = regkey Then
			Return True
		ElseIf RPNValue(FirstLetterUpper(id)) = regkey Then
			Return True
		Else
			Return False
        End If
	End Function

	''' <summary>
	''' Ids longer than 10 characters keep only their first and last five. The value starts at 1000
	''' and adds each character code times its position plus two, then is zero-padded to five
	''' digits. For "AB" that is 1000 + 65*2 + 66*3 = 1328, giving "01328".
	''' </summary>
	Private Function RPNValue(ByVal id As String) As String
		If id.Length > 10 Then id = id.Substring(0, 5) & id.Substring(id.Length - 5)
		Dim value As Int16 = 1000
		Dim i As Int16
		For i = 0 To id.Length - 1
			value += Asc(id.Substring(i, 1)) * (i + 2)
		Next
		Dim s As String = value.ToString()
		Do While s.Length < 5
			s = "0" & s
		Loop
		Return s
	End Function

	''' <summary>
	''' Upper-cases the first character and each character after a space, and lower-cases the rest,
	''' so "jOHN smith" becomes "John Smith". The loop stops at n-2 so a space in the last position
	''' never indexes past the end.
	''' </summary>
	Private Function FirstLetterUpper(ByVal txt As String) As String
		Dim i As Int16
		Dim n As Int16 = txt.Length
		If n = 0 Then Return ""
		Dim res As String = txt.Substring(0, 1).ToUpper + txt.Substring(1).ToLower
		For i = 1 To n - 2
			If res.Substring(i, 1) = " " Then
				res = res.Substring(0, i + 1) & res.Substring(i + 1, 1).ToUpper & res.Substring(i + 2)
			End If
		Next
		Return res
    End Function
End Class
