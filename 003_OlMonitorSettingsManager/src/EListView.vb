Imports System.IO
Imports Talrovan
Imports Talrovan.EFolder

Public Class EListView
  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  Public Event EListError(ByVal sMsg As String, ByRef ex As System.Exception)
  Public Sub EListErrorHandler(ByVal sMsg As String, ByRef ex As System.Exception) Handles Me.EListError
  Talrovan.HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notifiy")
  End Sub

  Public Event MasksChanged(ByVal sMasks As String)
  Public Sub MasksChangedHandler(ByVal sMasks As String) Handles Me.MasksChanged

    Try
      If (Not CurrentFolder Is Nothing) Then

        ' VB compares a Nothing string as empty, so a folder made only of spaces is skipped here.
        If CurrentFolder.Trim() <> Nothing Then
          If System.IO.Directory.Exists(CurrentFolder) = True Then
            ListFolder(CurrentFolder, sMasks)
          End If
        End If

      End If

    Catch ex As Exception
      ' Errors are routed through EListError, whose own handler shows the dialog, so hosts that
      ' subscribe are told as well.
      RaiseEvent EListError("Error in: MasksChangedHandler: " + ex.Message, ex)
    End Try

  End Sub

  Public Event ListItemDoubleClicked(ByRef sender As Object, ByVal e As System.EventArgs)

  Private Sub listV_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listV.DoubleClick
    ' The ListView is passed on as sender, so a host reads the clicked item's Tag from it to get
    ' the full path.
    RaiseEvent ListItemDoubleClicked(sender, e)
  End Sub

  Private Sub listV_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listV.SelectedIndexChanged

  End Sub

  Private sMasks As String
  Private sCurrentFolder As String

  Public Property Masks() As String
    Get
      Return sMasks
    End Get
    Set(ByVal value As String)
      sMasks = value
      ' Setting Masks raises MasksChanged, which this control handles itself to relist
      ' CurrentFolder, so a host should set CurrentFolder before Masks for the change to show.
      RaiseEvent MasksChanged(sMasks)
    End Set
  End Property

  Public Property CurrentFolder() As String
    Get
      Return sCurrentFolder
    End Get
    Set(ByVal value As String)
      sCurrentFolder = value
    End Set
  End Property


  Public Function ListFolder(ByVal sFolder As String, Optional ByVal sFileMask As String = Nothing) As Boolean

    Try

      Dim sExtns As String() = Split(sFileMask, ",")
      ' Without a mask (Nothing or "") the Masks property is used instead; "*.xml" alone lists
      ' only that mask.
      If (sFileMask = Nothing) Then
        sExtns = Split(Masks, ",")
      End If


      Dim Files As String() = EFolder.GetFilesMultipleExtensions(sFolder, sExtns)
      CurrentFolder = sFolder

      PopListViewWithFiles(Files, sFolder)

      Dim i As Integer
      ' Columns are sized only after all rows are in, so the widths fit the longest name, date and
      ' size.
      For i = 0 To listV.Columns.Count - 1
        listV.Columns(i).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
      Next


    Catch ex As Exception
      RaiseEvent EListError("Error in: ListFolder: " + ex.Message, ex)
    End Try


  End Function

  Public Function PopListViewWithFiles(ByVal sFiles As String(), Optional ByVal sFolder As String = Nothing) As Boolean
    Dim sFilePathName As String

    ' Clear removes columns as well as items, so the check below always re-adds the three headers.
    listV.Clear()

    If listV.Columns.Count < 1 Then
      listV.Columns.Add("Files")
      listV.Columns.Add("Date")
      listV.Columns.Add("Size")
    End If


    listV.View = View.Details

    Dim item As ListViewItem

    For Each sf As String In sFiles

      ' A name that is not an existing path is treated as relative to sFolder.
      If File.Exists(sf) = False Then
        sFilePathName = sFolder + "\" + sf
      Else
        sFilePathName = sf
      End If


      item = New ListViewItem(sFilePathName.Substring(sFilePathName.LastIndexOf("\") + 1))
      item.Tag = sFilePathName

      item.SubItems.Add(File.GetLastWriteTime(sFilePathName).ToString)

      Dim fi As New FileInfo(sFilePathName)
      item.SubItems.Add(CStr(fi.Length))

      ' Add Listview item.
      listV.Items.Add(item)

    Next

    ' Called without sFolder, this sets CurrentFolder to Nothing, and later mask changes then
    ' relist nothing.
    CurrentFolder = sFolder

    Return True
  End Function

  Public Sub test()

  End Sub

End Class
