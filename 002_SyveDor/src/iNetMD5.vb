''' <summary>
''' Contract for MD5-hashing a string with default or UTF-8 encoding.
''' </summary>
Public Interface iNetMD5
	Function GetMd5Hash(ByVal input As String) As String
	Function GetMd5HashForUTF8(ByVal input As String) As String
End Interface
