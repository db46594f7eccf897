''' <summary>
''' Checks that errors reach the user as one dialog in three labelled parts. The first test calls
''' HandledExceptionManager.ShowDialog directly and compares its whole text; the second installs the
''' global handler with AddHandler(False), throws from a form's Paint handler and pumps messages for
''' up to ten seconds until a DialogCloser has recorded the dialog.
''' </summary>
Public Class ExceptionTests

    <Fact>
    Public Sub ShowDialogTellsWhatHappenedHowAndWhatToDo()
        Using closer As New DialogCloser()
            HandledExceptionManager.ShowDialog("Disk full", "Unknown", "Notifiy")
            Assert.Equal({"What happened:" & vbNewLine & "Disk full" & vbNewLine & vbNewLine &
                "How this will affect you:" & vbNewLine & "Unknown" & vbNewLine & vbNewLine &
                "What you can do about it:" & vbNewLine & "Notifiy"}, closer.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub UnhandledExceptionInAWindowReachesTheDialog()
        ExceptionHandler.AddHandler(False)
        Using closer As New DialogCloser(), frm As New Form
            Dim bThrown As Boolean = False
            AddHandler frm.Paint, Sub()
                                      ' Only the first Paint throws, so later repaints cannot
                                      ' raise further dialogs and Assert.Single can hold.
                                      If bThrown Then Exit Sub
                                      bThrown = True
                                      Throw New InvalidOperationException("boom")
                                  End Sub
            frm.Show()
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Do Until closer.Texts.Count > 0 OrElse sw.ElapsedMilliseconds > 10000
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            frm.Close()
            Assert.True(bThrown)
            Assert.Single(closer.Texts)
            Assert.StartsWith("What happened:" & vbNewLine & "Unhandled exception: boom", closer.Texts(0))
        End Using
    End Sub

End Class
