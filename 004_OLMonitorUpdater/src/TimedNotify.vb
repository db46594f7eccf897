Imports System.Threading
''' <summary>
''' Shows a message with two buttons and a one-second countdown, and records the answer in Response
''' rather than in the form's own DialogResult. Shared fields coordinate all instances: bDialogOpen
''' marks that a dialog is showing, and LastDialogMessage and LastDialogTime let the constructor
''' cancel a dialog that overlaps an open one or repeats the last message too soon. The constructor
''' decides whether the dialog runs, and Timer1_Tick counts Timeout down and applies DefaultResponse
''' at zero. Every exit path (OK, Cancel, timeout or closing) stops the timer and clears bDialogOpen
''' so later dialogs are not blocked.
''' </summary>
Public Class TimedNotify

    Public Shared LastDialogMessage As String
    ''' <summary>
    ''' FormClosing stores this as text and DateDiff parses it back in the constructor, so both
    ''' sides depend on the current culture's date format.
    ''' </summary>
    Public Shared LastDialogTime As String = "12/1/2000 00:00"
    Public Response As System.Windows.Forms.DialogResult
    Private Shared bDialogOpen As Boolean = False
    Public DefaultResponse As System.Windows.Forms.DialogResult
    Public Timeout As Long
    Public Event LogBox(ByVal sMsg As String)
    Private _OKButtonText As String
    Private _CancelButtonText As String

    Public Property OkButtonText As String
        Get
            Return _OKButtonText
        End Get
        Set(value As String)
            _OKButtonText = value
            cmdOK.Text = value
        End Set
    End Property

    Public Property CancelButtonText As String
        Get
            Return _CancelButtonText
        End Get
        Set(value As String)
            _CancelButtonText = value
            cmdCancel.Text = value
        End Set
    End Property

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles cmdOK.Click
        Try
            Me.Response = Windows.Forms.DialogResult.OK
            Timer1.Enabled = False
            bDialogOpen = False
            Me.Close()
        Catch ex As Exception
            RaiseEvent LogBox("Error in cmdOK_Click: " & ex.Message)
        End Try

    End Sub

    Public Sub New(ByVal lTimeout As Long, ByVal sMessage As String, _
                    Optional ByVal DefaultResult As System.Windows.Forms.DialogResult = Windows.Forms.DialogResult.OK)
        ' This call is required by the Windows Form Designer.
        Try
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.Timeout = lTimeout
            Me.lblMessage.Text = sMessage
            Me.DefaultResponse = DefaultResult

            ' Another dialog is still marked open, so this one answers Cancel. If the last close
            ' was more than TimedNotifyInterval seconds ago, the mark counts as stale and is
            ' cleared so that the next dialog can show.
            If bDialogOpen Then
                Me.Response = Windows.Forms.DialogResult.Cancel
                Timer1.Enabled = False

                If DateDiff("s", LastDialogTime, Now) > TimedNotifyInterval Then
                    bDialogOpen = False
                End If
                Me.Close()
            Else
                bDialogOpen = True
                Timer1.Interval = 1000
                Timer1.Enabled = True
            End If

            ' This check runs even after the branch above. The same message within
            ' TimedNotifyInterval seconds of the last close is also cancelled, and
            ' LastDialogMessage is updated either way.
            If sMessage = LastDialogMessage _
                AndAlso DateDiff("s", LastDialogTime, Now) < TimedNotifyInterval Then

                Me.Response = Windows.Forms.DialogResult.Cancel
                If Timer1.Enabled Then bDialogOpen = False  ' it marked itself open above
                Timer1.Enabled = False
                Me.Close()
            End If
            LastDialogMessage = sMessage
        Catch ex As Exception
            RaiseEvent LogBox("Error in New: " & ex.Message)
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles Timer1.Tick
        Try
            If Not Me.IsDisposed Then
                ' With Timeout 5 the label reads 4, 3, 2, 1, the form is raised at 2 and 1, and
                ' the fifth tick closes with DefaultResponse. A Timeout of zero or less closes on
                ' the first tick.
                Timeout -= 1
                If Timeout <= 0 Then
                    Me.Response = DefaultResponse
                    bDialogOpen = False
                    Timer1.Enabled = False
                    Me.Close()
                Else
                    lblTimeout.Text = Timeout
                    If Timeout <= 2 Then
                        Me.BringToFront()
                    End If
                End If
            Else
                Debug.Print("Timer active but form isdisposed")
                RaiseEvent LogBox("Timer active but form IsDisposed")
            End If
        Catch ex As Exception
            RaiseEvent LogBox("Error in Timer1_Tick: " & ex.Message)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles cmdCancel.Click
        Try
            Me.Response = Windows.Forms.DialogResult.Cancel
            Timer1.Enabled = False
            bDialogOpen = False
            Me.Close()
        Catch ex As Exception
            RaiseEvent LogBox("Error in cmdCancel_Click: " & ex.Message)
        End Try
    End Sub

    Private Sub TimedNotify_FormClosing(ByVal sender As Object, _
                                        ByVal e As System.Windows.Forms.FormClosingEventArgs) _
                                        Handles Me.FormClosing
        ' This runs for every close, including from the title bar, so the repeat and stale-flag
        ' checks measure time from when the last dialog closed.
        LastDialogTime = Now.ToString
        Timer1.Enabled = False
        bDialogOpen = False
    End Sub

    Private Sub TimedNotify_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.Load

    End Sub
End Class
