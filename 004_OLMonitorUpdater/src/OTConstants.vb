Friend Module OTConstants
#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' The leading backslash lets Efile append these names straight onto a root folder path.
    ''' </summary>
    Public Dupes As String = "\Dupes"
    Public Unzipped As String = "\Unzipped"
    Public MaxViewFileSize As Long = 1000000
#Enable Warning IDE1006 ' Naming Styles
End Module
