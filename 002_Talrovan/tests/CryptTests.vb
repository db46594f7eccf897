''' <summary>
''' Checks that CryptSimple turns text with braces back into itself, maps empty input to empty and
''' gives fixed output for a short input. Also pins CryptFirst's Decrypt and Encrypt results for
''' fixed inputs.
''' </summary>
Public Class CryptTests

    <Fact>
    Public Sub CryptSimpleRoundTripKeepsBraces()
        Dim sText As String = "Lab{Main}"
        Assert.Equal(sText, CryptSimple.Decrypt(CryptSimple.Encrypt(sText)))
    End Sub

    <Fact>
    Public Sub CryptSimpleShiftsReversesAndMarksBraces()
        Assert.Equal(Chr(255) & "g", CryptSimple.Encrypt("a{"))
        Assert.Equal("", CryptSimple.Encrypt(""))
        Assert.Equal("", CryptSimple.Decrypt(""))
    End Sub

    <Fact>
    Public Sub CryptFirstDecryptsItsShiftAndReverseButDoesNotEncrypt()
        Assert.Equal("Lab", CryptFirst.Decrypt("dcN"))
        Assert.Equal("", CryptFirst.Decrypt(""))
        Assert.Equal("en 1", CryptFirst.Encrypt("Lab"))
    End Sub

End Class
