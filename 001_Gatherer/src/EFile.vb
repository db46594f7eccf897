Imports System.IO
Imports System.Security.Cryptography
Public Class Efile
  Public TheFile As FileInfo

  ''' <summary>
  ''' With no argument hashes TheFile; the whole file is read into memory and the 16-byte MD5 is
  ''' returned as 24 Base64 characters.
  ''' </summary>
  Public Function getFileMd5(Optional ByVal filePath As String = "") As String
    If filePath = "" Then
      If Not TheFile.FullName = "" Then
        filePath = TheFile.FullName
      Else
        Return ""
      End If
    End If

    Dim fileContents As Byte() = File.ReadAllBytes(filePath)
    Dim md5 As New MD5CryptoServiceProvider()
    Dim hash As Byte() = md5.ComputeHash(fileContents)

    Return Convert.ToBase64String(hash)
  End Function

  Private mRoot As String
  Property Root As String
    Set(ByVal value As String)
      mRoot = value
    End Set
    Get
      Return mRoot
    End Get
  End Property

  Private mDupeFullFolder As String
  Public Property DupeFullFolder As String
    Set(ByVal value As String)
      mDupeFullFolder = value
    End Set
    Get
      ' Empty falls back to Root plus \Dupes and caches it, so Root C:\Data gives C:\Data\Dupes;
      ' with Root unset the result is just \Dupes.
      If mDupeFullFolder = "" Then
        mDupeFullFolder = Root & Dupes
      End If

      Return mDupeFullFolder
    End Get
  End Property

  Private mUnzipFullFolder As String
  Public Property UnzipFullFolder As String
    Set(ByVal value As String)
      mUnzipFullFolder = value
    End Set
    Get
      ' Same lazy default, using \Unzipped.
      If mUnzipFullFolder = "" Then
        mUnzipFullFolder = Root & Unzipped
      End If

      Return mUnzipFullFolder
    End Get
  End Property

  Private mMd5 As String
  Public Property Md5 As String
    Set(ByVal value As String)
      mMd5 = value
    End Set
    Get
      ' Computed once and cached; with no file it returns empty without caching, so a file set
      ' later is still hashed.
      If mMd5 = "" Then
        If TheFile Is Nothing Then Return ""
        mMd5 = getFileMd5()
      End If

      Return mMd5
    End Get
  End Property

  Private mTypeF As Integer
  Property TypeF As Integer
    Set(ByVal value As Integer)
      mTypeF = value
    End Set
    Get
      Return mTypeF
    End Get
  End Property

  Sub New(ByVal FilePath As String, sRoot As String)
    ' An empty path leaves TheFile and Root unset, so Md5 returns empty and the folders default to
    ' bare \Dupes and \Unzipped.
    If FilePath = "" Then Exit Sub
    TheFile = New FileInfo(FilePath)
    Root = sRoot
  End Sub
End Class
