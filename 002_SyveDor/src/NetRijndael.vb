' Exposes string encryption to COM by passing each call to RijndaelEncrypt from CyroDor.Security.
' That object is built anew from the key or key-file name on every call, so nothing is cached
' between calls.
Imports System
Imports System.Runtime.InteropServices
Imports CyroDor.Security

<Guid("C4C71962-9BC4-4588-868D-15932F42C204")> _
Public Interface iRijndael
    Function Encrypt(ByVal keyOrKeyFileName As String, _
                     ByVal str As String) As String
End Interface

<Guid("2537797E-DEE7-447E-8FFF-D619E6EE40C0")> _
Public Class NetRijndael
    Implements iRijndael

    ' 必須有一個沒有參數的 Public 建構函式，COM 登錄
    ' 所需的 COM 才能建立此類別的執行個體。
    Public Sub New()
        MyBase.New()
    End Sub

    Function Encrypt(ByVal keyOrKeyFileName As String, _
                     ByVal str As String) As String Implements iRijndael.Encrypt
        Dim re As New RijndaelEncrypt(keyOrKeyFileName)
        Return re.Encrypt(str)
    End Function

End Class
