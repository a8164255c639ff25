Imports System.IO
Imports System.Management
Imports System.Text.RegularExpressions

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace EldeRia
Partial Public Class FormGenerator



#Region "global"
''' <summary>
''' Returns the palette as bracketed rows of quoted hex codes. Lookup order is cache, then
''' Pallette.txt in the settings directory, then the built-in rows below.
''' </summary>
Public Shared ReadOnly Property CPallette As String
  Get
    'see http://www.w3schools.com/html/html_colors.asp

    On Error Resume Next

    Dim tFix As String = ""
    Dim tx As String = ""
    Dim found As Boolean = False
    'first check our cached value
    If Not PDFCache.CPalletteCache Is Nothing Then
      ' A cached or file value is accepted only if it holds "#", "[" and "]"; anything else falls
      ' through to the next source.
      If PDFCache.CPalletteCache <> "" Then
        tx = PDFCache.CPalletteCache
        If InStr(tx, "#") > 0 Then
          If InStr(tx, "[") > 0 Then
            If InStr(tx, "]") > 0 Then
              tFix = tx
              CPallette = tFix
              found = True
            End If
          End If
        End If
      End If
    End If
    If found = False Then
      'check if our PallettesFile exists
      tx = FormGenerator.SettingsDirectoryPath
      ' A path without a backslash is skipped entirely, and the trailing backslash is added before
      ' the file name.
      If InStr(tx, "\") > 0 Then
        If IO.Directory.Exists(tx) Then
          If Right(tx, 1) <> "\" Then tx = tx & "\"
          tx = tx & "Pallette.txt"
          If IO.File.Exists(tx) Then
            Dim tcon As String = IO.File.ReadAllText(tx)
            If Not tcon Is Nothing Then
              If tcon <> "" Then
                If InStr(tcon, "#") > 0 Then
                  If InStr(tcon, "[") > 0 Then
                    If InStr(tcon, "]") > 0 Then
                      tFix = tcon
                      CPallette = tcon
                      'also write our cache
                      PDFCache.CPalletteCache = tcon
                      found = True
                    End If
                  End If
                End If
              End If
            End If
          End If
        End If
      End If

    End If


    If found = False Then
      tFix = ""
      tFix = tFix & "[""#000000"", ""#434343"", ""#666666"", ""#999999"", ""#b7b7b7"", ""#cccccc"", ""#d9d9d9"", ""#efefef"", ""#f3f3f3"", ""#ffffff""]," & vbCrLf
      tFix = tFix & "[""#980000"", ""#ff0000"", ""#ff9900"", ""#ffff00"", ""#00ff00"", ""#00ffff"", ""#4a86e8"", ""#0000ff"", ""#9900ff"", ""#ff00ff""]," & vbCrLf
      tFix = tFix & "[""#e6b8af"", ""#f4cccc"", ""#fce5cd"", ""#fff2cc"", ""#d9ead3"", ""#d9ead3"", ""#c9daf8"", ""#cfe2f3"", ""#d9d2e9"", ""#ead1dc""]," & vbCrLf
      tFix = tFix & "[""#dd7e6b"", ""#ea9999"", ""#f9cb9c"", ""#ffe599"", ""#b6d7a8"", ""#a2c4c9"", ""#a4c2f4"", ""#9fc5e8"", ""#b4a7d6"", ""#d5a6bd""]," & vbCrLf
      tFix = tFix & "[""#cc4125"", ""#e06666"", ""#f6b26b"", ""#ffd966"", ""#93c47d"", ""#76a5af"", ""#6d9eeb"", ""#6fa8dc"", ""#8e7cc3"", ""#c27ba0""]," & vbCrLf
      tFix = tFix & "[""#a61c00"", ""#cc0000"", ""#e69138"", ""#f1c232"", ""#6aa84f"", ""#45818e"", ""#3c78d8"", ""#3d85c6"", ""#674ea7"", ""#a64d79""]," & vbCrLf
      tFix = tFix & "[""#85200c"", ""#990000"", """ & "#b45f06"", ""#bf9000"", ""#38761d"", ""#134f5c"", ""#1155cc"", ""#0b5394"", ""#351c75"", ""#741b47""]," & vbCrLf
      tFix = tFix & "[""#5b0f00"", ""#660000"", ""#783f04"", ""#7f6000"", ""#274e13"", ""#0c343d"", ""#1c4587"", ""#073763"", """ & "#20124d"", ""#4c1130""]," & vbCrLf
      tFix = tFix & "[""#71B5DD"", ""#4383AC"", ""#00A10a"", ""#30AB66"", ""#86bc40"", ""#f5c91d"", ""#f79c6b"", ""#ee773f"", ""#e95e4f"", ""#932681""]," & vbCrLf
      tFix = tFix & "[""#5e2d83"", ""#AACFCA""]" & vbCrLf

      CPallette = tFix
      'also write our cache
      PDFCache.CPalletteCache = tFix

      'check if our PallettesFile exists
      tx = FormGenerator.SettingsDirectoryPath
      If InStr(tx, "\") > 0 Then
        If IO.Directory.Exists(tx) Then
          If Right(tx, 1) <> "\" Then tx = tx & "\"
          tx = tx & "Pallette.txt"
          ' An existing Pallette.txt is never overwritten, even one that failed the marker check
          ' above; the default is only cached in that case.
          If IO.File.Exists(tx) = False Then
            IO.File.WriteAllText(tx, tFix)
          End If
        End If
      End If
    End If

    ' Errors are swallowed throughout; the result is whatever tFix holds, which is the cached,
    ' file or default text.
    Err.Clear()
    CPallette = tFix

  End Get
End Property


Public Shared Function RegExList() As String()
  On Error Resume Next
  ' If the registry read fails, the empty array is returned.
  Dim tFix(-1) As String

  'we want to read from registry: HKEY_LOCAL_MACHINE\Software\Selravio\pdf\Regex
  tFix = PlainHelper.RegistrEnumValues("HKLM\Software\Selravio\pdf\Regex", True)
  RegExList = tFix

  Err.Clear()
  Return tFix
End Function


''' <summary>
''' Copies bgcolor and TextColor of the top field found by FindTopFieldObject into every listed
''' field, the top field included. Nothing happens unless Formini holds a backslash, exists and at
''' least two ids are given.
''' </summary>
Public Shared Sub SameBGcolor(ByRef Formini As String, ByRef actionstring As String, ByRef FieldObjects As String)
  'this is called in the init-function after a formfield-object was added
  'FieldObjects could be 10,11
  'this means we want to change the bg color of the fields #10 and #11
  'we don't really change here, because we don't know the parent- and the parenttype here.
  'All we can do is saving the background-colorcode in the .ini and the top-box fieldid

  On Error Resume Next

  Dim topid As Integer = 0
  Dim FiArr(-1) As String
  Dim IniObj As INIDatei
  Dim pval As String = ""
  Dim bgcolor As String = ""
  Dim txtcolor As String = ""
  If InStr(Formini, "\") > 0 And FieldObjects <> "" Then
    If IO.File.Exists(Formini) Then
      IniObj = New INIDatei(Formini, False, False, Nothing)
      'we don't overwrite possible existing values:
      IniObj.DoNotRetryWhenRead = True
      IniObj.UseUniCode = True
      'at least two fields are required to exec the sync-thing:
      FiArr = Split(Trim(FieldObjects), ",")
      If FiArr.Count > 1 Then
        topid = FormGenerator.FindTopFieldObject(Formini, FiArr, pval, "", "", "")
        If topid > 0 And pval <> "" Then
          ' When the top field has no value, these defaults are what get written to all fields.
          bgcolor = IniObj.WertLesen(pval, "bgcolor", "FFFFFF", 10240, Nothing, "")
          txtcolor = IniObj.WertLesen(pval, "TextColor", "000000", 10240, Nothing, "")

          For Each p As String In FiArr
            p = Trim(p)
            'IMPORTANT: write the values for all currentfields including the top-field
            'these values will be taken if an additional field will be added through the gui
            Err.Clear()
            If CInt(p) > 0 Then
              ' With On Error Resume Next, a CInt failure inside the If condition resumes into the
              ' If body, so this Err check is what actually skips non-numeric ids such as the
              ' empty entry left by a trailing comma.
              If Err.Number = 0 Then
                IniObj.WertSchreiben(p, "bgcolor", bgcolor, "")
                IniObj.WertSchreiben(p, "TextColor", txtcolor, "")
              End If
            End If
          Next

        End If
      End If
      IniObj = Nothing
    End If
  End If

  Err.Clear()
End Sub

''' <summary>
''' Same pattern as SameBGcolor for font, fontsize, TextColor, bold, italics and justify; defaults
''' from the top field are written to every listed field.
''' </summary>
Public Shared Sub SameFont(ByRef Formini As String, ByRef actionstring As String, ByRef FieldObjects As String)
  'FieldObjects could be 10,11
  'this means we want to sync the font-properties of the fields #10 and #11
  'we don't really change here, because we don't know the parent- and the parenttype here.
  'All we can do is saving the font-properties in the .ini and the top-box fieldid


  On Error Resume Next

  Dim topid As Integer = 0
  Dim FiArr(-1) As String
  Dim tfnt As String = ""
  Dim pval As String = ""
  Dim fsize As String = ""
  Dim txtcolor As String = ""
  Dim fitalics As String = ""
  Dim fbold As String = ""
  Dim fjust As String = ""
  Dim IniObj As INIDatei
  If InStr(Formini, "\") > 0 And FieldObjects <> "" Then
    If IO.File.Exists(Formini) Then
      IniObj = New INIDatei(Formini, False, False, Nothing)
      'we don't overwrite possible existing values:
      IniObj.DoNotRetryWhenRead = True
      IniObj.UseUniCode = True
      'at least two fields are required to exec the sync-thing:
      FiArr = Split(Trim(FieldObjects), ",")
      If FiArr.Count > 1 Then
        topid = FormGenerator.FindTopFieldObject(Formini, FiArr, pval, "", "", "")
        If topid > 0 And pval <> "" Then
          tfnt = IniObj.WertLesen(pval, "font", "Raleway", 10240, Nothing, "")
          fsize = IniObj.WertLesen(pval, "fontsize", "12", 10240, Nothing, "")
          txtcolor = IniObj.WertLesen(pval, "TextColor", "000000", 10240, Nothing, "")
          fbold = IniObj.WertLesen(pval, "bold", "0", 10240, Nothing, "")
          fitalics = IniObj.WertLesen(pval, "italics", "0", 10240, Nothing, "")
          fjust = IniObj.WertLesen(pval, "justify", "0", 10240, Nothing, "")
          For Each p As String In FiArr
            p = Trim(p)
            'IMPORTANT: write the values for all currentfields including the top-field
            'these values will be taken if an additional field will be added through the gui
            Err.Clear()
            If CInt(p) > 0 Then
              If Err.Number = 0 Then
                IniObj.WertSchreiben(p, "font", tfnt, "")
                IniObj.WertSchreiben(p, "fontsize", fsize, "")
                IniObj.WertSchreiben(p, "TextColor", txtcolor, "")
                IniObj.WertSchreiben(p, "justify", fjust, "")
                IniObj.WertSchreiben(p, "italics", fitalics, "")
                IniObj.WertSchreiben(p, "bold", fbold, "")
              End If
            End If
          Next

        End If
      End If
      IniObj = Nothing
    End If
  End If

  Err.Clear()
End Sub
''' <summary>
''' Every numeric section whose page is at or after Currentpage moves up one. Example: Currentpage 2
''' and blocks on pages 1, 2, 3 give 1, 3, 4. Sections with page 0 or no page keep it.
''' </summary>
Public Shared Sub InsertPage(ByRef Formini As String, ByVal Currentpage As Integer)
  'this is called in init after a html-page-field was added and then pages-order was switched.
  'example:
  '3 pages
  'new page
  '4 pages
  'inserting should be made after the currentPage
  'if the previous operations regarding not inserting were made correctly
  'we need to increment all pages by 1 which belongs to a bigger page
  On Error Resume Next

  Dim Sarr(-1) As String
  Dim IniObj As INIDatei
  If InStr(Formini, "\") > 0 And Currentpage > 0 Then
    If IO.File.Exists(Formini) Then
      IniObj = New INIDatei(Formini, False, False, Nothing)
      'we don't overwrite possible existing values:
      IniObj.DoNotRetryWhenRead = True
      IniObj.UseUniCode = True
      Sarr = IniObj.SectionList("", Nothing)
      If Sarr.Length > 0 Then
        Dim tpage As Integer = 0
        For Each p As String In Sarr
          Err.Clear()
          If CInt(p) > 0 Then
            If Err.Number = 0 Then
              tpage = CInt(IniObj.WertLesen(p, "page", "0", 10240, Nothing, ""))
              If tpage > 0 Then
                ' If CInt on the line above fails, tpage keeps the previous section's page, so
                ' this Err check stops that stale page from being shifted and written to the wrong
                ' section.
                If Err.Number = 0 Then
                  If tpage >= Currentpage Then
                    IniObj.WertSchreiben(p, "page", CStr(tpage + 1), "")
                  End If
                End If
              End If
            End If

          End If
        Next

      End If
      IniObj = Nothing
    End If
  End If
  Err.Clear()
End Sub
Public Shared Sub rules(ByRef Formini As String)
  On Error Resume Next


  Dim rulesini As String = FormGenerator.RulesPath
  Dim copied As New Collection
  Dim acond As Object

  If InStr(Formini, "\") > 0 And InStr(rulesini, "\") > 0 Then
    If IO.File.Exists(Formini) And IO.File.Exists(rulesini) Then
      Dim INI As INIDatei
      Dim FSections() As String

      INI = New INIDatei(Formini, False, False, Nothing)
      INI.DoNotRetryWhenRead = True
      INI.UseUniCode = True
      FSections = INI.SectionList("", Nothing)
      'read our rules from rulesini
      Dim INIR As INIDatei
      Dim ARULES() As String
      INIR = New INIDatei(rulesini, False, False, Nothing)
      INIR.DoNotRetryWhenRead = True
      INIR.UseUniCode = True
      ARULES = INIR.SectionList("", Nothing)
      If ARULES.Length > 0 And FSections.Length > 0 Then
        Dim Rule As String
        Dim CValues() As String
        Dim blocktype As String
        For Each Rule In ARULES
          Rule = Trim(LCase(Rule))
          CValues = INIR.ValuePairs(Rule, "", Nothing, "=", True)
          If CValues.Length > 0 Then
            Dim acon As String = INIR.WertLesen(Rule, "condition", "", 10240, Nothing, "")
            For Each Cval As String In CValues
              ' The whole pair is lowercased, so every value written below is lowercase except
              ' font, which gets its first letter raised again ("raleway" becomes "Raleway").
              Cval = Trim(LCase(Cval))
              Dim ruleKey As String = Trim(Split(Cval, "=")(0))
              ' ruleValue is everything after the first "=", so a value that itself holds "=" stays
              ' whole.
              Dim ruleValue As String = Trim(Right(Cval, Len(Cval) - Len(ruleKey) - 1))
              If Trim(ruleKey) = "font" Then
                ruleValue = UCase(Left(ruleValue, 1)) & LCase(Right(ruleValue, Len(ruleValue) - 1))
              End If

              If ruleKey <> "condition" Then
                For Each tval As String In FSections
                  If copied.Contains(tval) = False Then
                    Err.Clear()
                    ' Only numeric sections are form blocks here; section 0 is included, unlike in
                    ' the other routines, which require ids above 0.
                    If CInt(tval) > -1 Then
                      If Err.Number = 0 Then
                        blocktype = Trim(LCase(INI.WertLesen(tval, "blocktype", "", 10240, Nothing, "")))
                        ' A rule section applies to every block whose blocktype equals the section
                        ' name, both compared trimmed and lowercase.
                        If blocktype = Rule Then
                          Select Case ruleKey
                            Case "left"
                              Err.Clear()
                              Dim _left As Double = PlainHelper.Str2Double(Trim(INI.WertLesen(tval, "left", "0", 10240, Nothing, "")), False)
                              ' A stored left of 0 or a missing left is never changed by a rule.
                              If _left > 0 And Err.Number = 0 Then
                                Dim _newvalue As Double = PlainHelper.Str2Double(ruleValue, False)
                                ' The rule value is written only when the stored value is already
                                ' close: within 1% by ratio or less than 5 apart. Example: left
                                ' 100 and rule 103 gives 97.1% but a difference of 3, so it is
                                ' written; rule 110 gives 90.9% and 10, so it is not.
                                Dim _percent As Double = (_left / _newvalue) * 100
                                If _percent > 99 And _percent < 101 Then
                                  INI.WertSchreiben(tval, ruleKey, ruleValue, "")
                                Else
                                  Dim _diff As Double = Math.Abs(_left - _newvalue)
                                  If _diff < 5 Then
                                    INI.WertSchreiben(tval, ruleKey, ruleValue, "")
                                  End If
                                End If
                              End If
                            Case "width"
                              Err.Clear()
                              Dim _width As Double = PlainHelper.Str2Double(Trim(INI.WertLesen(tval, "width", "0", 10240, Nothing, "")), False)
                              ' A stored width of 0 or a missing width is left alone; the same
                              ' tolerance as for left applies.
                              If _width > 0 And Err.Number = 0 Then
                                Dim _newvalue As Double = PlainHelper.Str2Double(ruleValue, False)
                                Dim _percent As Double = (_width / _newvalue) * 100
                                If _percent > 99 And _percent < 101 Then
                                  INI.WertSchreiben(tval, ruleKey, ruleValue, "")
                                Else
                                  Dim _diff As Double = Math.Abs(_width - _newvalue)
                                  If _diff < 5 Then
                                    INI.WertSchreiben(tval, ruleKey, ruleValue, "")
                                  End If
                                End If
                              End If
                            ' Other keys are written only to single-line blocks. A text holding
                            ' @@vblf@@, @@vbcrlf@@ or @@crlf@@ in any case counts as multi-line,
                            ' and for height so does multiline=1.
                            Case Else
                              Dim ismline As Boolean = False
                              Dim aval As String = INI.WertLesen(tval, "text", "0", 10240, Nothing, "")
                              If InStr(LCase(aval), "@@vblf@@") > 0 Then
                                ismline = True
                              End If
                              If InStr(LCase(aval), "@@vbcrlf@@") > 0 Then
                                ismline = True
                              End If
                              If InStr(LCase(aval), "@@crlf@@") > 0 Then
                                ismline = True
                              End If
                              If ruleKey = "height" Then
                                acond = INI.WertLesen(tval, "multiline", "0", 10240, Nothing, "")
                                If acond = "1" Then
                                  ismline = True
                                End If
                              End If
                              'printmode only
                              If ismline = False Then
                                INI.WertSchreiben(tval, ruleKey, ruleValue, "")
                              End If
                          End Select

                        End If
                      End If
                    End If
                  End If

                Next
              End If

            Next
          End If
        Next

      End If
      INIR = Nothing
      INI = Nothing
    End If
  End If
  Err.Clear()
End Sub


''' <summary>
''' Positive movey moves a block up, positive movex moves it right. Example: top 100, left 50, movex
''' 5, movey 10 gives top 90, left 55.
''' </summary>
Public Shared Sub moveBlocks(ByVal blocks As String, ByVal movex As String, ByVal movey As String, ByVal formID As String)
  'this moves the blocks comma delimited in @blocks.
  'we convert the strings to numbers, subtract movey from top and add movex to left.
  'for easy handling it's required to have the blocks given in the top-left order - like we're usually handling them.
  'used by the keypad-arrows.

  On Error Resume Next

  Dim copied As New Collection


  If Trim(blocks) <> "" And Trim(movex) <> "" And Trim(movey) <> "" And Trim(formID) <> "" Then
    Dim Formini As String = FormIniPath(formID)
    If Formini <> "" Then
      If IO.File.Exists(Formini) Then

        Dim BA As String() = Split(blocks, ",")
        If BA.Length > 0 Then
          Dim IniObj As INIDatei
          Dim realblock As String
          Dim newtop As Integer
          Dim newleft As Integer
          Dim otop As String
          Dim oleft As String
          IniObj = New INIDatei(Formini, False, False, Nothing)
          IniObj.DoNotRetryWhenRead = True
          IniObj.UseUniCode = True
          For Each realblock In BA
            realblock = Trim(realblock)
            Err.Clear()
            ' Ids of 0 or below, non-numeric ids and ids already moved in this call are skipped,
            ' so a repeated id moves only once.
            If CInt(realblock) > 0 And copied.Contains(realblock) = False Then
              If Err.Number = 0 Then
                copied.Add(realblock, realblock)
                otop = IniObj.WertLesen(realblock, "top", "0", 10240, Nothing, "")
                oleft = IniObj.WertLesen(realblock, "left", "0", 10240, Nothing, "")
                ' CInt rounds the result to a whole number, with halves going to the even
                ' neighbour, so 2.5 becomes 2.
                newtop = CInt(PlainHelper.Str2Double(otop, False) - PlainHelper.Str2Double(movey, False))
                newleft = CInt(PlainHelper.Str2Double(oleft, False) + PlainHelper.Str2Double(movex, False))
                IniObj.WertSchreiben(realblock, "top", CStr(newtop), "")
                IniObj.WertSchreiben(realblock, "left", CStr(newleft), "")

              End If
            End If
          Next
          IniObj = Nothing
        End If
      End If
    End If

  End If

  Err.Clear()
End Sub

#End Region



End Class

End Namespace
