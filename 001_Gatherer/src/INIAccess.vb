Option Explicit On
Option Strict On
Imports Gatherer.SettingsBase
Imports Gatherer.SettingsFromINI
Imports System.IO
Imports Nini.Config
Imports Microsoft.Win32
Imports System.Runtime.InteropServices


Module INIAccess



    ''' <summary>
    ''' Win32 writer used by INIWrite and INIDelete: Nothing as the value deletes a key, Nothing as
    ''' the key deletes the whole section, and a missing file is created.
    ''' </summary>
    Private Declare Auto Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpApplicationName As String, _
        <MarshalAs(UnmanagedType.LPWStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Win32 reader: it fills a caller-allocated string and returns the count of characters copied,
    ''' excluding the terminating null.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpApplicationName As String, _
          <MarshalAs(UnmanagedType.LPWStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpDefault As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpReturnedString As String, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Raised when an INI access or miscellaneous error occurs
    ''' </summary>
    ''' <param name="sMsg">The message to be written to error log</param>
    ''' <param name="ex">The exception associated with the error</param>
    Public Event INIError(ByVal sMsg As String, ByRef ex As Exception)

    ''' <summary>
    ''' Raised when an INI access or miscellaneous non-error condition occurs that should be logged.
    ''' </summary>
    ''' <param name="sMsg">The message to be logged</param>
    Public Event INIAlert(ByVal sMsg As String)

    'Following code is from:
    '   http://support.microsoft.com/kb/306023
    '

    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        ' Returns DefaultValue when the key is missing; with a Nothing key or section the API
        ' returns the key or section names instead, each ended by a null character.
        Dim nBufferSize As Integer
        Dim nCharsCopied As Integer
        Dim ResString As String

        ' Initialize return value
        INIRead = ""

        ' Size return buffer
        nBufferSize = 1024
        ' 1024 spaces leave room for 1023 characters plus the terminator, so longer values come
        ' back cut; a count of zero leaves the empty result.
        ResString = Space$(nBufferSize)

        ' Read a section
        nCharsCopied = GetPrivateProfileString(SectionName, KeyName, DefaultValue, ResString, ResString.Length, INIPath)

        ' Return resulting string
        If nCharsCopied > 0 Then INIRead = ResString.Substring(0, nCharsCopied)

    End Function

    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String) As String

        Return INIRead(INIPath, SectionName, KeyName, "")

    End Function

    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String) As String

        ' Nothing as key lists every key name in the section.
        Return INIRead(INIPath, SectionName, Nothing, "")

    End Function

    Public Function INIRead(ByVal INIPath As String) As String

        ' Nothing as section lists every section name in the file.
        Return INIRead(INIPath, Nothing, Nothing, "")

    End Function

    ''' <summary>
    ''' Writes to the ini using Win API calls
    ''' </summary>
    ''' <param name="INIPath">Path to the ini to write to</param>
    ''' <param name="SectionName">Section name of the thing we want ro write, for example: [Sessions]</param>
    ''' <param name="KeyName">The name of the item to be written, for example MyKey = </param>
    ''' <param name="TheValue">The value to be written to the ini</param>
    Public Sub INIWrite(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal TheValue As String)

        ' The API result is discarded, so callers get no success flag; NiniWrite is the verified
        ' path.
        WritePrivateProfileString(SectionName, KeyName, TheValue, INIPath)

    End Sub

    Public Sub INIDelete(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String)

        WritePrivateProfileString(SectionName, KeyName, Nothing, INIPath)

    End Sub

    Public Sub INIDelete(ByVal INIPath As String, ByVal SectionName As String)

        ' A Nothing key removes the section header and all its keys.
        WritePrivateProfileString(SectionName, Nothing, Nothing, INIPath)

    End Sub

    ''' <summary>
    ''' Uses Nini to write the item
    ''' </summary>
    ''' <param name="sFile">Path to the ini to write to</param>
    ''' <param name="sSection">Section name of the thing we want ro write, for example: [Sessions]</param>
    ''' <param name="sKey">The name of the item to be written, for example MyKey = </param>
    ''' <param name="sVal">Value to be written to the ini</param>
    Public Function NiniWrite(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sVal As String) As Boolean
        ' Writes through Nini, then confirms the value in Nini's model and again by rereading the
        ' saved file through the Win32 reader; it returns True only if both match after trimming.
        Try
            If Not File.Exists(sFile) Then Return False
            ' A string equal to Nothing also equals the empty string in Visual Basic, so sVal = ""
            ' raises the alert and returns False too.
            If sSection = Nothing Or sKey = Nothing Or sVal = Nothing Then
                RaiseEvent INIAlert("Call to NiniWrite with nullstring: " & sSection & "|" & sKey & "|" & sVal)
                Return False
            End If

            Dim iniSrc As IniConfigSource = New IniConfigSource(sFile)
            ' Section, key and value are trimmed, so " 5 " is stored as "5"; the checks below
            ' compare trimmed text.
            If iniSrc.Configs(sSection.Trim) Is Nothing Then iniSrc.Configs.Add(sSection.Trim())
            iniSrc.Configs(sSection.Trim()).Set(sKey.Trim(), sVal.Trim())
            iniSrc.Save()
            If iniSrc.Configs(sSection.Trim()).Get(sKey.Trim()).Trim <> sVal.Trim Then
                RaiseEvent INIAlert("NINI check: failed to write value: " & sVal & " to item: " & sKey)
                Return False
            End If
            ' A Nothing default makes a missing key read back empty, which fails here because
            ' empty values were rejected above.
            If INIRead(sFile, sSection.Trim(), sKey.Trim(), Nothing).Trim <> sVal.Trim Then
                RaiseEvent INIAlert("INI read check: failed to write value: " & sVal & " to item: " & sKey)
                Return False
            End If
            Return True
        Catch ex As Exception
            ' Any exception, including Nini failing to parse the file, raises both events and
            ' returns False.
            RaiseEvent INIError("Error in: NiniWrite: " & ex.Message, ex)
            RaiseEvent INIAlert("Error in NiniWrite: " & ex.Message)
            Return False
        End Try

    End Function

    Public Sub test()
        Try

            ' Writes a fixed key into a fixed path; errors go only to debug output.
            Dim iniSrc As IniConfigSource = New IniConfigSource("G:\Documents and Settings\AppUser\My Documents\SmarTerm\Sessions\Panels.ini")
            If iniSrc.Configs("Key") Is Nothing Then iniSrc.Configs.Add("Key")
            iniSrc.Configs("Key").Set("Panels", "niniowns")
            iniSrc.Save()
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub

End Module
