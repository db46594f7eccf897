''' <summary>
''' Wraps one file with its root folder, a lazily computed MD5 and folders for duplicate and
''' unzipped copies derived from that root.
''' </summary>
Public Class Efile
    Public TheFile As IO.FileInfo
    Private mRoot As String
    Private mDupeFullFolder As String
    Private mUnzipFullFolder As String

    Private mMd5 As String
    Private mTypeF As Integer  ' 0 = File; 1= file is in zip file

    ''' <summary>
    ''' Hashes the given path, or the wrapped file when none is given, by reading the whole file
    ''' into memory and returning the 16-byte digest as 24 characters of Base64 text.
    ''' </summary>
    Public Function getFileMd5(Optional filePath As String = "") As String
        If filePath = "" Then
            If TheFile.FullName <> "" Then filePath = TheFile.FullName Else Return ""
        End If
        Dim computedHash As Byte()
        Dim bytesToHash As Byte()
        bytesToHash = IO.File.ReadAllBytes(filePath)
        Dim md5Provider As New Security.Cryptography.MD5CryptoServiceProvider()
        computedHash = md5Provider.ComputeHash(bytesToHash)
        Return Convert.ToBase64String(computedHash)
    End Function


    Public Property Root As String
        Get
            Return mRoot
        End Get
        Set(value As String)
            mRoot = value
        End Set
    End Property

    Public Property DupeFullFolder As String
        Get
            ' Built once from Root and then kept, so Root "C:\Data" gives "C:\Data\Dupes" even if
            ' Root changes later.
            If mDupeFullFolder = "" Then mDupeFullFolder = Root & Dupes
            Return mDupeFullFolder
        End Get
        Set(value As String)
            mDupeFullFolder = value
        End Set
    End Property

    Public Property UnzipFullFolder As String
        Get
            ' Same caching as DupeFullFolder, giving Root followed by "\Unzipped".
            If mUnzipFullFolder = "" Then mUnzipFullFolder = Root & Unzipped
            Return mUnzipFullFolder
        End Get
        Set(value As String)
            mUnzipFullFolder = value
        End Set
    End Property


    Public Property Md5 As String
        Get
            ' Hashing runs on first read only; with no wrapped FileInfo the result is "" and
            ' nothing is cached.
            If mMd5 = "" Then
                If TheFile Is Nothing Then Return ""
                mMd5 = getFileMd5()
            End If
            Return mMd5
        End Get
        Set(value As String)
            mMd5 = value
        End Set
    End Property

    Public Property TypeF As Integer
        Get
            Return mTypeF
        End Get
        Set(value As Integer)
            mTypeF = value
        End Set
    End Property

    Public Sub New(ByVal FilePath As String, sRoot As String)
        ' An empty path leaves both TheFile and Root unset.
        If FilePath = "" Then Exit Sub
        TheFile = New IO.FileInfo(FilePath)
        Root = sRoot
    End Sub


End Class
