' Computes an MD5 digest of a string's encoded bytes and returns it as lowercase hex, two
' characters per byte, so 32 characters in all.
Imports System.Text
Imports System.Security.Cryptography
Public Class NetMD5
	Implements iNetMD5
	Private Function Hash(ByVal input As String, ByVal encode As Encoding) As String
		Dim md5Hasher = MD5.Create()
		Dim data = md5Hasher.ComputeHash(encode.GetBytes(input))
		Dim result As StringBuilder = New StringBuilder()
		For i As Integer = 0 To data.Length - 1
			result.Append(data(i).ToString("x2"))
		Next
		Return result.ToString()
	End Function
	Public Function GetMd5Hash(ByVal input As String) As String Implements iNetMD5.GetMd5Hash
		' The two public methods differ only in the encoding, so the same text can hash
		' differently here and under UTF-8.
		Return Hash(input, Encoding.Default)
	End Function
	Public Function GetMd5HashForUTF8(ByVal input As String) As String Implements iNetMD5.GetMd5HashForUTF8
		Return Hash(input, Encoding.UTF8)
	End Function
End Class
