Imports EldeRia

Public Class EasyIniDateiTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder per test instance, deleted with its contents in Dispose.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "EasyIniDateiTests_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub WritesReachTheFileAndAreReadBack_MemPropertyIsShared()
        Dim ini As String = Path.Combine(Folder, "form.ini")
        EasyIniDatei.WertSchreiben(ini, "Global", "PageWidth", "595")
        EasyIniDatei.WertSchreiben(ini, "Field1", "text", "Grüße = hallo")
        ' Rewriting a key replaces its line in place, so the file holds one PageWidth=612 line.
        ' Sections stay in first-written order with CRLF endings, and a value containing "=" is
        ' kept whole after the first "=".
        EasyIniDatei.WertSchreiben(ini, "Global", "PageWidth", "612")

        Assert.Equal("[Global]" & vbCrLf & "PageWidth=612" & vbCrLf & "[Field1]" & vbCrLf & "text=Grüße = hallo" & vbCrLf, File.ReadAllText(ini))
        Assert.Equal("612", EasyIniDatei.WertLesen(ini, "Global", "PageWidth"))
        Assert.Equal("Grüße = hallo", EasyIniDatei.WertLesen(ini, "Field1", "text"))

        ' MemProperty lookups ignore the case of section and key, and a key never set gives an
        ' empty string.
        EasyIniDatei.MemProperty("Forms", "LastID") = "A17"
        Assert.Equal("A17", EasyIniDatei.MemProperty("forms", "lastid"))
        Assert.Equal("", EasyIniDatei.MemProperty("Forms", "never set"))
    End Sub

    <Fact>
    Public Sub SectionsAndKeysIgnoreCase_MissingGivesTheDefault()
        Dim ini As String = Path.Combine(Folder, "unicode.ini")
        ' The UTF-16 file has a comment, a padded section name, spaces around "=" and a blank
        ' line, all of which reading must skip or trim.
        File.WriteAllText(ini, "; comment" & vbCrLf & "[ Global ]" & vbCrLf & "PageWidth = 595" & vbCrLf & vbCrLf & "[Next]" & vbCrLf & "a=1" & vbCrLf, Encoding.Unicode)

        Assert.Equal("595", EasyIniDatei.WertLesen(ini, "GLOBAL", "pagewidth", "0"))
        ' A missing key, a missing section and a missing file each return the given default "0".
        Assert.Equal("0", EasyIniDatei.WertLesen(ini, "Global", "PageHeight", "0"))
        Assert.Equal("0", EasyIniDatei.WertLesen(ini, "Missing", "PageWidth", "0"))
        Assert.Equal("0", EasyIniDatei.WertLesen(Path.Combine(Folder, "none.ini"), "Global", "PageWidth", "0"))

        ' Another instance writes the same key in other case: the key keeps its spelling, the file
        ' stays UTF-16, and an instance that read before sees the change.
        Dim reader As New INIDatei(ini)
        Assert.Equal("595", reader.WertLesen("Global", "PageWidth"))
        EasyIniDatei.WertSchreiben(ini, "global", "PAGEWIDTH", "Größe")
        Assert.Equal("Größe", reader.WertLesen("Global", "PageWidth"))
        Assert.Contains("PageWidth=Größe", File.ReadAllText(ini, Encoding.Unicode))
        Assert.Equal({"Global", "Next"}, reader.SectionList)
    End Sub

    <Fact>
    Public Sub SectionAndKeyDelete_Utf8File()
        Dim ini As String = Path.Combine(Folder, "utf8.ini")
        File.WriteAllText(ini, "[A]" & vbLf & "x=Ä" & vbLf & "y=2" & vbLf & "[B]" & vbLf & "z=3" & vbLf & "w = 4" & vbLf, New UTF8Encoding(False))
        Dim iniFile As New INIDatei(ini, False, False, Nothing)
        ' The section is given in lower case and the key in upper case, yet the UTF-8 value Ä is
        ' still found.
        Assert.Equal("Ä", iniFile.WertLesen("a", "X", "", 10240, Nothing, ""))

        iniFile.SektionLöschen("a")
        iniFile.SchlüsselLöschen("B", "z")
        Assert.Equal({"B"}, New INIDatei(ini).SectionList)
        Assert.Equal("gone", EasyIniDatei.WertLesen(ini, "A", "y", "gone"))
        ' After deleting section A and key z, only B with w remains. "w = 4" comes back trimmed
        ' and joined with the "=" separator as "w=4".
        Assert.Equal({"w=4"}, iniFile.ValuePairs("B", , , "=", True))
        ' A file that does not exist gives an empty section list, not an error.
        Assert.Empty(New INIDatei(Path.Combine(Folder, "none.ini")).SectionList)
    End Sub
End Class
