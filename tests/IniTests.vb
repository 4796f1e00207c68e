''' <summary>
''' Checks ReadIniValue against temporary INI files. Section and key names match whatever their
''' case, and the spaces around key and value are dropped. A key found only in another section, or a
''' missing file, yields the default.
''' </summary>
Public Class IniTests

    <Fact>
    Public Sub ReadsTheValueOfAKeyInItsSection()
        Dim file As String = Path.GetTempFileName
        IO.File.WriteAllText(file, "[Other]" & vbLf & "Database=other.mdb" & vbLf & "[vertical]" & vbLf & " DATABASE = C:\Data\vertical.mdb " & vbLf)

        Assert.Equal("C:\Data\vertical.mdb", ConnectionStringFactory.ReadIniValue(file, "Vertical", "Database", "none"))
    End Sub

    <Fact>
    Public Sub AKeyOfAnotherSectionOrAMissingFileGivesTheDefault()
        Dim file As String = Path.GetTempFileName
        IO.File.WriteAllText(file, "[Other]" & vbLf & "mkw32=Test" & vbLf & "[Vertical]" & vbLf & "Database=x.mdb" & vbLf)

        Assert.Equal("none", ConnectionStringFactory.ReadIniValue(file, "Vertical", "mkw32", "none"))
        Assert.Equal("none", ConnectionStringFactory.ReadIniValue(file & ".missing", "Vertical", "Database", "none"))
    End Sub

End Class
