' Keeps a form INI file in line with master INI files: Enforcement copies key/value pairs from the
' enforcement file into matching sections, and DoAutoChanges applies text replacements,
' per-blocktype defaults and value mappings from the changes file. Both first restore the form
' file from its ".backup" copy when the form file is missing. Both then do their work only when a
' time stamp stored in the file's [Global] section differs from the current value by more than
' 600. The master paths come from shared properties that resolve a value from PDFCache or the
' settings directory and store the result back in PDFCache. Every method runs under On Error
' Resume Next, so a failing statement is skipped and processing carries on.
Imports System.Web.HttpUtility
Imports System.IO
Imports Selravio.PDF
Imports System.Security.Cryptography
Imports System.Drawing.Imaging
Imports System.Drawing.Printing

Namespace EldeRia

    <Serializable()>
    Partial Public Class FormGenerator

#Region "Enforce"
        ''' <summary>
        ''' Pushes enforcement values into the form file in two passes: first by matching section
        ''' names, then by matching each original section's title or description to an enforcement
        ''' section name. Copied values overwrite what the form file holds for those keys, and keys
        ''' absent from the enforcement file are left alone.
        ''' </summary>
        Public Shared Sub Enforcement(ByVal Inifile As String)
            ' Errors are swallowed. For example, if the stored time stamp isn't numeric, CLng
            ' fails and secondsLast keeps 0, so the throttle compares against zero.
            On Error Resume Next
            If Not Inifile = "" Then
                If Not (IO.File.Exists(Inifile)) Then
                    ' A missing form file is recovered from the ".backup" copy that DoAutoChanges
                    ' writes before it replaces the file.
                    If IO.File.Exists(Inifile & ".backup") Then
                        IO.File.Copy(Inifile & ".backup", Inifile)
                    End If
                End If
                If IO.File.Exists(Inifile) Then
                    Dim objINIFile As New INIDatei(Inifile)
                    objINIFile.DoNotRetryWhenRead = True
                    objINIFile.UseUniCode = True

                    Dim secondscurrent As Long
                    Dim seconds As String = objINIFile.WertLesen("Global", "LastEnforcement", "0")
                    Dim secondsLast As Long
                    secondsLast = CLng(seconds)

                    ' The stored stamp and this value are compared in the same units, so both must
                    ' come from PlainHelper.SecondsFromMidnight.
                    secondscurrent = PlainHelper.SecondsFromMidnight

                    Dim tryrewrite As Boolean = False
                    ' Throttle example: with 1000 stored, a current value of 1500 (difference 500)
                    ' skips the work, while 1700 (difference 700) runs it and stores 1700. Because
                    ' of Math.Abs, a current value more than 600 below the stored one also
                    ' triggers a run.
                    If Math.Abs(secondscurrent - secondsLast) > 600 Then
                        tryrewrite = True
                        objINIFile.WertSchreiben("Global", "LastEnforcement", secondscurrent)
                    End If

                    ' The section list is taken before any enforcement values are written, so the
                    ' second pass only visits sections that existed at this point.
                    Dim mainSections() As String = objINIFile.SectionList

                    ' The reader is released before the same file is opened again for writing
                    ' below.
                    objINIFile = Nothing
                    If tryrewrite Then
                        Dim enforceFile As String = EnforcePath
                        If Not enforceFile = "" Then
                            If IO.File.Exists(enforceFile) Then
                                Dim ef As New INIDatei(enforceFile)
                                ef.DoNotRetryWhenRead = True
                                ef.UseUniCode = True
                                Dim sct() As String = ef.SectionList()
                                ' An enforcement file without sections leaves the form file
                                ' untouched.
                                If sct.Length > 0 Then
                                    Dim INIFiletoWrite As New INIDatei(Inifile)
                                    INIFiletoWrite.DoNotRetryWhenRead = True
                                    INIFiletoWrite.UseUniCode = True

                                    ' First pass: an enforcement section applies to the form
                                    ' section of the same name, but only if that form section has
                                    ' a non-empty blocktype.
                                    For Each section In sct
                                        Dim blocktype As String = INIFiletoWrite.WertLesen(section, "blocktype", "")
                                        If Not blocktype = "" Then
                                            ' ValuePairs is asked for "key=value" strings, and the
                                            ' split below depends on that "=" separator.
                                            Dim valpairs() As String = ef.ValuePairs(section, , , "=", True)
                                            For Each valpair In valpairs
                                                If InStr(valpair, "=") > 0 Then
                                                    Dim tmstr() As String = Split(valpair, "=")
                                                    Dim keys As String = tmstr(0)
                                                    ' The value is everything after the first "=". For
                                                    ' example, "url=a=b" gives key "url" and value
                                                    ' "a=b"; only the key is taken from the split
                                                    ' result.
                                                    Dim values As String = Trim(Strings.Right(valpair, Strings.Len(valpair) - Strings.Len(keys) - 1))
                                                    keys = Strings.Trim(keys)
                                                    ' Pairs with an empty key or an empty value are
                                                    ' skipped, so enforcement never blanks out an
                                                    ' existing setting.
                                                    If Not keys = "" And Not values = "" Then
                                                        INIFiletoWrite.WertSchreiben(section, keys, values)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next

                                    ' Second pass: a form section whose title or description names
                                    ' an enforcement section receives that section's pairs, even
                                    ' without a blocktype. Names are compared trimmed and
                                    ' case-insensitively.
                                    If mainSections.Length > 0 Then
                                        For Each sect In mainSections
                                            Dim descriptioncheck As String = INIFiletoWrite.WertLesen(sect, "description", "")
                                            Dim titlecheck As String = INIFiletoWrite.WertLesen(sect, "title", "")
                                            ' The Nothing checks keep the Trim and LCase
                                            ' comparisons below working on strings.
                                            If descriptioncheck Is Nothing Then
                                                descriptioncheck = ""
                                            End If
                                            If titlecheck Is Nothing Then
                                                titlecheck = ""
                                            End If
                                            If Not Trim(descriptioncheck) = "" Or Not Trim(titlecheck) = "" Then
                                                For Each section In sct
                                                    ' Title and description are both tested, so one
                                                    ' enforcement section can reach several form
                                                    ' sections. A form section can also receive pairs
                                                    ' from two enforcement sections; the one later in
                                                    ' the section list wins for shared keys.
                                                    If Trim(LCase(section)) = Trim(LCase(titlecheck)) Or Trim(LCase(section)) = Trim(LCase(descriptioncheck)) Then
                                                        Dim valpairs() As String = ef.ValuePairs(section, , , "=", True)
                                                        For Each valpair In valpairs
                                                            If InStr(valpair, "=") > 0 Then
                                                                Dim tmstr() As String = Split(valpair, "=")
                                                                Dim keys As String = tmstr(0)
                                                                Dim values As String = Trim(Strings.Right(valpair, Strings.Len(valpair) - Strings.Len(keys) - 1))
                                                                keys = Strings.Trim(keys)
                                                                If Not keys = "" And Not values = "" Then
                                                                    INIFiletoWrite.WertSchreiben(sect, keys, values)
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If
                                    INIFiletoWrite = Nothing

                                End If
                                ef = Nothing
                            End If
                        End If
                        objINIFile = Nothing
                    End If


                End If
            End If

            ' Clears any error left over from resumed statements, so it doesn't surface in the
            ' caller's Err object.
            Err.Clear()
        End Sub
