Module OTConstants

    ''' <summary>
    ''' Both folder names begin with a backslash, so they can be appended directly to a directory
    ''' path.
    ''' </summary>
    Public Dupes As String = "\Dupes"
    Public Unzipped As String = "\Unzipped"
    Public MaxViewFileSize As Long = 1000000

End Module
