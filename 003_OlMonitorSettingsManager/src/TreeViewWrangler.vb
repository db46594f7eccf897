Imports System.Windows.Forms
''' <summary>
''' This class does not implement the dispose pattern for I'm storing global vars, which
''' will live as long as the program lives, which is the expectation of this class.
''' </summary>
Public Class TreeViewWrangler
    ''' <summary>
    ''' Friend fields, so code in the same assembly can hand this class the tree and list views it
    ''' works with.
    ''' </summary>
    Friend tView As TreeView
    Friend lView As ListView
    ''' <summary>
    ''' Carries a message and the exception by reference, the same shape as BackupTabPage's BTPError
    ''' event.
    ''' </summary>
    Private Event TreeViewWranglerError(ByVal sMsg As String, ByRef ex As Exception)
    Public Sub New()

    End Sub
    Friend Function CreateFolderTreeView() As TreeView

    End Function
End Class
