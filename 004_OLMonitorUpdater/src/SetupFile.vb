' Serializable record of one setup file's path, name, version and MD5 hash.
Imports System.Security.Cryptography
<Serializable()>
Public Class SetupFile
    Public Property FilePath As String
    Public Property FileName As String
    Public Property Version As String
    Public Property MD5 As String

End Class
