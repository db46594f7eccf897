Imports System.IO
Imports Nini.Config


Module INIAccess

#Region "EventHandlers"
    ''' <summary>
    ''' INIError carries a prefixed message plus the exception and is raised from the catch blocks
    ''' of INIRead, test and NiniWrite; INIAlert carries only a message and is raised by NiniWrite
    ''' for rejected input, failed read-back checks and exceptions.
    ''' </summary>
    Public Event INIError(ByVal sMsg As String, ByRef ex As Exception)
    Public Event INIAlert(ByVal sMsg As String)
#End Region

#Region "Native (windows) functions for INI read/write"

    Private Declare Auto Function WritePrivateProfileString _
    Lib "kernel32" Alias "WritePrivateProfileStringW" _
    (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpApplicationName As String, _
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpKeyName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpString As String, _
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Declared Unicode so the preallocated buffer string is handed to the wide API, which fills it
    ''' and returns the number of characters copied, not counting the terminating null.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" _
        Alias "GetPrivateProfileStringW" _
    (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpApplicationName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpKeyName As String, _
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpDefault As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpReturnedString As String, _
    ByVal nSize As Int32, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpFileName As String) As Int32

#End Region

#Region "Exposed Functions"

    Public Function INIRead(ByVal INIPath As String, _
                             ByVal SectionName As String, _
                             ByVal KeyName As String, _
                             ByVal DefaultValue As String) As String

        Try
            Dim k As Int32
            Dim s As String

            ' A 1024-character buffer, so the API copies at most 1023 characters of a value and
            ' truncates anything longer.
            s = Space(1024)
            k = GetPrivateProfileString _
            (SectionName, KeyName, DefaultValue, _
            s, s.Length, INIPath)

            ' Only the first k characters were written, so Substring drops the remaining spaces; a
            ' value of "abc" gives k = 3 and returns "abc". If an exception is caught, no result
            ' is assigned and the function returns Nothing.
            If k > 0 Then
                INIRead = s.Substring(0, k)
            Else
                INIRead = ""
            End If
        Catch ex As Exception
            RaiseEvent INIError("Error in: INIRead: " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "NiNI stuff"

    Public Sub test()

        Try
            Dim dbSource As New IniConfigSource("G:\Documents and Settings\SampleUser\My Documents\SmarTerm\Sessions\Panels.ini")
            ' Configs returns Nothing for a missing section, so the section is added before Set
            ' writes to it.
            If dbSource.Configs("Key") Is Nothing Then
                dbSource.Configs.Add("Key")
            End If
            dbSource.Configs("Key").Set("Panels", "niniowns")
            dbSource.Save()
        Catch ex As Exception
            RaiseEvent INIError("Error in: test: " & ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "Private functions"

    ''' <summary>
    ''' The shorter overloads pass vbNullString (Nothing). With a null key, the API returns every
    ''' key name in the section; with a null section, it returns every section name. The names are
    ''' separated by null characters, and the Substring above keeps those separators.
    ''' </summary>
    Public Function INIRead(ByVal INIPath As String, _
                             ByVal SectionName As String, _
                             ByVal KeyName As String) As String

        INIRead = INIRead(INIPath, SectionName, KeyName, "")

    End Function

    Public Function INIRead(ByVal INIPath As String, _
                             ByVal SectionName As String) As String

        INIRead = INIRead(INIPath, SectionName, vbNullString, "")

    End Function

    Public Function INIRead(ByVal INIPath As String) As String

        INIRead = INIRead(INIPath, vbNullString, vbNullString, "")

    End Function


    Public Sub INIWrite(ByVal INIPath As String, _
                        ByVal SectionName As String, _
                        ByVal KeyName As String, _
                        ByVal TheValue As String)

        ' The API's return value is not examined, so this sub reports nothing about the outcome;
        ' NiniWrite is the path that reads the value back.
        WritePrivateProfileString(SectionName, KeyName, _
                                  TheValue, INIPath)

    End Sub

    Public Sub INIDelete(ByVal INIPath As String, _
                        ByVal SectionName As String, _
                        ByVal KeyName As String)

        ' Passing Nothing as the value makes the API delete the key.
        WritePrivateProfileString(SectionName, KeyName, _
                                  vbNullString, INIPath)

    End Sub

    Public Sub INIDelete(ByVal INIPath As String, _
                    ByVal SectionName As String)

        Dim lpKeyName, lpString As String
        lpKeyName = vbNullString
        lpString = vbNullString

        ' Both variables are Nothing, so the key name is null and the API deletes the whole
        ' section.
        WritePrivateProfileString(SectionName, lpKeyName, _
                                  lpString, INIPath)


    End Sub

#End Region

#Region "NINI Write Funcitons"
    ''' <summary>
    ''' Returns True only if the file already exists, all three arguments are non-empty, and the
    ''' saved value reads back the same through both Nini and the native API. Any other path returns
    ''' False.
    ''' </summary>
    Public Function NiniWrite(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sVal As String) As Boolean

        Try
            If Not File.Exists(sFile) Then Return False
            ' In VB, comparing a string with vbNullString also matches "", so empty strings are
            ' rejected as well as Nothing.
            If sSection = vbNullString Or sKey = vbNullString Or sVal = vbNullString Then
                RaiseEvent INIAlert("Call to NiniWrite with nullstring: " & sSection & "|" & sKey & "|" & sVal)
                Return False
            End If
            Dim dbSource As New IniConfigSource(sFile)

            If dbSource.Configs(sSection.Trim) Is Nothing Then
                dbSource.Configs.Add(sSection.Trim)
            End If
            dbSource.Configs(sSection.Trim).Set(sKey.Trim, sVal.Trim)

            ' Saving before the checks is needed because the second check reads the file from
            ' disk, not from the Nini object.
            dbSource.Save()

            ' First check: reads the value back from the in-memory Nini configuration.
            If dbSource.Configs(sSection.Trim).Get(sKey.Trim).Trim <> sVal.Trim Then
                RaiseEvent INIAlert("NINI check: failed to write value: " & sVal & " to item: " & sKey)
                Return False
            End If

            ' Second check: an independent read through GetPrivateProfileString, with Nothing as
            ' the default, so a missing key comes back as "" and fails the comparison.
            If INIRead(sFile, sSection.Trim, sKey.Trim, vbNullString).Trim <> sVal.Trim Then
                RaiseEvent INIAlert("INI read check: failed to write value: " & sVal & " to item: " & sKey)
                Return False
            End If

            Return True
        Catch ex As Exception
            ' After both events are raised, the function falls through without assigning a result
            ' and returns False.
            RaiseEvent INIError("Error in: NiniWrite: " & ex.Message, ex)
            RaiseEvent INIAlert("Error in NiniWrite: " & ex.Message)
        End Try
    End Function

#End Region

End Module
