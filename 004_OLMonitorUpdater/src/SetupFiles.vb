' Keeps a serializable list of SetupFile records and answers lookups on it by path and by MD5
' hash. AddFile builds a record from a path and version, takes its hash from an Efile object,
' appends it and returns its list index as text. Failures raise SFileErr and return an empty
' string. Each lookup scans the list in order and returns on the first match.
Imports System.Security.Cryptography
<Serializable()>
Public Class SetupFiles
    Public SFiles As New Generic.List(Of SetupFile)
    Public Event SFileErr(ByVal sMsg As String, ByRef ex As Exception)
    ''' <summary>
    ''' True when any other entry has the same MD5 under a different path. An entry with both the
    ''' same path and the same hash does not count, so checking a file that was already added gives
    ''' False.
    ''' </summary>
    Public Function IsDupeSetupFile(ByVal SetFile As SetupFile) As Boolean
        If SFiles Is Nothing Then Return False
        If SFiles.Count = 0 Then Return False
        For Each sf In SFiles
            If sf.MD5 = SetFile.MD5 And SetFile.FilePath <> sf.FilePath Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the path of the first entry whose MD5 matches, or an empty string when none does.
    ''' </summary>
    Public Function GetPathOfMD5(ByVal MD5 As String) As String
        If SFiles Is Nothing Then Return ""
        If SFiles.Count = 0 Then Return ""
        For Each sf In SFiles
            If sf.MD5 = MD5 Then Return sf.FilePath
        Next
        Return ""
    End Function

    Public Function ContainsFileOfPath(ByVal sPath As String) As Boolean
        If SFiles Is Nothing Then Return False
        If SFiles.Count = 0 Then Return False
        For Each sf In SFiles
            If sPath = sf.FilePath Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Both arguments must be non-empty. The returned text is the new entry's position, e.g. "0"
    ''' for the first file added, and an empty string means the file was not added.
    ''' </summary>
    Public Function AddFile(ByVal sPath As String, ByVal sVersion As String) As String
        Try
            If sPath Is Nothing OrElse sPath = "" OrElse sVersion Is Nothing OrElse sVersion = "" Then
                RaiseEvent SFileErr("Not enough information given to add file", New Exception)
                Return ""
            End If
            ' Efile receives the file path and its containing folder, and its Md5 becomes the
            ' stored hash.
            Dim FileHash As New Efile(sPath, IO.Path.GetDirectoryName(sPath))
            Dim sf As New SetupFile
            sf.FilePath = sPath
            sf.FileName = IO.Path.GetFileName(sPath)
            sf.MD5 = FileHash.Md5
            sf.Version = sVersion
            SFiles.Add(sf)
            Return SFiles.IndexOf(sf).ToString
        Catch ex As Exception
            RaiseEvent SFileErr("Error in: <Serializable>: " & ex.Message, ex)
            Return ""
        End Try
    End Function

    Private Sub Stub()
    End Sub
End Class
