''' <summary>
''' Contract for comparing two strings, ignoring case unless told otherwise.
''' </summary>
Public Interface iString
	Function Compare(ByVal string1 As String, ByVal string2 As String, Optional ByVal ignoreCase As Boolean = True) As Integer
End Interface
