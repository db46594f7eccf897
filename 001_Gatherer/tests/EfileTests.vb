''' <summary>
''' Checks Efile's Md5 of a file's contents, its Dupes and Unzipped folders under the given root,
''' and the empty Md5 for an empty path.
''' </summary>
Public Class EfileTests

    <Fact>
    Public Sub Md5AndFoldersUnderTheRoot()
        Using s As New Scratch
            Dim f As New Efile(s.WriteFile("abc.txt", "abc"), "D:\Data")
            Assert.Equal("kAFQmDzST7DWlj99KOF/cg==", f.Md5)
            Assert.Equal("D:\Data\Dupes", f.DupeFullFolder)
            Assert.Equal("D:\Data\Unzipped", f.UnzipFullFolder)
            Assert.Equal("", New Efile("", "D:\Data").Md5)
        End Using
    End Sub
End Class
