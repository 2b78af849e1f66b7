' Re-encodes a text file in place between Encoding.Default and UTF-8, reading the whole file into
' memory and overwriting it; by default a copy of the original is first kept beside it with a
' .big5 or .utf8 suffix, replacing any earlier copy.
Imports System.Text
Public Class NetTextFile
	Implements iTextFile
	Public Sub ToUTF8(ByVal textFileName As String, Optional ByVal keepOrgFile As Boolean = True, Optional ByVal includeSignature As Boolean = True) Implements iTextFile.ToUTF8
		If keepOrgFile = True Then
			IO.File.Copy(textFileName, String.Format("{0}.big5", textFileName), True)
		End If
		If includeSignature = True Then
			' Encoding.UTF8 writes a byte-order mark, while the UTF8Encoding(False) branch writes
			' none.
			IO.File.WriteAllText(textFileName, IO.File.ReadAllText(textFileName, Encoding.Default), Encoding.UTF8)
		Else
			IO.File.WriteAllText(textFileName, IO.File.ReadAllText(textFileName, Encoding.Default), New UTF8Encoding(False))
		End If
	End Sub
	Public Sub UTF8ToANSI(ByVal textFileName As String, Optional ByVal keepOrgFile As Boolean = True) Implements iTextFile.UTF8ToANSI
		If keepOrgFile = True Then
			IO.File.Copy(textFileName, String.Format("{0}.utf8", textFileName), True)
		End If
		IO.File.WriteAllText(textFileName, IO.File.ReadAllText(textFileName, Encoding.UTF8), Encoding.Default)
	End Sub
End Class
