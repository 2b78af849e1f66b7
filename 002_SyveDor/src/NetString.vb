''' <summary>
''' Compares two strings, ignoring case by default and treating Nothing as empty, after walking
''' their hyphens in step: at the first hyphen found at different indexes, the string whose hyphen
''' comes later gets a trailing space appended, then String.Compare decides.
''' </summary>
Public Class NetString
	Implements iString
	Public Function Compare(ByVal string1 As String, ByVal string2 As String, Optional ByVal ignoreCase As Boolean = True) As Integer Implements iString.Compare

		If string1 Is Nothing Then string1 = String.Empty
		If string2 Is Nothing Then string2 = String.Empty

		If string1.Length = 0 AndAlso string2.Length = 0 Then Return 0

		Dim idx1 As Integer = string1.IndexOf("-")
		Dim idx2 As Integer = string2.IndexOf("-")

		While idx1 > -1 AndAlso idx2 > -1

			If idx1 <> idx2 Then

				If idx1 < idx2 Then
					string2 = string2 & Chr(32)
					Exit While
				End If

				string1 = string1 & Chr(32)
				Exit While

			End If

			idx1 = string1.IndexOf("-", (idx1 + 1))
			idx2 = string2.IndexOf("-", (idx2 + 1))

		End While

		Return String.Compare(string1, string2, ignoreCase)

	End Function
End Class
