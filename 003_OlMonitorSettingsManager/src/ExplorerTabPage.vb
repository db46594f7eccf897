Public Class ExplorerTabPage

    ''' <summary>
    ''' Hosts the split container in place of this control; the host shows and closes this page, and
    ''' its Tag picks the cleanup path in cmdCloseTab_Click.
    ''' </summary>
    Public mExplorerTabPage As TabPage
    Public mForm As Form
    ''' <summary>
    ''' Order matters: FileMaskButtonClicks joins the checked buttons' texts in this order, so with
    ''' all defaults checked the mask becomes "*.*,*.reg,*.ini,*.tx*".
    ''' </summary>
    Public cMaskButtons As List(Of ToolStripButton)

#Region "ETPError Event"
    Public Event ETPError(ByVal sMsg As String, ByRef ex As Exception)

    ' Error Handler for Display of Error Messages
    Public Sub ETPErrorHandler(ByVal sMsg As String, ByRef ex As Exception)
        Talrovan.HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notify")
    End Sub
#End Region

#Region "TreeView Handlers"
    ''' <summary>
    ''' Runs on the tree's FolderNavigated event and relists the chosen folder in the file list,
    ''' passing Nothing as its second argument.
    ''' </summary>
    Public Sub ETreeFolderNavigatedHandler(ByVal sFolder As String, ByRef nNode As TreeNode)
        Try
            Me.EListView1.ListFolder(sFolder, Nothing)

        Catch ex As Exception
            RaiseEvent ETPError("Error in: ETreeFolderNavigatedHandler: " & ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "CreateControlButtonClick Event"
    Public Event ETPButtonClicked(ByVal sender As Object, ByVal e As System.EventArgs)
#End Region

#Region "Global Collection"
    ''' <summary>
    ''' Every instance adds itself here on construction; closing its tab takes it out.
    ''' </summary>
    Public Shared sColl As New List(Of ExplorerTabPage)
#End Region

#Region "New"


    Public Sub New()

        InitializeComponent()
        Talrovan.ExceptionHandler.AddHandler(False)

        sColl.Add(Me)
        Me.mExplorerTabPage = New TabPage()
        ' Adding scMain to the new TabPage moves it out of this UserControl, since a control has
        ' only one parent.
        mExplorerTabPage.Controls.Add(Me.scMain)


        Me.eTView.CreateFolderTree("")
        AddHandler Me.eTView.FolderNavigated, AddressOf Me.ETreeFolderNavigatedHandler
        Me.cMaskButtons = New List(Of ToolStripButton)
        Me.cMaskButtons.Add(Me.cWild)
        Me.cMaskButtons.Add(Me.cReg)
        Me.cMaskButtons.Add(Me.cIni)
        Me.cMaskButtons.Add(Me.cTxt)
        AddHandler Me.EListView1.MasksChanged, AddressOf Me.UpdateMaskButtonStates
        ' The handler is hooked first so any MasksChanged raised by this assignment syncs the
        ' buttons.
        Me.EListView1.Masks = "*.reg,*.ini,*.tx*"

    End Sub
    Public Sub New(ByVal sSelectFolder As String)
        Me.New()
        ' A VB string compared with Nothing counts as empty, so both Nothing and "" skip the
        ' selection.
        If sSelectFolder <> Nothing Then
            Me.eTView.SelectFolder(sSelectFolder)
        End If
    End Sub
    Public Sub New(ByVal sSelectFolder As String, ByVal sMasks As String, ByVal sLabel As String, ByVal sButton1 As String, ByVal sButton2 As String)
        Me.New()
        If sSelectFolder <> Nothing Then
            Me.eTView.SelectFolder(sSelectFolder)
        End If

        Me.lLabel1.Text = sLabel : Me.lLabel1.Visible = True
        Me.cButton1.Text = sButton1 : Me.cButton2.Text = sButton2
        ' Tagging each custom button with this page lets the host pass it as sender to
        ' cmdCloseTab_Click.
        Me.cButton1.Tag = Me
        Me.cButton2.Tag = Me
        Me.cButton1.Visible = True : Me.cButton2.Visible = True
        Me.cButton1.Alignment = ToolStripItemAlignment.Right
        Me.cButton2.Alignment = ToolStripItemAlignment.Right
        Me.EListView1.Masks = sMasks

        ' Only "*.*" is kept from the defaults; the hidden default buttons leave the list, so
        ' their state no longer feeds the mask.
        Me.cMaskButtons.Clear()
        Me.cMaskButtons.Add(Me.cWild)

        'Remove the Default Button and add new ones
        Me.cTxt.Visible = False : Me.cReg.Visible = False : Me.cIni.Visible = False
        ' Pieces are not trimmed, so "*.log, *.cfg" yields buttons with texts "*.log" and "
        ' *.cfg".
        Dim sSplits() As String = Split(sMasks, ",")
        For Each sspl As String In sSplits

            Dim cNewMaskButton As New ToolStripButton
            cNewMaskButton.Text = sspl
            cNewMaskButton.DisplayStyle = ToolStripItemDisplayStyle.Text
            cNewMaskButton.CheckOnClick = True
            AddHandler cNewMaskButton.Click, AddressOf Me.FileMaskButtonClicks
            Me.cMaskButtons.Add(cNewMaskButton)
            Me.tsEListView.Items.Add(cNewMaskButton)
        Next
        ' Set again now that the new buttons are in cMaskButtons, so UpdateMaskButtonStates can
        ' check them.
        Me.EListView1.Masks = sMasks

    End Sub
#End Region

#Region "Mask Button UpdateHandler"
    Private Sub UpdateMaskButtonStates(ByVal sMasks As String)
        Try
            ' Empty or whitespace-only masks leave all buttons unchanged.
            If sMasks Is Nothing OrElse sMasks.Trim = Nothing Then Exit Sub
            For Each b As ToolStripButton In Me.cMaskButtons
                ' A substring test: for "*.reg,*.ini,*.tx*" the buttons "*.reg", "*.ini" and
                ' "*.tx*" match, but "*.*" does not, so the wildcard starts unchecked and
                ' darkened.
                If sMasks.Contains(b.Text) Then
                    If b.Checked = False Then
                        b.Checked = True
                    End If
                    ' Checked buttons get the normal colour and unchecked ones are darkened every
                    ' time, also when a click has already changed the button's state.
                    b.BackColor = Color.FromKnownColor(KnownColor.Control)
                Else
                    If b.Checked = True Then
                        b.Checked = False
                    End If
                    b.BackColor = Color.FromKnownColor(KnownColor.ControlDark)
                End If
            Next

        Catch ex As Exception
            RaiseEvent ETPError("Error in: UpdateMaskButtonStates: " & ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "Mask Button Click event handler"
    ''' <summary>
    ''' Rebuilds the mask from the checked buttons; with only "*.reg" and "*.ini" checked the result
    ''' is "*.reg,*.ini", and with none checked it is "".
    ''' </summary>
    Private Sub FileMaskButtonClicks(ByVal sender As Object, ByVal e As System.EventArgs) Handles cReg.Click, cIni.Click, cTxt.Click, cWild.Click
        Try
            Dim sMasks As String = ""
            Dim bFirst As Boolean = True
            For Each b As ToolStripButton In Me.cMaskButtons
                If b.Checked Then
                    If bFirst Then
                        bFirst = False
                    Else
                        sMasks &= ","
                    End If
                    sMasks &= b.Text
                Else
                End If

            Next
            Me.EListView1.Masks = sMasks
        Catch ex As Exception
            RaiseEvent ETPError("Error in: FileMaskButtonClicks: " & ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "CreateControlButtonClick"
    Private Sub cButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cButton1.Click, cButton2.Click
        RaiseEvent ETPButtonClicked(sender, e)
    End Sub
#End Region

#Region "close TabClick Hanler"
    ''' <summary>
    ''' Shared so the host can attach it to any close button; sender must be a ToolStripButton whose
    ''' Tag is an ExplorerTabPage.
    ''' </summary>
    Public Shared Sub cmdCloseTab_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            Dim bSender As ToolStripButton = CType(sender, ToolStripButton)
            Dim ExpTP As ExplorerTabPage = CType(bSender.Tag, ExplorerTabPage)
            sColl.Remove(ExpTP)
            Dim etPage As TabPage = ExpTP.mExplorerTabPage

            If TypeOf etPage.Tag Is SettingsBase Then
                Debug.Print("Is settingsbase")

            Else
                ' With no Tag both the TabPage and this control are disposed; any other
                ' non-SettingsBase Tag disposes only the TabPage.
                If etPage.Tag Is Nothing Then
                    Debug.Print("nothing")
                    etPage.Dispose()
                    ExpTP.Dispose()
                    Exit Sub
                Else
                    Debug.Print("Not settingsbase")
                    etPage.Dispose()
                    Exit Sub
                End If

            End If

            'dispose of related
            Dim pSetting As SettingsBase = CType(etPage.Tag, SettingsBase)

            Dim i As Integer
            For i = 1 To SettingsBase.SetCol.Count

                Dim pSet As SettingsBase = CType(SettingsBase.SetCol.Item(i), SettingsBase)
                If pSet.Name = pSetting.Name Then
                    SettingsBase.SetCol.Remove(i)
                    Exit For
                End If

            Next

            pSetting = Nothing
            etPage.Dispose()


        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Tests"
    Public Sub test()

    End Sub
#End Region

#Region "Component Handlers"
    Private Sub EListView1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EListView1.Load

    End Sub

    Private Sub tsEListView_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsEListView.ItemClicked

    End Sub

    Private Sub eTView_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eTView.Load

    End Sub
#End Region


End Class
