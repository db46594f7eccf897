''' <summary>
''' Tells the user about a handled error: what happened, how the user is affected and what to do.
''' </summary>
Public Class HandledExceptionManager

    Public Shared Function ShowDialog(ByVal strWhatHappened As String, ByVal strHowUserAffected As String, ByVal strWhatUserCanDo As String) As DialogResult
        Return MessageBox.Show("What happened:" & vbNewLine & strWhatHappened & vbNewLine & vbNewLine & _
            "How this will affect you:" & vbNewLine & strHowUserAffected & vbNewLine & vbNewLine & _
            "What you can do about it:" & vbNewLine & strWhatUserCanDo, Application.ProductName, _
            MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Function

End Class
