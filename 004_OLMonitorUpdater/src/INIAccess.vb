Imports System.Runtime.InteropServices
''' <summary>
''' Reads, writes and deletes keys and sections in INI files through the Win32 profile functions and
''' the Nini library. The INIRead overloads all feed the four-argument version, passing Nothing for
''' an omitted section or key and an empty default. INIWrite and INIDelete call
''' WritePrivateProfileString directly and report no result. NiniWrite saves through Nini, then
''' re-reads the value both from the Nini object and from disk through INIRead, so the Nini and
''' Win32 paths must agree on the file's contents. Failures are reported through the INIError and
''' INIAlert events instead of exceptions.
''' </summary>
Module INIAccess

    Private Declare Auto Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpApplicationName _
            As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpString As String, _
            <MarshalAs(UnmanagedType.LPWStr)> ByVal lpFileName As String) As Integer

    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpApplicationName _
            As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpDefault As String, _
            <MarshalAs(UnmanagedType.LPWStr)> ByVal lpReturnedString As String, ByVal nSize As Integer, _
            <MarshalAs(UnmanagedType.LPWStr)> ByVal lpFileName As String) As Integer

    Public Event INIError(ByVal sMsg As String, ByRef ex As Exception)
    Public Event INIAlert(ByVal sMsg As String)

    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, _
        ByVal KeyName As String, ByVal DefaultValue As String) As String
        Try
            Dim s As String
            Dim lngSize As Integer
            ' The API copies at most this many characters minus the terminator, so longer values
            ' come back truncated.
            Dim MyBuffer As String = Space(1024)
            ' The API returns the number of characters copied. A missing key with an empty default
            ' gives 0 and therefore an empty string. On an exception the function raises INIError
            ' and returns Nothing.
            lngSize = GetPrivateProfileString(SectionName, KeyName, DefaultValue, _
                 MyBuffer, MyBuffer.Length, INIPath)
            If lngSize > 0 Then
                s = MyBuffer.Substring(0, lngSize)
            Else
                s = ""
            End If
            Return s
        Catch ex As Exception
            RaiseEvent INIError("Error in: INIRead: " & ex.Message, ex)
        End Try
    End Function

    Public Sub test()
        Try
            Dim sourceIni As Nini.Config.IniConfigSource
            sourceIni = New Nini.Config.IniConfigSource("G:\Documents and Settings\SampleUser\My Documents\SmarTerm\Sessions\Panels.ini")
            If sourceIni.Configs("Key") Is Nothing Then
                sourceIni.Configs.Add("Key")
            End If
            sourceIni.Configs("Key").Set("Panels", "niniowns")
            sourceIni.Save()
        Catch ex As Exception
            RaiseEvent INIError("Error in: test: " & ex.Message, ex)
        End Try

    End Sub

    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, _
    ByVal KeyName As String) As String
        INIRead = INIRead(INIPath, SectionName, KeyName, "")
    End Function

    ''' <summary>
    ''' With KeyName Nothing, the API returns every key name in the section, separated by null
    ''' characters.
    ''' </summary>
    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String) As String
        INIRead = INIRead(INIPath, SectionName, Nothing, "")
    End Function

    ''' <summary>
    ''' With SectionName Nothing, the API returns every section name, separated by null characters.
    ''' </summary>
    Public Function INIRead(ByVal INIPath As String) As String
        INIRead = INIRead(INIPath, Nothing, Nothing, "")
    End Function

    Public Sub INIWrite(ByVal INIPath As String, ByVal SectionName As String, _
        ByVal KeyName As String, ByVal TheValue As String)
        WritePrivateProfileString(SectionName, KeyName, _
          TheValue, INIPath)

    End Sub

    Public Sub INIDelete(ByVal INIPath As String, ByVal SectionName As String, _
    ByVal KeyName As String)
        Dim Zilch As String = Nothing
        ' A null value string makes the API delete the key.
        WritePrivateProfileString(SectionName, KeyName, _
          Zilch, INIPath)
    End Sub

    Public Sub INIDelete(ByVal INIPath As String, ByVal SectionName As String)
        Dim Zilch As String = Nothing
        ' A null key name makes the API delete the whole section.
        WritePrivateProfileString(SectionName, Zilch, _
          Zilch, INIPath)
    End Sub

    Public Function NiniWrite(ByVal sFile As String, ByVal sSection As String, _
                          ByVal sKey As String, ByVal sVal As String) As Boolean
        Try
            If Not IO.File.Exists(sFile) Then Return False
            ' In Visual Basic an empty string also equals Nothing, so an empty section, key or
            ' value is rejected here as well.
            If sSection = Nothing Or sKey = Nothing Or sVal = Nothing Then
                RaiseEvent INIAlert("Call to NiniWrite with nullstring: " & sSection & "|" & sKey & "|" & sVal)
                Return False
            End If
            Dim sourceIni As Nini.Config.IniConfigSource
            sourceIni = New Nini.Config.IniConfigSource(sFile)
            If sourceIni.Configs(sSection.Trim) Is Nothing Then
                sourceIni.Configs.Add(sSection.Trim)
            End If
            sourceIni.Configs(sSection.Trim).Set(sKey.Trim, sVal.Trim)
            sourceIni.Save()

            'check on saved value
            If Not sourceIni.Configs(sSection.Trim).Get(sKey.Trim).Trim = sVal.Trim Then
                RaiseEvent INIAlert("NINI check: failed to write value: " & sVal & " to item: " & sKey)
                Return False
            End If
            If Not INIRead(sFile, sSection.Trim, sKey.Trim, Nothing).Trim = sVal.Trim Then
                RaiseEvent INIAlert("INI read check: failed to write value: " & sVal & " to item: " & sKey)
                Return False
            End If
            Return True
        Catch ex As Exception
            RaiseEvent INIError("Error in: NiniWrite: " & ex.Message, ex)
            RaiseEvent INIAlert("Error in NiniWrite: " & ex.Message)
        End Try
    End Function

End Module
