''' <summary>
''' Routes the program's unhandled exceptions to HandledExceptionManager; every window calls
''' AddHandler as it is set up, and only the first call hooks the events.
''' </summary>
Public Class ExceptionHandler

    Private Shared blnHooked As Boolean = False

    Public Shared Sub [AddHandler](ByVal blnConsoleApp As Boolean)
        If blnHooked Then Exit Sub
        blnHooked = True
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
        ' A console program has no message loop, so only windows hook the thread exceptions.
        If Not blnConsoleApp Then AddHandler Application.ThreadException, AddressOf ThreadExceptionHandler
    End Sub

    Private Shared Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        ShowException(CType(args.ExceptionObject, Exception))
    End Sub

    Private Shared Sub ThreadExceptionHandler(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
        ShowException(e.Exception)
    End Sub

    Private Shared Sub ShowException(ByVal ex As Exception)
        HandledExceptionManager.ShowDialog("Unhandled exception: " & ex.Message, "Unknown", "Notify")
    End Sub

End Class
