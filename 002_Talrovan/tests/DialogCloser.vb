''' <summary>
''' Closes the modal dialogs that the code under test opens on this thread, a tenth of a second after
''' they show, and keeps what each message box said. A dialog with a button named Answer is answered
''' with it, any other is closed. Mono's message box draws its text from the field msgbox_text.
''' </summary>
Public Class DialogCloser
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly sAnswer As String
    Private ReadOnly tmrClose As New Timer With {.Interval = 100}

    Public Sub New(Optional ByVal sAnswer As String = "")
        Me.sAnswer = sAnswer
        AddHandler tmrClose.Tick, AddressOf CloseDialogs
        tmrClose.Start()
    End Sub

    Private Sub CloseDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If f.Modal AndAlso f.Visible Then
                Dim fiText = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Texts.Add(If(fiText Is Nothing, f.Text, CStr(fiText.GetValue(f))))
                Dim btn = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = sAnswer)
                If btn Is Nothing Then f.Close() Else btn.PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmrClose.Dispose()
    End Sub

End Class
