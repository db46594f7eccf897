Public Class CryptTests

    <Fact>
    Public Sub CryptSimpleRoundTripKeepsBraces()
        Dim sText As String = "Lab{Main}"
        Assert.Equal(sText, CryptSimple.Decrypt(CryptSimple.Encrypt(sText)))
    End Sub

End Class
