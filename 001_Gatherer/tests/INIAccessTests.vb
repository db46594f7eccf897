''' <summary>
''' Exercises the INI helpers on a scratch file. INIWrite, INIRead and INIDelete are tested on
''' values, key lists and section lists. NiniWrite returns whether its write held and raises
''' INIAlert for bad input or a failed read-back.
''' </summary>
Public Class INIAccessTests

    <Fact>
    Public Sub ReadsWritesAndDeletesThroughTheWindowsCalls()
        Using s As New Scratch
            ' The accented and symbol characters in the path and names check that text passes
            ' through the calls unchanged.
            Dim ini As String = s.Folder & "\Sëttings ☃.ini"
            ' Like Windows: leading blanks of a value are not written, and reading trims the value.
            INIAccess.INIWrite(ini, "Lab Ünit", "Nämé", "  Grüße ☃ ")
            INIAccess.INIWrite(ini, "Lab Ünit", "Port", "80")
            INIAccess.INIWrite(ini, "Other", "Key", "1")
            ' Section and key match without regard to case, so this overwrites Port in the
            ' existing section, and the file keeps the first spelling of both names.
            INIAccess.INIWrite(ini, "lab ünit", "PORT", "81")
            Assert.Equal("[Lab Ünit]|Nämé=Grüße ☃ |Port=81|[Other]|Key=1|", IO.File.ReadAllText(ini).Replace(vbCrLf, "|"))

            Assert.Equal("Grüße ☃", INIAccess.INIRead(ini, "LAB ÜNIT", "nämé"))
            Assert.Equal("", INIAccess.INIRead(ini, "Lab Ünit", "Missing"))
            Assert.Equal("dëfault", INIAccess.INIRead(ini, "Lab Ünit", "Missing", "dëfault"))
            ' With no key, INIRead lists the section's keys, each ending in a null character; with
            ' no section either, it lists the sections the same way.
            Assert.Equal("Nämé" & vbNullChar & "Port" & vbNullChar, INIAccess.INIRead(ini, "Lab Ünit"))
            Assert.Equal("Lab Ünit" & vbNullChar & "Other" & vbNullChar, INIAccess.INIRead(ini))

            INIAccess.INIDelete(ini, "Lab Ünit", "Nämé")
            Assert.Equal("Port" & vbNullChar, INIAccess.INIRead(ini, "Lab Ünit"))
            ' With no key, the delete removes the whole section, header and values.
            INIAccess.INIDelete(ini, "Lab Ünit")
            Assert.Equal("Other" & vbNullChar, INIAccess.INIRead(ini))
            Assert.Equal("[Other]|Key=1|", IO.File.ReadAllText(ini).Replace(vbCrLf, "|"))
        End Using
    End Sub

    <Fact>
    Public Sub NiniWriteChecksItsWriteTwiceAndRefusesEmptyInput()
        Dim alerts As New List(Of String)
        Dim onAlert As INIAccess.INIAlertEventHandler = Sub(m) alerts.Add(m)
        AddHandler INIAccess.INIAlert, onAlert
        Try
            Using s As New Scratch
                ' A missing file gives False without any alert, as the empty alert list checked
                ' later shows.
                Assert.False(INIAccess.NiniWrite(s.Folder & "\none.ini", "S", "K", "V"))
                Dim ini As String = s.WriteFile("nini.ini", "[Options]" & vbCrLf & "Interval=5" & vbCrLf)
                Assert.True(INIAccess.NiniWrite(ini, "Options", "Interval", " 30 "))
                Assert.True(INIAccess.NiniWrite(ini, "Nëw", "Kéy", "välue"))
                ' Blanks around section and key are trimmed, so Port is added to Options rather
                ' than to a new section.
                Assert.True(INIAccess.NiniWrite(ini, " Options ", " Port ", "80"))
                Assert.Equal("80", INIAccess.INIRead(ini, "Options", "Port"))
                Assert.Equal("30", INIAccess.INIRead(ini, "Options", "Interval"))
                Assert.Equal("välue", INIAccess.INIRead(ini, "Nëw", "Kéy"))
                Assert.Empty(alerts)

                Assert.False(INIAccess.NiniWrite(ini, "", "K", "V"))
                Assert.False(INIAccess.NiniWrite(ini, "S", Nothing, "V"))
                Assert.False(INIAccess.NiniWrite(ini, "S", "K", ""))
                ' Each refused call raised one alert; the third, for the empty value, sits at
                ' index 2.
                Assert.Equal(3, alerts.Count)
                Assert.StartsWith("Call to NiniWrite with nullstring", alerts(2))

                ' Windows drops the quotes around a value it reads, so the second check sees a different value.
                Assert.False(INIAccess.NiniWrite(ini, "Options", "Quoted", """x"""))
                Assert.StartsWith("INI read check: failed", alerts(3))
            End Using
        Finally
            ' INIAlert is shared, so the handler is removed even when an assert fails, keeping
            ' other tests' alerts out of this list.
            RemoveHandler INIAccess.INIAlert, onAlert
        End Try
    End Sub
End Class