#End Region

#Region "Changes"
        ''' <summary>
        ''' Applies the changes file to the form file in three stages, in this order: raw text
        ''' replacements over the whole file, default values per blocktype, then value-to-value
        ''' mappings for selected keys. The later stages read or reopen the file from disk, so they
        ''' see the result of the text replacements.
        ''' </summary>
        Public Shared Sub DoAutoChanges(ByVal Inifile As String)
            On Error Resume Next
            If Not Inifile = "" Then
                If Not (IO.File.Exists(Inifile)) Then
                    If IO.File.Exists(Inifile & ".backup") Then
                        IO.File.Copy(Inifile & ".backup", Inifile)
                    End If
                End If
                If IO.File.Exists(Inifile) Then
                    Dim objINIFile As New INIDatei(Inifile)
                    objINIFile.DoNotRetryWhenRead = True
                    objINIFile.UseUniCode = True

                    Dim secondscurrent As Long
                    ' Uses its own time stamp key, so auto changes are throttled independently of
                    ' enforcement, with the same 600 limit.
                    Dim seconds As String = objINIFile.WertLesen("Global", "LastAutoChange", "0")
                    Dim secondsLast As Long
                    secondsLast = CLng(seconds)

                    secondscurrent = PlainHelper.SecondsFromMidnight

                    Dim tryrewrite As Boolean = False
                    If Math.Abs(secondscurrent - secondsLast) > 600 Then
                        tryrewrite = True
                        objINIFile.WertSchreiben("Global", "LastAutoChange", secondscurrent)
                    End If

                    objINIFile = Nothing
                    If tryrewrite Then
                        Dim changesFile As String = ChangesPath
                        If Not changesFile = "" Then
                            If IO.File.Exists(changesFile) Then
                                Dim CH As New INIDatei(changesFile)

                                ' Col holds the names of the changes file's mapping sections, and
                                ' MISSCol holds those names that actually occur as keys in the
                                ' form file. The five dictionaries hold defaults for the
                                ' blocktypes form, text, radio, drop and check.
                                Dim MISSCol As New Collection
                                Dim Col As New Collection
                                Dim REPLform As New System.Collections.Generic.Dictionary(Of String, String)
                                Dim REPLtext As New System.Collections.Generic.Dictionary(Of String, String)
                                Dim REPLradio As New System.Collections.Generic.Dictionary(Of String, String)
                                Dim REPLdrop As New System.Collections.Generic.Dictionary(Of String, String)
                                Dim REPLcheck As New System.Collections.Generic.Dictionary(Of String, String)
                                CH.DoNotRetryWhenRead = True
                                CH.UseUniCode = True
                                Dim BlockNames() As String = CH.SectionList
                                ' [Replacements] holds "old=new" pairs applied as plain text over
                                ' the whole file, so they can touch section names, keys and values
                                ' alike.
                                Dim repl() As String = CH.ValuePairs("Replacements", , , "=", True)
                                If repl IsNot Nothing Then
                                    If repl.Count > 0 Then
                                        Dim fileText As String = IO.File.ReadAllText(Inifile)
                                        ' The presence check uses this lowercased copy of the
                                        ' original text, which is not updated as replacements are
                                        ' made. A pair whose search text only appears after an
                                        ' earlier replacement is therefore not applied.
                                        Dim search As String = LCase(Trim(fileText))
                                        Dim ischanged As Boolean = False
                                        For Each line In repl
                                            Dim tmstr() As String = Split(line, "=")
                                            Dim keys As String = tmstr(0)
                                            ' The key is the raw text before the first "=" and is
                                            ' not trimmed, so spaces around it become part of the
                                            ' search text. The value is trimmed.
                                            Dim values As String = Trim(Strings.Right(line, Strings.Len(line) - Strings.Len(keys) - 1))
                                            line = Trim(line)
                                            ' Pairs with an empty value, or whose value equals the
                                            ' key, are ignored.
                                            If Not Trim(values) = "" And Not values Is Nothing And Not values = keys Then
                                                If InStr(search, LCase(keys)) > 0 Then
                                                    ' Replaces every occurrence without regard to case.
                                                    ' For example, "Kunde=Client" turns both "kunde=1"
                                                    ' and "KUNDE=1" into "Client=1".
                                                    fileText = Replace(fileText, keys, values, , , CompareMethod.Text)
                                                    ischanged = True
                                                End If
                                            End If
                                        Next
                                        ' The file is rewritten only when it actually changed. The
                                        ' previous content first becomes the ".backup" copy,
                                        ' replacing any older backup, and then the new text is
                                        ' written.
                                        If ischanged Then
                                            If IO.File.Exists(Inifile) Then
                                                If IO.File.Exists(Inifile & ".backup") Then
                                                    IO.File.Delete(Inifile & ".backup")
                                                End If
                                                IO.File.Copy(Inifile, Inifile & ".backup")
                                                IO.File.Delete(Inifile)
                                            End If
                                            IO.File.WriteAllText(Inifile, fileText)
                                        End If
                                    End If
                                End If


                                ' Sorts the changes file's sections. The five blocktype names fill
                                ' the defaults dictionaries, [Replacements] is skipped, and each
                                ' other section is a mapping named after the form key whose values
                                ' it maps.
                                For Each line In BlockNames
                                    ' Opening brackets are removed and the name is lowercased and
                                    ' trimmed, so a section listed as "Text" lands in the same
                                    ' dictionary as "text".
                                    line = LCase(Trim(Replace(Replace(line, "[", ""), "[", "")))
                                    If Not line = "replacements" Then
                                        If LCase(Trim(line)) = "text" Or LCase(Trim(line)) = "form" Or LCase(Trim(line)) = "radio" Or LCase(Trim(line)) = "drop" Or LCase(Trim(line)) = "check" Then
                                            ' After the Select, applyper refers to one of the five
                                            ' shared dictionaries, so the Add calls below fill
                                            ' that dictionary.
                                            Dim applyper As New System.Collections.Generic.Dictionary(Of String, String)
                                            Select Case LCase(Trim(line))
                                                Case "text" : applyper = REPLtext
                                                Case "form" : applyper = REPLform
                                                Case "drop" : applyper = REPLdrop
                                                Case "radio" : applyper = REPLradio
                                                Case "check" : applyper = REPLcheck
                                            End Select
                                            ' The section is read back by its lowercased, trimmed
                                            ' name.
                                            Dim defaultPairs() As String = CH.ValuePairs(LCase(Trim(line)), , , "=", True)
                                            If defaultPairs.Length > 0 Then
                                                For Each line1 In defaultPairs
                                                    Dim tmstr() As String = Split(line1, "=")
                                                    Dim keys As String = tmstr(0)
                                                    Dim values As String = Trim(Strings.Right(line1, Strings.Len(line1) - Strings.Len(keys) - 1))
                                                    keys = Trim(keys)
                                                    ' When a key appears twice in a section, the first
                                                    ' value is kept.
                                                    If Not applyper.ContainsKey(keys) Then
                                                        applyper.Add(keys, values)
                                                    End If
                                                Next
                                            End If
                                        Else
                                            ' VB Collection keys compare without regard to case;
                                            ' the check avoids the error Add raises on a duplicate
                                            ' key.
                                            If Not Col.Contains(line) Then
                                                Col.Add(line, line)
                                            End If
                                        End If
                                    End If
                                Next

                                If Col.Count > 0 Or REPLform.Count > 0 Or REPLtext.Count > 0 Or REPLradio.Count > 0 Or REPLdrop.Count > 0 Or REPLcheck.Count > 0 Then
                                    If Col.Count > 0 Then
                                        ' Reads the form file after the text replacements. A
                                        ' mapping section is marked as in use when any line's key
                                        ' (text before "=", lowercased and trimmed) equals its
                                        ' name.
                                        Dim thebase() As String = IO.File.ReadAllLines(Inifile)
                                        If thebase.Length > 0 Then
                                            For Each line In thebase
                                                If InStr(line, "=") > 0 Then
                                                    line = LCase(Trim(Split(line, "=")(0)))
                                                    If Col.Contains(line) Then
                                                        If Not MISSCol.Contains(line) Then
                                                            MISSCol.Add(line, line)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' Defaults are applied in the order form, text, radio, drop,
                                    ' check, and each non-empty dictionary opens a fresh INIDatei
                                    ' on the form file.
                                    For j = 1 To 5
                                        Dim applyper As New System.Collections.Generic.Dictionary(Of String, String)
                                        Dim appperBlock As String = ""
                                        Select Case j
                                            Case 1 : applyper = REPLform : appperBlock = "form"
                                            Case 2 : applyper = REPLtext : appperBlock = "text"
                                            Case 3 : applyper = REPLradio : appperBlock = "radio"
                                            Case 4 : applyper = REPLdrop : appperBlock = "drop"
                                            Case 5 : applyper = REPLcheck : appperBlock = "check"
                                        End Select
                                        If applyper.Count > 0 Then
                                            Dim IniFilewrite As New INIDatei(Inifile)
                                            IniFilewrite.DoNotRetryWhenRead = True
                                            IniFilewrite.UseUniCode = True
                                            Dim SectionListArray() As String = IniFilewrite.SectionList()

                                            ' Each default with a non-empty value is written into
                                            ' every section whose blocktype matches the
                                            ' dictionary's name. For example, [text] with
                                            ' fontsize=10 sets fontsize=10 in each section whose
                                            ' blocktype is "Text".
                                            For Each KVP In applyper.Keys
                                                Dim key As String = KVP
                                                Dim value As String = applyper(key)
                                                If Not value = "" Then
                                                    For Each sect In SectionListArray
                                                        Dim blocktype As String = IniFilewrite.WertLesen(sect, "blocktype", "")
                                                        If LCase(Trim(blocktype)) = appperBlock Then
                                                            Dim valuebevor As String = IniFilewrite.WertLesen(sect, key, "")
                                                            ' A write happens only when the values differ after
                                                            ' trimming and ignoring case. So " 10 " is not
                                                            ' rewritten to "10", and a value that differs only
                                                            ' in case keeps its old spelling.
                                                            If Not LCase(Trim(valuebevor)) = LCase(Trim(value)) Then
                                                                IniFilewrite.WertSchreiben(sect, key, value)
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            Next

                                            IniFilewrite = Nothing
                                        End If
                                    Next


                                    ' Value mapping: for each in-use mapping name K, every form
                                    ' section holding a non-empty K has that value looked up as a
                                    ' key inside changes section [K].
                                    If MISSCol.Count > 0 Then
                                        Dim INIMappedBlocks As New INIDatei(Inifile)
                                        INIMappedBlocks.DoNotRetryWhenRead = True
                                        INIMappedBlocks.UseUniCode = True
                                        Dim blocklist() As String = INIMappedBlocks.SectionList()
                                        If blocklist.Length > 0 Then
                                            ' MISSCol is a VB Collection, so its indexes run from
                                            ' 1 to Count.
                                            For i = 1 To MISSCol.Count
                                                Dim currentSub As String = LCase(Trim(MISSCol(i)))
                                                If InStr(currentSub, "=") > 0 Then
                                                    currentSub = LCase(Trim(Split(currentSub, "=")(0)))
                                                End If
                                                For Each Sect In blocklist
                                                    Dim currentValue As String = ""
                                                    currentValue = INIMappedBlocks.WertLesen(Sect, currentSub, "")
                                                    If Not Trim(currentValue) = "" Then
                                                        ' For example, a form section with color=red and a
                                                        ' changes file section [color] containing red=blue
                                                        ' ends up with color=blue. A value with no entry, or
                                                        ' with an empty entry, stays as it is.
                                                        Dim replacewith As String = CH.WertLesen(currentSub, currentValue, "")
                                                        If Not replacewith Is Nothing Then
                                                            If Not replacewith = "" Then
                                                                INIMappedBlocks.WertSchreiben(Sect, currentSub, replacewith)
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            Next
                                        End If
                                        INIMappedBlocks = Nothing
                                    End If
                                End If
                                CH = Nothing
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Sub
#End Region

        ''' <summary>
        ''' Die Master- Konfigurationsdateie für Regeln und Replacements
        ''' </summary>
        Public Shared ReadOnly Property RulesPath() As String
            Get
                ' Resolution order: a cached PDFCache.Rules_Path is used only when it contains a
                ' backslash. With no cached value, the path is rules.ini inside
                ' SettingsDirectoryPath, adding a trailing backslash when it is missing. Otherwise
                ' the result is empty.
                On Error Resume Next
                Dim res As String = ""
                If Not Trim(PDFCache.Rules_Path) = "" Then
                    ' A cached value without a backslash yields "" and is overwritten with ""
                    ' below, so the next call falls back to the settings directory.
                    If InStr(PDFCache.Rules_Path, "\") > 0 Then
                        res = PDFCache.Rules_Path
                    Else
                        res = ""
                    End If
                Else
                    Dim SettingsDirectory As String = SettingsDirectoryPath
                    If Not SettingsDirectory = "" Then
                        If Not Right(SettingsDirectory, 1) = "\" Then
                            SettingsDirectory = SettingsDirectory & "\"
                        End If
                        res = SettingsDirectory & "rules.ini"
                    End If
                End If
                ' Assigning to the property name sets the getter's return value; the explicit
                ' Return below returns the same string.
                RulesPath = res
                ' Caches the result so later calls skip the settings lookup. An empty result is
                ' cached as "" and is therefore worked out again on the next call.
                PDFCache.Rules_Path = res
                Err.Clear()
                Return res
            End Get
        End Property

        ''' <summary>
        ''' Die Master- Konfigurationsdateie für Enforcements
        ''' </summary>
        Public Shared ReadOnly Property EnforcePath() As String
            Get
                ' Same resolution as RulesPath, using PDFCache.EnforcePath with enforce.ini as the
                ' default file. Enforcement does nothing further when this yields "" or a path to
                ' a missing file.
                On Error Resume Next
                Dim res As String = ""
                If Not Trim(PDFCache.EnforcePath) = "" Then
                    If InStr(PDFCache.EnforcePath, "\") > 0 Then
                        res = PDFCache.EnforcePath
                    Else
                        res = ""
                    End If
                Else
                    Dim SettingsDirectory As String = SettingsDirectoryPath
                    If Not SettingsDirectory = "" Then
                        If Not Right(SettingsDirectory, 1) = "\" Then
                            SettingsDirectory = SettingsDirectory & "\"
                        End If
                        res = SettingsDirectory & "enforce.ini"
                    End If
                End If
                ' The resolved path is written back to PDFCache; as with RulesPath, a cached value
                ' lacking a backslash is cleared here.
                EnforcePath = res
                PDFCache.EnforcePath = res
                Err.Clear()
                Return res
            End Get
        End Property

        ''' <summary>
        ''' Die Master- Konfigurationsdateie für Automatische Replacements
        ''' </summary>
        Public Shared ReadOnly Property ChangesPath() As String
            Get
                ' Same resolution as RulesPath, using PDFCache.ChangesPath with changes.ini as the
                ' default file. DoAutoChanges skips all changes when this yields "" or a path to a
                ' missing file.
                On Error Resume Next
                Dim res As String = ""
                If Not Trim(PDFCache.ChangesPath) = "" Then
                    If InStr(PDFCache.ChangesPath, "\") > 0 Then
                        res = PDFCache.ChangesPath
                    Else
                        res = ""
                    End If
                Else
                    Dim SettingsDirectory As String = SettingsDirectoryPath
                    If Not SettingsDirectory = "" Then
                        If Not Right(SettingsDirectory, 1) = "\" Then
                            SettingsDirectory = SettingsDirectory & "\"
                        End If
                        res = SettingsDirectory & "changes.ini"
                    End If
                End If
                ' The resolved path is stored back into PDFCache, so later calls from
                ' DoAutoChanges reuse it without consulting the settings directory.
                ChangesPath = res
                PDFCache.ChangesPath = res
                Err.Clear()
                Return res
            End Get
        End Property

    End Class

End Namespace
