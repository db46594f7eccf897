''' <summary>
''' Implementers supply string-to-string Encrypt and Decrypt; neither signature takes the nested
''' Method enum.
''' </summary>
Public Interface Crypt

    Enum Method
        First
        Simple
    End Enum

    Function Encrypt(Text As String) As String

    Function Decrypt(Text As String) As String

End Interface
