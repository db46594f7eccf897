''' <summary>
''' Decrypt subtracts 2 from each character's code and then reverses the string; empty input comes
''' back unchanged and On Error Resume Next skips failing statements. Encrypt ignores its input and
''' returns a fixed string.
''' </summary>
Public Class CryptFirst
    Inherits CryptBase

    Public Shared Shadows Function Decrypt(ByVal Text As String) As String
        On Error Resume Next

        If Text = "" Then
            Decrypt = Text
            Exit Function
        End If

        Dim intA As Integer
        Dim strDecrypted As String
        Dim strTemp As String

        For intA = 1 To Len(Text)
            strTemp = strTemp & Chr(Asc(Mid(Text, intA, 1)) - 2)
        Next intA

        strDecrypted = StrReverse(strTemp)

        Decrypt = strDecrypted

    End Function


    Public Shared Shadows Function Encrypt(ByVal Text As String) As String
        ' encryption is not implemented for this method
        Encrypt = "en 1"
    End Function

End Class
