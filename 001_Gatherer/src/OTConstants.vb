Module OTConstants

    ''' <summary>
    ''' Appended to Efile.Root to build the default duplicate and unzip folders.
    ''' </summary>
    Public Dupes As String = "\Dupes"
    Public Unzipped As String = "\Unzipped"
    Public MaxViewFileSize As Long = 1000000
End Module
