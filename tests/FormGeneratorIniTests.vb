Imports EldeRia
Imports EldeRia.EldeRia

Public Class FormGeneratorIniTests

    ''' <summary>
    ''' Builds a new INIDatei for every read rather than keeping one, so no instance outlives a
    ''' FormGenerator call that rewrote the file. The tests expect an empty string back for a key
    ''' the section lacks, as with page in [Global].
    ''' </summary>
    Private Shared Function Value(ByVal Ini As String, ByVal Section As String, ByVal Key As String) As String
        Return New INIDatei(Ini).WertLesen(Section, Key)
    End Function

    <Fact>
    Public Sub EditingActionsRewriteTheFormIni()
        Using folder As New FormFolder
            File.WriteAllText(folder.Item("forms\layout.ini"), "[Global]
PageWidth=600
[1]
BlockType=text
text=Hello
page=1
left=100
top=700
width=200
height=20
bgcolor=FF0000
font=Arial
fontsize=11
[2]
BlockType=text
text=World
page=1
left=120
top=650
width=150
height=30
[3]
page=2
left=40
top=500
width=80
height=20
[4]
page=3
left=300
top=500
width=100
height=20
")
            ' FormIniPath turns "Lay-out" into the forms\layout.ini written above, so the ID loses
            ' its hyphen and its capital. The editing calls below get that path, while moveBlocks
            ' is handed the form ID and finds the file itself.
            Dim ini As String = FormGenerator.FormIniPath("Lay-out")
            Assert.Equal(folder.Item("forms\layout.ini"), ini)
            ' The second argument names the action and the third the comma-separated section
            ' names. After lalign: and walign:, block 2 carries block 1's left 100 and width 200.
            FormGenerator.AlignFormFields(ini, "lalign:", "1,2")
            FormGenerator.AlignFormFields(ini, "walign:", "1,2")
            ' With an empty second argument these copy bgcolor FF0000 and font Arial 11 from block
            ' 1 to block 2, which had none, and put both blocks in one group. By the checks below,
            ' block 2 also carries a 32-digit lowercase hex title it did not have before.
            FormGenerator.SameBGcolor(ini, "", "1,2")
            FormGenerator.SameFont(ini, "", "1,2")
            FormGenerator.SameGroup(ini, "", "1,2")
            Assert.Equal({"100", "200", "FF0000", "Arial", "11"}, {"left", "width", "bgcolor", "font", "fontsize"}.Select(Function(k) Value(ini, "2", k)))
            Assert.Equal(Value(ini, "1", "groupid"), Value(ini, "2", "groupid"))
            Assert.Matches("^[0-9a-f]{32}$", Value(ini, "2", "title"))
            ' Merging joins the two texts into block 1 with the @@vbcrlf@@ marker, and section 2
            ' no longer appears in the section list afterwards. The asserted height 50 after the
            ' move is the sum of the heights 20 and 30.
            FormGenerator.MergeBlocks(ini, "", "1,2")
            ' The asserted left 105 is block 1's 100 plus 5, and the asserted top 690 is its 700
            ' less 10.
            FormGenerator.moveBlocks("1", "5", "10", "Lay-out")
            Assert.Equal({"Hello@@vbcrlf@@World", "690", "105", "200", "50"}, {"text", "top", "left", "width", "height"}.Select(Function(k) Value(ini, "1", k)))
            ' DeletePage 2 drops section 3, the only block on page 2. Section 4 keeps its name, so
            ' sections are not renumbered.
            FormGenerator.DeletePage(ini, 2)
            Assert.Equal({"Global", "1", "4"}, New INIDatei(ini).SectionList)
            ' DeleteBlocks takes the sections to drop as the same comma list the alignment calls
            ' use.
            FormGenerator.DeleteBlocks(ini, "", "4")
            Assert.Equal({"Global", "1"}, New INIDatei(ini).SectionList)
        End Using
    End Sub

    <Fact>
    Public Sub PageNumbersShiftOnlyInBlockSections()
        Using folder As New FormFolder
            Dim ini As String = folder.Item("pages.ini")
            File.WriteAllText(ini, "[Global]
Pages=3
[1]
page=1
[2]
page=2
[3]
page=3
[4]
left=5
")
            ' From pages 1, 2, 3, both calls together give 2, 4, 5. That means InsertPage 2 lifted
            ' page 2 and later to 1, 3, 4, and IncreasePageNumber 1 then lifted every page from 1
            ' up. Section 4 has no page key yet ends on page 2, the result a page of 1 would have.
            ' [Global] never gets the key.
            FormGenerator.InsertPage(ini, 2)
            FormGenerator.IncreasePageNumber(ini, 1)
            Assert.Equal({"", "2", "4", "5", "2"}, {"Global", "1", "2", "3", "4"}.Select(Function(s) Value(ini, s, "page")))
            ' Five is both Pages=3 plus the two added pages and the highest page now written.
            Assert.Equal(5, FormGenerator.Page_Count(ini))
        End Using
    End Sub

    <Fact>
    Public Sub AlignmentActionsFollowTheReferenceField()
        Using folder As New FormFolder
            Dim ini As String = folder.Item("align.ini")
            File.WriteAllText(ini, "[Global]
PageWidth=600
[page1]
PageWidth=400
[1]
page=1
left=10
top=100
width=50
height=20
[2]
page=1
left=100
top=210
width=50
height=30
[3]
page=1
left=200
top=300
width=40
height=20
[4]
top=300
height=20
left=200
width=40
[5]
top=100
height=20
left=10
width=50
[6]
top=210
height=30
left=100
width=50
")
            ' id is filled by each Find call with the section it picked, so it changes between
            ' calls.
            Dim all() As String = {"1", "2", "3"}, id As String = ""
            ' With y growing upward, the greatest top (300, block 3) is the top-most field.
            ' FindMaxWidth then meets a tie of 50 between blocks 1 and 2 and reports the earlier
            ' one, 1.
            Assert.Equal(300, FormGenerator.FindTopFieldObject(ini, all, id))
            Assert.Equal("3", id)
            Assert.Equal(50, FormGenerator.FindMaxWidth(ini, all, id))
            Assert.Equal("1", id)
            ' The right edge is left plus width, 200 + 40 = 240 for block 3. The left edge is the
            ' least left, 10 of block 1.
            Assert.Equal(240, FormGenerator.FindMostRightFieldObject(ini, all))
            Assert.Equal(10, FormGenerator.FindMostLeftFieldObject(ini, all))
            ' Equal gaps: the top-most field keeps its top, the leftmost its left, in any numbering.
            FormGenerator.Bring2SameDistance(ini, all)
            ' Vertically, block 3 spans 300 down to 280 and block 1 spans 100 down to 80. That
            ' leaves 220 − 70 of heights = 150, two gaps of 75, so block 2's top becomes 280 − 75
            ' = 205. Horizontally, 10 to 240 less widths of 140 leaves two gaps of 45, so block
            ' 2's left moves from 100 to 60 + 45 = 105.
            FormGenerator.Bring2SameXDistance(ini, all)
            Assert.Equal({"100", "205", "300"}, all.Select(Function(s) Value(ini, s, "top")))
            Assert.Equal({"10", "105", "200"}, all.Select(Function(s) Value(ini, s, "left")))
            ' Blocks 4 to 6 repeat the old positions of blocks 3, 1 and 2, with their keys in
            ' another order and no page. dalign: and xalign: must therefore order by position, not
            ' by section name, to reach the same numbers.
            Dim mixed() As String = {"4", "5", "6"}
            FormGenerator.AlignFormFields(ini, "dalign:", "4,5,6")
            FormGenerator.AlignFormFields(ini, "xalign:", "4,5,6")
            Assert.Equal({"300", "100", "205"}, mixed.Select(Function(s) Value(ini, s, "top")))
            Assert.Equal({"200", "10", "105"}, mixed.Select(Function(s) Value(ini, s, "left")))
            ' Bottoms on the leftmost field's bottom (y grows upward), right edges on the rightmost.
            FormGenerator.AlignFormFields(ini, "balign:", "1,2")
            ' Block 1 is leftmost at 10, with its bottom at 100 − 20 = 80, so block 2 (height 30)
            ' gets top 80 + 30 = 110. For ralign:, block 3's right edge 240 wins, so block 2
            ' (width 50) gets left 240 − 50 = 190.
            FormGenerator.AlignFormFields(ini, "ralign:", "2,3")
            Assert.Equal({"100", "110"}, {"1", "2"}.Select(Function(s) Value(ini, s, "top")))
            Assert.Equal({"190", "200"}, {"2", "3"}.Select(Function(s) Value(ini, s, "left")))
            ' A lone field is centred on its page's width.
            FormGenerator.AlignFormFields(ini, "ccalign:", "3")
            ' Page 1's own PageWidth 400 is used over the Global 600: (400 − 40) / 2 = 180, where
            ' 600 would give 280.
            Assert.Equal("180", Value(ini, "3", "left"))
        End Using
    End Sub

    <Fact>
    Public Sub TableRowsShareAGroupAndATop()
        Using folder As New FormFolder
            Dim ini As String = folder.Item("table.ini")
            File.WriteAllText(ini, "[1]
top=500
height=20
[2]
top=501
height=20
[3]
top=450
height=20
[4]
top=449
height=20
")
            ' Cells whose tops differ by one (500/501 and 450/449) form one row each. All four
            ' cells share one table value, each row gets its own groupid, and each row ends on one
            ' top.
            FormGenerator.istable(ini, "", "1,2,3,4")
            ' Single throws unless a cell has exactly one table= entry, so the distinct count of 1
            ' also checks that no cell has none or two.
            Dim cells = {"1", "2", "3", "4"}.Select(Function(s) New INIDatei(ini).ValuePairs(s).Where(Function(p) Not p.StartsWith("height"))).ToArray
            Assert.Equal(1, cells.Select(Function(c) c.Single(Function(p) p.StartsWith("table="))).Distinct.Count)
            Assert.Equal({"500", "500", "450", "450"}, {"1", "2", "3", "4"}.Select(Function(s) Value(ini, s, "top")))
            Assert.Equal(Value(ini, "1", "groupid"), Value(ini, "2", "groupid"))
            Assert.Equal(Value(ini, "3", "groupid"), Value(ini, "4", "groupid"))
            Assert.NotEqual(Value(ini, "1", "groupid"), Value(ini, "3", "groupid"))
            ' Fewer than four fields make no table: the whole table is dissolved.
            FormGenerator.istable(ini, "", "1,2")
            ' Cells 3 and 4 were not named in this call and still lose their table key.
            Assert.All({"1", "2", "3", "4"}, Sub(s) Assert.Equal("", Value(ini, s, "table")))
        End Using
    End Sub

    ' A LastEnforcement / LastAutoChange stamp half a day away, so the central rules are due.
    Private Shared ReadOnly Due As String = CStr((PlainHelper.SecondsFromMidnight + 43200) Mod 86400)

    <Fact>
    Public Sub CentralRulesChangeTheForm()
        Using folder As New FormFolder
            ' [Replacements] rewrites values and a section named for a blocktype supplies default
            ' keys. [font] maps one font name to another, matched without regard to case: arial
            ' against Arial.
            File.WriteAllText(folder.Item("settings\changes.ini"), "[Replacements]
Helvetica=Arial
[text]
fontsize=12
[font]
arial=Verdana
")
            ' enforce.ini sections reach a block by its section name, as [7] does, or by its
            ' title, as [Signature] does for title signature.
            File.WriteAllText(folder.Item("settings\enforce.ini"), "[7]
linewidth=3
[Signature]
required=1
")
            ' condition belongs to the rule itself; the other keys are candidates for text blocks.
            File.WriteAllText(folder.Item("settings\rules.ini"), "[text]
condition=print
left=100
justify=center
font=raleway
")
            Dim ini As String = folder.Item("form.ini")
            ' Block 1's left 103 is within 5 of the rule's 100, while block 2's 120 is 20 away.
            ' Block 2's text holds the @@vbcrlf@@ marker, which makes it the multi-line case.
            File.WriteAllText(ini, "[Global]
LastEnforcement=" & Due & "
LastAutoChange=" & Due & "
[1]
blocktype=text
text=Hi
font=Helvetica
left=103
[2]
blocktype=text
text=a@@vbcrlf@@b
left=120
[7]
blocktype=line
[9]
blocktype=Form
title=signature
")
            ' Replacements on the text, per-blocktype defaults, then value mapping.
            FormGenerator.DoAutoChanges(ini)
            ' Helvetica becomes Arial by replacement and then Verdana by mapping, and both text
            ' blocks get fontsize 12. The pre-change text survives in the .backup file beside the
            ' INI.
            Assert.Equal({"Verdana", "12", "12"}, {Value(ini, "1", "font"), Value(ini, "1", "fontsize"), Value(ini, "2", "fontsize")})
            Assert.Contains("Helvetica", File.ReadAllText(ini & ".backup"))
            ' Enforced by section name and by title.
            FormGenerator.Enforcement(ini)
            ' The lowercase title signature still matched the [Signature] section.
            Assert.Equal({"3", "1"}, {Value(ini, "7", "linewidth"), Value(ini, "9", "required")})
            ' Rules by blocktype: a left only when already within 5, other keys not on multi-line text;
            ' the rule's condition is no field property.
            FormGenerator.rules(ini)
            ' The rule's raleway comes out as Raleway, with a capital.
            Assert.Equal({"100", "center", "Raleway", ""}, {"left", "justify", "font", "condition"}.Select(Function(k) Value(ini, "1", k)))
            Assert.Equal({"120", "", ""}, {"left", "justify", "font"}.Select(Function(k) Value(ini, "2", k)))
        End Using
    End Sub

    <Fact>
    Public Sub CentralRulesWaitTenMinutesAndALostFormComesBackFromItsBackup()
        Using folder As New FormFolder
            File.WriteAllText(folder.Item("settings\enforce.ini"), "[1]
top=10
")
            File.WriteAllText(folder.Item("settings\changes.ini"), "[Replacements]
foo=bar
")
            Dim ini As String = folder.Item("form.ini")
            ' Stamps of the current second put both runs inside the wait, so neither enforce.ini's
            ' top nor the foo replacement is applied.
            File.WriteAllText(ini, "[Global]
LastEnforcement=" & PlainHelper.SecondsFromMidnight & "
LastAutoChange=" & PlainHelper.SecondsFromMidnight & "
[1]
blocktype=text
text=foo
")
            FormGenerator.Enforcement(ini)
            FormGenerator.DoAutoChanges(ini)
            Assert.Equal({"", "foo"}, {Value(ini, "1", "top"), Value(ini, "1", "text")})
            ' With the form INI moved away, only its backup exists. Once the backup's
            ' LastAutoChange is due, DoAutoChanges brings the form back from it and applies the
            ' replacement.
            File.Move(ini, ini & ".backup")
            ' VB needs Call to invoke a method on a New expression as a statement.
            Call New INIDatei(ini & ".backup").WertSchreiben("Global", "LastAutoChange", Due)
            FormGenerator.DoAutoChanges(ini)
            Assert.Equal("bar", Value(ini, "1", "text"))
        End Using
    End Sub

    <Fact>
    Public Sub PathsAndSettingsComeFromTheRegistryFolders()
        Using folder As New FormFolder
            File.WriteAllText(folder.Item("forms\formav2.ini"), "")
            ' The ID is lowercased and loses its hyphen, space and parentheses. Because
            ' forms\formav2.ini exists, every path for that form lies beside it with the stem
            ' formav2.
            Assert.Equal("formav2", FormGenerator.NormalizeFormID("Form-A (v2)"))
            Assert.Equal({"ini", "html", "pdf", "css", "static.html"}.Select(Function(e) folder.Item("forms\formav2." & e)),
                         {FormGenerator.FormIniPath("Form-A (v2)"), FormGenerator.FormHTMLPath("Form-A (v2)"), FormGenerator.FormPDFPath("Form-A (v2)"), FormGenerator.FormCSSPath("Form-A (v2)"), FormGenerator.StaticFormHTMLPath("Form-A (v2)")})
            ' A form without its own file lies in folders named by its hash.
            Assert.Equal(folder.Item("forms\" & archivehelper.GetPartPath(PlainHelper.GenerateMD5_HEX("other")) & "\other.ini"), FormGenerator.FormIniPath("Other"))
            ' The hash is taken of the normalized ID, forma, not of the text passed in.
            Assert.Equal(PlainHelper.GenerateMD5_HEX("forma"), FormGenerator.FormHashID("Form A"))
            Assert.Equal({"rules.ini", "enforce.ini", "changes.ini", "usergroups.ini"}.Select(Function(f) folder.Item("settings\" & f)),
                         {FormGenerator.RulesPath, FormGenerator.EnforcePath, FormGenerator.ChangesPath, FormGenerator.UserGroupINIPath})
            ' The test writes no usergroups.ini, so these three pairs are what the code supplies
            ' when the file is read.
            Assert.Equal({"guest=public", "admin=public", "user=public"}, New INIDatei(FormGenerator.UserGroupINIPath).ValuePairs("usergroup"))
            ' The default accounts come with passwords of their own, none the user name.
            Dim accounts() As String = New INIDatei(FormGenerator.UserPassINIPath).ValuePairs("userpass")
            Assert.Equal({"guest", "admin", "user"}, accounts.Select(Function(a) Split(a, "=")(0)))
            Assert.All(accounts, Sub(a) Assert.NotEqual(Split(a, "=")(0), Split(a, "=")(1)))
            ' The archive defaults to the upload folder's FormArchive and is kept in the registry.
            Dim archive As String = folder.Item("upload\FormArchive\")
            ' Every path here hangs off the upload folder: the archive is FormArchive under it,
            ' and the temp folders sit under the archive.
            Assert.Equal({folder.Item("upload\"), folder.Item("upload\"), archive, archive & "temp\", archive & "temp\uploadtemp\", archive & "UserTemp\"},
                         {FormGenerator.UploadPath, FormGenerator.AdditionalFilesUploadPath, FormGenerator.PDFFormArchive, FormGenerator.PDFFormTemp, FormGenerator.PDFFormUploaderTemp, FormGenerator.PDFUserTemp})
            ' The test never creates this folder, so reading the paths made it.
            Assert.True(Directory.Exists(archive & "temp\uploadtemp"))
            Assert.Equal(archive, Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\WebServer").GetValue("PDFFormArchive"))
            ' An uploaded file is found by its ID through the archive's metadata.
            Directory.CreateDirectory(folder.Item("upload\ab\cd"))
            File.WriteAllText(folder.Item("upload\ab\cd\ef.selravio"), "[Info]" & vbLf & "OrgFileName=order.pdf" & vbLf & "ArchFileName=x.pdf")
            File.WriteAllText(folder.Item("upload\ab\cd\x.pdf"), "%PDF")
            Dim original As String = ""
            Assert.Equal(Path.Combine(folder.Path, "upload", "ab", "cd") & "\x.pdf", FormGenerator.PathFromFileID("ab cd<br>ef", original))
            Assert.Equal("order.pdf", original)
            ' RegExList gives back the values under the pdf\Regex key, here the one pattern set.
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Selravio\pdf\Regex").SetValue("zip", "^[0-9]{5}$")
            Assert.Equal({"^[0-9]{5}$"}, FormGenerator.RegExList)
        End Using
    End Sub

    <Fact>
    Public Sub FoldersOnAShareKeepTheirLeadingDoubleBackslash()
        Using folder As New FormFolder
            ' Here "\\tmp\..." names the same folder as "/tmp/...", where Windows would look for a share.
            Dim share As String = "\" & Replace(folder.Path, "/", "\") & "\"
            Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\Forms", True)
                ' These registry values replace the folders the other tests get, and every result
                ' must keep both leading backslashes.
                key.SetValue("FormsPath", share & "forms\")
                key.SetValue("UploadPath", share & "upload\")
            End Using
            ' Written through folder.Item, this is the same file the share path names, so
            ' FormIniPath finds it there.
            File.WriteAllText(folder.Item("forms\formav2.ini"), "")
            Dim archive As String = share & "upload\FormArchive\"
            Assert.Equal({share & "forms\formav2.ini", share & "upload\", archive, archive & "temp\", archive & "UserTemp\"},
                         {FormGenerator.FormIniPath("Form-A (v2)"), FormGenerator.AdditionalFilesUploadPath, FormGenerator.PDFFormArchive, FormGenerator.PDFFormTemp, FormGenerator.PDFUserTemp})
        End Using
    End Sub

    <Fact>
    Public Sub ConcurrentCallersEachGetTheirOwnFormsHashAndPath()
        Using folder As New FormFolder
            ' The expected triples are computed on this thread first. Each worker then calls the
            ' same three methods 6000 times for its own form, counting any answer that differs
            ' from its triple.
            Dim expected As List(Of String()) = Enumerable.Range(0, 4).Select(Function(n) {FormGenerator.NormalizeFormID("Form " & n), FormGenerator.FormHashID("Form " & n), FormGenerator.FormIniPath("Form " & n)}).ToList
            ' Four threads may add to this at once, hence Interlocked.Increment.
            Dim wrong As Integer = 0
            ' Each lambda captures the n of its own Select call, so every thread works on a
            ' distinct form.
            Dim threads As List(Of Threading.Thread) = Enumerable.Range(0, 4).Select(Function(n) New Threading.Thread(
                Sub()
                    For i As Integer = 1 To 6000
                        If FormGenerator.NormalizeFormID("Form " & n) <> expected(n)(0) Then Threading.Interlocked.Increment(wrong)
                        If FormGenerator.FormHashID("Form " & n) <> expected(n)(1) Then Threading.Interlocked.Increment(wrong)
                        If FormGenerator.FormIniPath("Form " & n) <> expected(n)(2) Then Threading.Interlocked.Increment(wrong)
                    Next
                End Sub)).ToList
            threads.ForEach(Sub(thread) thread.Start())
            ' All four threads are joined before the count is read, so no increment can land after
            ' the assertion.
            threads.ForEach(Sub(thread) thread.Join())
            Assert.Equal(0, wrong)
        End Using
    End Sub

    <Fact>
    Public Sub ThePaletteComesFromPalletteTxtOnlyWithItsMarks()
        Using folder As New FormFolder
            Dim palette As String = folder.Item("settings\Pallette.txt")
            ' A colour without the brackets and quotes of a list is not taken. CPallette returns
            ' its default list and leaves the file untouched.
            File.WriteAllText(palette, "#123456")
            Assert.StartsWith("[""#000000"", ""#434343""", FormGenerator.CPallette)
            Assert.Equal("#123456", File.ReadAllText(palette))
            File.Delete(palette)
            ' The cache is emptied so the next CPallette call reads the file again. With the file
            ' gone, it writes its default list there and returns the same text.
            PDFCache.CPalletteCache = ""
            Assert.Equal(FormGenerator.CPallette, File.ReadAllText(palette))
            PDFCache.CPalletteCache = ""
            File.WriteAllText(palette, "[""#123456""]")
            Assert.Equal("[""#123456""]", FormGenerator.CPallette)
        End Using
    End Sub

End Class
