''' <summary>
''' A reversible character shift. Encrypt reverses the text, adds 6 to each character code and
''' writes Chr(255) for every "{". Decrypt maps the character "ÿ" back to "{", subtracts 6 from the
''' rest, then reverses. For example, "ab" reverses to "ba" and shifts to "hg"; decrypting "hg"
''' gives "ba", reversed to "ab". Empty strings are returned unchanged, and On Error Resume Next
''' skips failing steps instead of raising.
''' </summary>
Public Class CryptSimple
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
            If Mid(Text, intA, 1) <> "ÿ" Then
                ' non-array
                strTemp = strTemp & Chr(Asc(Mid(Text, intA, 1)) - 6)
            Else
                ' array
                strTemp = strTemp & "{"
            End If
        Next intA

        strDecrypted = StrReverse(strTemp)

        Decrypt = strDecrypted
    End Function


    Public Shared Shadows Function Encrypt(ByVal Text As String) As String
        On Error Resume Next

        If Text = "" Then
            Encrypt = Text
            Exit Function
        End If

        Dim intA As Integer
        Dim strReversedText As String
        Dim strTemp As String

        strReversedText = StrReverse(Text)

        For intA = 1 To Len(strReversedText)
            If Mid(strReversedText, intA, 1) <> "{" Then
                ' non-array
                strTemp = strTemp & Chr(Asc(Mid(strReversedText, intA, 1)) + 6)
            Else
                ' array
                strTemp = strTemp & Chr(255)
            End If

        Next intA

        Encrypt = strTemp
    End Function

End Class
