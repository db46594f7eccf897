''' <summary>
''' Base for the cipher classes: its shared Encrypt and Decrypt have empty bodies and return
''' Nothing, so subclasses shadow them.
''' </summary>
Public MustInherit Class CryptBase

#Region "Enums"

    Public Enum Method
        First = 0 'not implemented yet
        Simple = 1
    End Enum

#End Region

#Region "Public Shared Functions"

    Public Shared Function Encrypt(ByVal Text As String) As String
        ' inheritable
    End Function

    Public Shared Function Decrypt(ByVal Text As String) As String
        ' inheritable
    End Function

#End Region


End Class
