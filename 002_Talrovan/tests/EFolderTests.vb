''' <summary>
''' Checks EFolder's listing of files for several masks, and that its failures are reported through
''' the shared EFError event, naming the method that failed.
''' </summary>
Public Class EFolderTests

    ''' <summary>
    ''' Messages from EFError, in the order they were raised.
    ''' </summary>
    Private ReadOnly lsErrors As New List(Of String)

    Private Sub OnEFError(ByVal sMsg As String, ByRef ex As Exception)
        lsErrors.Add(sMsg)
    End Sub

    <Fact>
    Public Sub GetFilesMultipleExtensionsListsTheFilesOfEveryMask()
        Dim sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "talrovan-efolder")).FullName
        Try
            For Each sName In {"a.ini", "b.reg", "c.txt"}
                File.WriteAllText(Path.Combine(sFolder, sName), "")
            Next
            Dim sFiles() As String = EFolder.GetFilesMultipleExtensions(sFolder, {"*.ini", "*.reg"})
            ' Sorted before comparing because listing order is not fixed; c.txt matches neither
            ' mask.
            Assert.Equal({"a.ini", "b.reg"}, sFiles.Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
        Finally
            Directory.Delete(sFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub FailuresAreReportedThroughEFError()
        AddHandler EFolder.EFError, AddressOf OnEFError
        Try
            ' A missing folder gives Nothing instead of an exception.
            Assert.Null(EFolder.GetFilesMultipleExtensions(Path.Combine(Path.GetTempPath(), "talrovan-none"), {"*.ini"}))
            ' Mono has no access control lists: GetAccessControl throws PlatformNotSupportedException.
            Assert.False(EFolder.CanListSubFolders(Path.GetTempPath()))
            ' One event for each failed call.
            Assert.Equal(2, lsErrors.Count)
            Assert.StartsWith("Error in: GetFilesMultipleExtensions: ", lsErrors(0))
            Assert.StartsWith("Error in: CanListSubFolders: ", lsErrors(1))
        Finally
            ' Removed in Finally so the shared event keeps no reference to this test.
            RemoveHandler EFolder.EFError, AddressOf OnEFError
        End Try
    End Sub

End Class
