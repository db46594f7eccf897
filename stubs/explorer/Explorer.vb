' Stand-in for Windows Explorer, which cannot be had here: the Settings Manager's file link starts
' "explorer.exe" (the script beside this file) with a folder. It shows a window, titled with that
' folder, listing what the folder holds: its subfolders, then its files.
Module Explorer
    Sub Main(args As String())
        Dim sFolder As String = String.Join(" ", args)
        Dim lbEntries As New ListBox With {.Dock = DockStyle.Fill}
        For Each sEntry As String In IO.Directory.GetDirectories(sFolder).Concat(IO.Directory.GetFiles(sFolder))
            lbEntries.Items.Add(IO.Path.GetFileName(sEntry))
        Next
        Dim fFolder As New Form With {.Text = sFolder}
        fFolder.Controls.Add(lbEntries)
        Application.Run(fFolder)
    End Sub
End Module
