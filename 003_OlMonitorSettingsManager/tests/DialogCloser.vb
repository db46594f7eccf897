Imports System.Reflection

''' <summary>
''' Test helper: a background thread that answers the modal dialogs the program opens while a test
''' drives it. Each message box's caption and text is recorded and its OK or Yes button clicked; the
''' open-file dialog gets FileToOpen typed in and Open clicked.
''' </summary>
Public Class DialogCloser
    Implements IDisposable

    Public ReadOnly Seen As New List(Of String)
    Public FileToOpen As String
    Private bRun As Boolean = True
    Private ReadOnly t As New Threading.Thread(AddressOf Watch)

    Public Sub New()
        t.IsBackground = True
        t.Start()
    End Sub

    Public ReadOnly Property All As String
        Get
            SyncLock Seen
                Return String.Join(vbLf, Seen)
            End SyncLock
        End Get
    End Property

    Private Sub Watch()
        Dim handled As New List(Of Form)
        While bRun
            Threading.Thread.Sleep(150)
            Dim forms() As Form
            Try
                forms = Application.OpenForms.Cast(Of Form).OrderBy(Function(x) If(x.GetType.Name = "MessageBoxForm", 0, 1)).ToArray
            Catch ex As InvalidOperationException
                Continue While
            End Try
            handled.RemoveAll(Function(x) x.IsDisposed OrElse Not x.Visible)
            For Each f As Form In forms
                If handled.Contains(f) OrElse Not f.Visible Then Continue For
                Try
                    If f.GetType.Name = "MessageBoxForm" Then
                        Dim sText As String = CStr(f.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f))
                        SyncLock Seen
                            Seen.Add(f.Text & ": " & sText)
                        End SyncLock
                        handled.Add(f)
                        f.BeginInvoke(New MethodInvoker(Sub() f.Controls.OfType(Of Button).First(Function(b) b.Text = "OK" OrElse b.Text = "Yes" OrElse b.Text = "&Yes").PerformClick()))
                    ElseIf f.Text = "Select a file" AndAlso FileToOpen IsNot Nothing Then
                        ' The file name box is the upper of the dialog's two plain combo boxes.
                        Dim sFile As String = FileToOpen
                        FileToOpen = Nothing
                        f.BeginInvoke(New MethodInvoker(Sub()
                                                            f.Controls.OfType(Of ComboBox).Where(Function(c) c.GetType Is GetType(ComboBox)).OrderBy(Function(c) c.Top).First.Text = sFile
                                                            f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                                                        End Sub))
                    End If
                Catch ex As Exception
                End Try
            Next
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        bRun = False
        t.Join()
    End Sub
End Class
