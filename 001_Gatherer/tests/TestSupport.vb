Imports Microsoft.Win32

''' <summary>
''' A fresh folder for each test, made this machine's common documents and desktop folders through the
''' shell32 stand-in's settings; registry values the tests set and settings
''' bases they register in SetCol are removed again by Dispose.
''' </summary>
Public Class Scratch
    Implements IDisposable

    Public Const SettingsKey As String = "Software\BasicScript Program Settings"
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "gatherer tëst " & Guid.NewGuid.ToString("N"))
    Private ReadOnly setValues As New List(Of Tuple(Of RegistryKey, String, String))
    Private ReadOnly hadKey As New Dictionary(Of RegistryKey, Boolean)
    Private ReadOnly setColCount As Integer = SettingsBase.SetCol.Count

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("OLMON_COMMON_DOCUMENTS", Folder)
        Environment.SetEnvironmentVariable("OLMON_COMMON_DESKTOP", Folder & "/Desktop")
    End Sub

    ''' <summary>Writes a text file under Folder (the path uses "\" as the code's own paths do).</summary>
    Public Function WriteFile(ByVal relPath As String, ByVal text As String) As String
        Dim full As String = Folder & "\" & relPath
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(full.Replace("\", "/")))
        IO.File.WriteAllText(full, text)
        Return full
    End Function

    ''' <summary>Sets a string value under Software\BasicScript Program Settings\subKey of hive.</summary>
    Public Sub SetRegValue(ByVal hive As RegistryKey, ByVal subKey As String, ByVal name As String, ByVal value As String)
        If Not hadKey.ContainsKey(hive) Then hadKey(hive) = hive.OpenSubKey(SettingsKey) IsNot Nothing
        Using k As RegistryKey = hive.CreateSubKey(SettingsKey & "\" & subKey)
            k.SetValue(name, value)
        End Using
        setValues.Add(Tuple.Create(hive, subKey, name))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each v In setValues
            If hadKey(v.Item1) Then
                Using k As RegistryKey = v.Item1.OpenSubKey(SettingsKey & "\" & v.Item2, True)
                    If k IsNot Nothing Then k.DeleteValue(v.Item3, False)
                End Using
            Else
                v.Item1.DeleteSubKeyTree(SettingsKey, False)
            End If
        Next
        Do While SettingsBase.SetCol.Count > setColCount
            SettingsBase.SetCol.Remove(SettingsBase.SetCol.Count)
        Loop
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
