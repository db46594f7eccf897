' Folder helpers that inspect NTFS access rules and list files matching several wildcard masks.
' When a shared helper fails, it raises the shared EFError event and returns False or Nothing. An
' instance method handles that event and shows the message through
' HandledExceptionManager.ShowDialog.
Imports System.IO
Imports System.Security.AccessControl

Public Class EFolder

#Region "Events"

    Public Shared Event EFError(ByVal sMsg As String, ByRef ex As System.Exception)

#End Region

#Region "Public-Shared Functions"

    Public Sub EFErrorHandler(sMsg As String, ByRef ex As System.Exception) Handles Me.EFError
        HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notifiy")
    End Sub

    Public Shared Function CanListSubFolders(ByVal sFolder As String) As Boolean
        Try
            Dim rDirInfo As DirectorySecurity = New DirectoryInfo(sFolder).GetAccessControl()
            ' Both explicit and inherited rules are read, with identities translated to NTAccount
            ' names so they can be compared as text with "Everyone".
            Dim rules As AuthorizationRuleCollection = rDirInfo.GetAccessRules(True, True, System.Type.GetType("System.Security.Principal.NTAccount"))
            Dim rule As AccessRule
            Dim rRight As FileSystemAccessRule
            For Each rule In rules
                rRight = rule
                ' Only a Deny rule whose account is exactly "Everyone" and whose rights include
                ' ReadData yields False; any other rule, or an empty rule list, leads to True.
                If (rRight.AccessControlType = AccessControlType.Deny) And (rRight.IdentityReference.Value.ToString() = "Everyone") And ((rRight.FileSystemRights And FileSystemRights.ReadData) = FileSystemRights.ReadData) Then
                    ' if Everyone is denied access to read a directory, it's a given that the user cannot 
                    ' read subfolders. In other words if an "everyone group" cannot read, it is reasonable to
                    ' expect that everyone cannot.
                    Return False
                End If

            Next rule
            Return True
        Catch ex As Exception
            RaiseEvent EFError("Error in: CanListSubFolders: " & ex.Message, ex)
            Return False
        End Try

    End Function

    Public Shared Function GetFilesMultipleExtensions(ByVal sFolder As String, ByVal sMasks() As String) As String()
        Try
            ' Each mask is expanded with Directory.GetFiles, the lists are flattened and
            ' duplicates removed, so a file matching both "*.txt" and "a*" appears once, in
            ' first-match order.
            Return sMasks.SelectMany(Function(f) Directory.GetFiles(sFolder, f)).Distinct().ToArray()
        Catch ex As Exception
            RaiseEvent EFError("Error in: GetFilesMultipleExtensions: " & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function test() As String

        ' Builds one line per access rule on a fixed folder, giving control type, account and
        ' rights; the result starts with a line break, and exceptions here are not caught.
        Dim rDirInfo As DirectorySecurity = New DirectoryInfo("C:\documents and settings").GetAccessControl()
        Dim rules As AuthorizationRuleCollection = rDirInfo.GetAccessRules(True, True, System.Type.GetType("System.Security.Principal.NTAccount"))
        Dim rule As AccessRule
        Dim rRight As FileSystemAccessRule
        For Each rule In rules
            rRight = rule
            test = test & vbNewLine & " " & rRight.AccessControlType & " " & rRight.IdentityReference.Value.ToString() & " " & rRight.FileSystemRights.ToString
        Next rule
        Exit Function


    End Function

    Public Sub test2()

    End Sub

#End Region

End Class
