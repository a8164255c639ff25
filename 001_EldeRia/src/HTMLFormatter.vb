' Simplifies an HTML string that contains mso- style properties and o:p tags, and returns the
' cleaned string. CleanUpFormHTML chains the other functions. It runs fixed string replacements,
' removes empty element pairs, unwraps span, font and similar elements while keeping their
' content, and strips class attributes and listed style properties. It then repeats the
' empty-element and empty-style passes. Every function is Shared, takes and returns a string,
' keeps no state, and runs under On Error Resume Next, so a failing statement is skipped and the
' partly edited text is returned. Loops that repeat a single-pass helper stop after 100 passes.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Xml.Xpath

Public Class HTMLFormatter

    ''' <summary>
    ''' Runs every cleanup step in a fixed order, each step taking the previous step's output. Later
    ''' steps rely on earlier ones: the bare-tag unwrapping only matches tags whose empty style
    ''' attributes were already collapsed, and the second round of empty-pair removal catches
    ''' elements emptied by the style and class stripping.
    ''' </summary>
    Public Shared Function CleanUpFormHTML(ByVal InputHTML As String) As String
        ' Any runtime error skips to the next statement, so a failing step leaves sHTML as it was
        ' before that step and the function still returns a string.
        On Error Resume Next

        Dim sHTML As String
        Dim sHTMLout As String
        Dim sTemp1 As String
        Dim sExpression As String, sFind As String

        sTemp1 = InputHTML
        sHTML = sTemp1
        sHTMLout = sHTML

        ' Change align='center' style='' to align='center'

        sHTML = Replace(sHTML, Replace("align='center' style='text-align:center'", "'", Chr(34)), Replace("align='center'", "'", Chr(34)))
        sHTML = Replace(sHTML, Replace("align='right' style='text-align:right'", "'", Chr(34)), Replace("align='right'", "'", Chr(34)))
        sHTML = Replace(sHTML, Replace("align='left' style='text-align:left'", "'", Chr(34)), Replace("align='left'", "'", Chr(34)))
        ' Closing tags written with a space are normalised first so the exact "</p>", "</i>" and
        ' "</b>" patterns used later can find them.
        sHTML = Replace(sHTML, "</ p>", "</p>")
        sHTML = Replace(sHTML, "</ i>", "</i>")
        sHTML = Replace(sHTML, "</ b>", "</b>")
        ' The fused fragment "</b<b>" becomes a space, so the two pieces of text it separated stay
        ' apart.
        sHTML = Replace(sHTML, "</b<b>", " ")
        sHTML = Replace(sHTML, "</i<i>", " ")
        sHTML = Replace(sHTML, "</p<p>", " ")
        ' Empty style attributes are collapsed to bare tags here because RemoveIllegalObjects with
        ' SimpleTagOnly True only recognises the exact form "<p>".
        sHTML = Replace(sHTML, Replace("<p style=''>", "'", Chr(34)), "<p>")
        sHTML = Replace(sHTML, Replace("<b style=''>", "'", Chr(34)), "<b>")
        sHTML = Replace(sHTML, Replace("<i style=''>", "'", Chr(34)), "<i>")
        sHTML = Replace(sHTML, Replace("<span style=''>", "'", Chr(34)), "<span>")
        sHTML = Replace(sHTML, Replace("<o style=''>", "'", Chr(34)), "<o>")
        ' Line breaks and horizontal rules are dropped in every spelling listed, with no
        ' replacement text.
        sHTML = Replace(sHTML, "<br>", "")
        sHTML = Replace(sHTML, "<hr>", "")
        sHTML = Replace(sHTML, "</br>", "")
        sHTML = Replace(sHTML, "</hr>", "")
        sHTML = Replace(sHTML, "<br />", "")
        sHTML = Replace(sHTML, "<hr />", "")
        ' Removing "</p><p>" joins adjacent paragraphs: "<p>a</p><p>b</p>" becomes "<p>ab</p>".
        sHTML = Replace(sHTML, "<p></p>", "")
        sHTML = Replace(sHTML, "</p><p>", "")
        sHTML = Replace(sHTML, "<i></i>", "")
        sHTML = Replace(sHTML, "<b></b>", "")

        sHTML = RemoveEmptyTags(sHTML)

        ' "p" uses SimpleTagOnly True, so only bare <p>…</p> pairs are unwrapped. The other names
        ' use False, so an opening tag with attributes or a colon, such as <span style="x"> or
        ' <o:p>, is first rewritten to the bare form and then unwrapped.
        sHTML = RemoveIllegalObjects(sHTML, "p", True)
        sHTML = RemoveIllegalObjects(sHTML, "span", False)
        sHTML = RemoveIllegalObjects(sHTML, "o", False)
        sHTML = RemoveIllegalObjects(sHTML, "font", False)
        sHTML = RemoveIllegalObjects(sHTML, "sp1", False)
        ' With no third argument RemoveItemFromTag strips the class attribute, e.g. <p class="x"
        ' style="y"> becomes <p style="y">.
        sHTML = RemoveItemFromTag(sHTML, "b")
        sHTML = RemoveItemFromTag(sHTML, "p")
        sHTML = RemoveItemFromTag(sHTML, "i")
        sHTML = RemoveItemFromTag(sHTML, "o")
        ' Property names are found as substrings of the style value, so "margin" also matches
        ' inside a "margin-left:…" entry and removes that whole entry.
        sHTML = RemoveStyleItem(sHTML, "b", "text-indent")
        sHTML = RemoveStyleItem(sHTML, "b", "text-align")
        sHTML = RemoveStyleItem(sHTML, "b", "margin-left")
        sHTML = RemoveStyleItem(sHTML, "b", "margin-top")
        sHTML = RemoveStyleItem(sHTML, "b", "margin-right")
        sHTML = RemoveStyleItem(sHTML, "b", "margin-bottom")
        sHTML = RemoveStyleItem(sHTML, "b", "margin")
        sHTML = RemoveStyleItem(sHTML, "b", "mso-layout-grid-align")
        sHTML = RemoveStyleItem(sHTML, "b", "text-autospace")
        sHTML = RemoveStyleItem(sHTML, "b", "line-height")
        sHTML = RemoveStyleItem(sHTML, "b", "font-variant-numeric")
        sHTML = RemoveStyleItem(sHTML, "b", "font-variant-east-asian")
        sHTML = RemoveStyleItem(sHTML, "b", "font-stretch")
        sHTML = RemoveStyleItem(sHTML, "b", "display")

        sHTML = RemoveStyleItem(sHTML, "i", "text-align")
        sHTML = RemoveStyleItem(sHTML, "i", "line-height")
        sHTML = RemoveStyleItem(sHTML, "i", "text-indent")
        sHTML = RemoveStyleItem(sHTML, "i", "margin-left")
        sHTML = RemoveStyleItem(sHTML, "i", "margin-top")
        sHTML = RemoveStyleItem(sHTML, "i", "margin-right")
        sHTML = RemoveStyleItem(sHTML, "i", "margin-bottom")
        sHTML = RemoveStyleItem(sHTML, "i", "margin")
        sHTML = RemoveStyleItem(sHTML, "i", "font-variant-numeric")
        sHTML = RemoveStyleItem(sHTML, "i", "font-variant-east-asian")
        sHTML = RemoveStyleItem(sHTML, "i", "font-stretch")
        sHTML = RemoveStyleItem(sHTML, "i", "display")
        sHTML = RemoveStyleItem(sHTML, "i", "mso-layout-grid-align")
        sHTML = RemoveStyleItem(sHTML, "i", "text-autospace")
        sHTML = RemoveStyleItem(sHTML, "p", "margin-left")
        sHTML = RemoveStyleItem(sHTML, "p", "margin-top")
        sHTML = RemoveStyleItem(sHTML, "p", "margin-right")
        sHTML = RemoveStyleItem(sHTML, "p", "margin-bottom")
        sHTML = RemoveStyleItem(sHTML, "p", "margin")
        sHTML = RemoveStyleItem(sHTML, "p", "text-indent")
        sHTML = RemoveStyleItem(sHTML, "p", "line-height")
        sHTML = RemoveStyleItem(sHTML, "p", "font-variant-numeric")
        sHTML = RemoveStyleItem(sHTML, "p", "font-variant-east-asian")
        sHTML = RemoveStyleItem(sHTML, "p", "font-stretch")
        sHTML = RemoveStyleItem(sHTML, "p", "display")
        sHTML = RemoveStyleItem(sHTML, "p", "mso-layout-grid-align")
        sHTML = RemoveStyleItem(sHTML, "p", "text-autospace")
        ' mso-list and tab-stops are removed from b, p and i alike.
        sHTML = RemoveStyleItem(sHTML, "b", "mso-list")
        sHTML = RemoveStyleItem(sHTML, "p", "mso-list")
        sHTML = RemoveStyleItem(sHTML, "i", "mso-list")
        sHTML = RemoveStyleItem(sHTML, "b", "tab-stops")
        sHTML = RemoveStyleItem(sHTML, "p", "tab-stops")
        sHTML = RemoveStyleItem(sHTML, "i", "tab-stops")

        ' Stripping classes and style entries can leave empty elements and style="" attributes.
        ' This group therefore runs again, and it runs twice, so a pair exposed by collapsing an
        ' empty style is also removed.
        sHTML = Replace(sHTML, "<p></p>", "")
        sHTML = Replace(sHTML, "</p><p>", "")
        sHTML = Replace(sHTML, "<i></i>", "")
        sHTML = Replace(sHTML, "</i><i>", "")
        sHTML = Replace(sHTML, "<b></b>", "")
        sHTML = Replace(sHTML, "</b><b>", "")
        sHTML = Replace(sHTML, Replace("<br style=''>", "'", Chr(34)), "<br>")
        sHTML = Replace(sHTML, Replace("<hr style=''>", "'", Chr(34)), "<hr>")
        sHTML = Replace(sHTML, Replace("<p style=''>", "'", Chr(34)), "<p>")
        sHTML = Replace(sHTML, Replace("<b style=''>", "'", Chr(34)), "<b>")
        sHTML = Replace(sHTML, Replace("<i style=''>", "'", Chr(34)), "<i>")
        sHTML = Replace(sHTML, Replace("<span style=''>", "'", Chr(34)), "<span>")
        sHTML = Replace(sHTML, Replace("<o style=''>", "'", Chr(34)), "<o>")
        sHTML = Replace(sHTML, "<p></p>", "")
        sHTML = Replace(sHTML, "</p><p>", "")
        sHTML = Replace(sHTML, "<i></i>", "")
        sHTML = Replace(sHTML, "</i><i>", "")
        sHTML = Replace(sHTML, "<b></b>", "")
        sHTML = Replace(sHTML, "</b><b>", "")

        ' The o:p markers are removed as text; any content between them stays.
        sHTML = Replace(sHTML, "<o:p>", "")
        sHTML = Replace(sHTML, "</o:p>", "")
        sHTML = Replace(sHTML, Replace("align='center' style='text-align:center'", "'", Chr(34)), Replace("align='center'", "'", Chr(34)))
        sHTML = Replace(sHTML, Replace("align='right' style='text-align:right'", "'", Chr(34)), Replace("align='right'", "'", Chr(34)))
        sHTML = Replace(sHTML, Replace("align='left' style='text-align:left'", "'", Chr(34)), Replace("align='left'", "'", Chr(34)))

        ' Both replacements are global. When an opening <p style="mso-"> and any "</p>" exist,
        ' every such opener and every "</p>" in the text is removed.
        sFind = Replace("<p style='mso-'>", "'", Chr(34))
        sExpression = "</p>"
        If (sHTML.Contains(sFind)) Then
            If (sHTML.Contains(sExpression)) Then
                sHTML = Replace(sHTML, sFind, "")
                sHTML = Replace(sHTML, sExpression, "")
            End If
        End If

        ' Same rule for <i style="mso-">: every "</i>" in the text goes with it.
        sFind = Replace("<i style='mso-'>", "'", Chr(34))
        sExpression = "</i>"
        If (sHTML.Contains(sFind)) Then
            If (sHTML.Contains(sExpression)) Then
                sHTML = Replace(sHTML, sFind, "")
                sHTML = Replace(sHTML, sExpression, "")
            End If
        End If

        ' The attribute is removed with its leading space, so <script language="JavaScript">
        ' becomes <script>.
        sFind = Replace(" language='JavaScript'", "'", Chr(34))
        sHTML = Replace(sHTML, sFind, "")

        ' A final pass catches pairs emptied by the replacements above.
        sHTML = RemoveEmptyTags(sHTML)

        Err.Clear()
        sHTMLout = sHTML
        Return sHTMLout
    End Function

    ''' <summary>
    ''' Deletes every opening tag that is followed directly by its closing tag. It scans "&lt;"
    ''' positions left to right and rescans from the start after each removal. The scan stops after
    ''' 100 steps.
    ''' </summary>
    Private Shared Function RemoveEmptyTags(ByVal InputHTML As String) As String
        On Error Resume Next
        Dim sHTML As String
        Dim sHTMLout As String
        Dim sTemp1 As String
        Dim i As Integer

        sTemp1 = InputHTML
        sHTML = sTemp1
        sHTMLout = sHTML

        ' i is the position of the last "<" examined; -1 makes the first IndexOf start at index 0.
        i = -1

        If (InStr(sTemp1, ">") > 0) And (InStr(sTemp1, "<") > 0) Then
            For j As Integer = 1 To 100
                If (InStr(sTemp1, ">") > 0) And (InStr(sTemp1, "<") > 0) Then
                    ' IndexOf is 0-based while Mid is 1-based, which is why the Mid calls below
                    ' add 1 to the start.
                    Dim beg As Integer = sTemp1.IndexOf("<", i + 1)

                    If (beg > i And beg > -1) Then
                        i = beg

                        Dim en As Integer = sTemp1.IndexOf(">", beg + 1)

                        ' ret is the whole tag from "<" through ">": with beg 4 and en 6, Mid(s,
                        ' 5, 3) gives "<b>".
                        Dim ret As String = Mid(sTemp1, beg + 1, en - beg + 1)

                        ' i already equals beg, so the next search starts just after this end tag.
                        If (Mid(ret, 2, 1) = "/") Then
                            ' Do nothing if found just the end tag
                        Else
                            Dim sEndTag As String
                            Dim sFullTag As String

                            Dim IsThereASpaceAfterTheTagName As Integer = sTemp1.IndexOf(" ", beg + 1)
                            ' If a space comes before the ">", the tag name ends at the space
                            ' instead, so attributes are not part of the name.
                            If (IsThereASpaceAfterTheTagName > -1 And IsThereASpaceAfterTheTagName < en) Then
                                en = IsThereASpaceAfterTheTagName
                            End If

                            ' sTagName keeps the "<": <b class="x"> gives "<b".
                            Dim sTagName As String = Mid(sTemp1, beg + 1, en - beg)

                            ' Only the first character after "<" is used, so "<b" gives "</b>".
                            sEndTag = "</" & Mid(sTagName, 2, 1) & ">"

                            ' The pair must match character for character, attributes included,
                            ' e.g. <b class="x"></b>.
                            sFullTag = ret & sEndTag

                            ' All identical empty pairs go at once. i is reset because a removal
                            ' can empty its parent: <i><b></b></i> becomes <i></i>, which the
                            ' rescan then finds.
                            If (InStr(sTemp1, sFullTag) > 0) Then
                                sTemp1 = Replace(sTemp1, sFullTag, "")
                                sHTML = sTemp1
                                i = -1
                            Else
                                ' Not empty: i moves past the tag text before the next search.
                                i = i + Len(ret)
                            End If
                        End If

                        Err.Clear()
                    Else
                        Exit For
                    End If

                Else
                    Exit For
                End If
            Next
        End If

        Err.Clear()
        sHTMLout = sHTML
        Return sHTMLout
    End Function

    ''' <summary>
    ''' Repeats RemoveStyleItem_simple, which removes at most one matching entry per call. The loop
    ''' continues while style=" appears anywhere in the text (case-insensitive), so it stops early
    ''' only when no style attribute is left. Otherwise it ends at the 100-pass cap.
    ''' </summary>
    Private Shared Function RemoveStyleItem(ByVal InputHTML As String, ByVal TagName As String, ByVal StyleName As String) As String
        On Error Resume Next
        Dim sHTML As String
        Dim sTemp1 As String
        Dim sHTMLout As String
        Dim sStyle As String

        sTemp1 = InputHTML
        sHTML = sTemp1

        sStyle = "style"
        sHTMLout = sHTML

        If (InStr(LCase(sTemp1), LCase(Trim(sStyle)) & "=""") > 0) Then
            For i As Integer = 1 To 100
                If (InStr(LCase(sTemp1), LCase(Trim(sStyle)) & "=""") > 0) Then
                    sTemp1 = RemoveStyleItem_simple(sTemp1, TagName, StyleName)
                    sHTML = sTemp1
                Else
                    Exit For
                End If
            Next
        End If

        Err.Clear()
        sHTMLout = sHTML
        Return sHTMLout
    End Function

    ''' <summary>
    ''' One pass. It takes the first "&lt;TagName " tag in the text, isolates its style="…" value,
    ''' and deletes the first entry whose text contains StyleName. The changed tag is then written
    ''' back everywhere that tag text occurs.
    ''' </summary>
    Private Shared Function RemoveStyleItem_simple(ByVal InputHTML As String, ByVal TagName As String, ByVal StyleName As String) As String
        On Error Resume Next
        Dim sTemp1 As String
        Dim sHTMLout As String
        Dim sStyle As String
        Dim sHTML As String

        sTemp1 = InputHTML
        sHTML = sTemp1

        sStyle = "style"
        sHTMLout = sHTML

        If (InStr(LCase(sHTML), LCase(Trim(sStyle)) & "=""") > 0) Then
            ' Remove style items for tag <TagName>
            Dim beg As Integer = sHTML.IndexOf("<" & TagName & " ")

            If (beg > -1) Then
                Dim en As Integer = sHTML.IndexOf(">", beg)

                If (en > -1 And en > beg) Then

                    ' ret is that opening tag from "<" through the first ">".
                    Dim ret As String = Mid(sHTML, beg + 1, en - beg + 1)

                    If (Trim(ret) <> "") Then

                        If (InStr(ret, Chr(34)) > 0) Then
                            ' The IndexOf result is stored as text and turned back into a number
                            ' by CDbl. It is -1 when the tag has no style attribute. It cannot be
                            ' 0, because ret begins with "<".
                            Dim styleattrloc As String = ret.ToLower.IndexOf(LCase(Trim(sStyle)) & "=""")

                            If (CDbl(styleattrloc) > 0) Then
                                ' For ret <b class="x" style="margin:0; color:red">, this gives
                                ' the tail style="margin:0; color:red">, and the Split below drops
                                ' the ">".
                                Dim sStylePathB4 As String = Microsoft.VisualBasic.Right(ret, Len(ret) - CDbl(styleattrloc))

                                If (InStr(sStylePathB4, Chr(34)) > 0) Then
                                    If (InStr(sStylePathB4, ">") > 0) Then
                                        sStylePathB4 = Split(sStylePathB4, ">")(0)
                                    End If

                                    Dim q, q2 As Integer

                                    Dim sOriginalStylePathB4 As String
                                    sOriginalStylePathB4 = sStylePathB4

                                    ' The first and second double quotes bound the value, so
                                    ' Left(…, q2 + 1) keeps style="margin:0; color:red" and drops
                                    ' any attribute after it.
                                    q = sStylePathB4.IndexOf(Chr(34))
                                    q2 = sStylePathB4.IndexOf(Chr(34), q + 1)

                                    If (q2 > 0 And q2 > q) Then
                                        sStylePathB4 = Microsoft.VisualBasic.Left(sStylePathB4, q2 + 1)
                                        ' Only style="..." is replaced in the tag below, so the
                                        ' attributes after it stay.
                                        sOriginalStylePathB4 = sStylePathB4

                                        Dim styleitemloc As Integer

                                        If (Trim(sStylePathB4) <> "") Then

                                            ' StyleName is not lowercased here, so callers pass
                                            ' lowercase names.
                                            styleitemloc = sStylePathB4.ToLower.IndexOf(StyleName)
                                            ' margin : is bug: not margin-left

                                            If (styleitemloc > -1) Then

                                                Dim sStyleItemBegining As String
                                                ' From the property name to the end of the
                                                ' attribute, e.g. margin:0; color:red".
                                                sStyleItemBegining = Microsoft.VisualBasic.Right(sStylePathB4, Len(sStylePathB4) - styleitemloc)

                                                Dim bStyleItemRemoved As Boolean
                                                bStyleItemRemoved = False

                                                ' An entry ends at the first ";". Without one it is
                                                ' the last entry and ends at the closing quote:
                                                ' color:red" gives color:red.
                                                If (InStr(sStyleItemBegining, ";") > 0) Then
                                                    sStyleItemBegining = Split(sStyleItemBegining, ";")(0)
                                                    bStyleItemRemoved = True

                                                Else
                                                    If (InStr(sStyleItemBegining, Chr(34)) > 0) Then
                                                        sStyleItemBegining = Split(sStyleItemBegining, Chr(34))(0)
                                                        bStyleItemRemoved = True
                                                    End If
                                                End If

                                                If (bStyleItemRemoved = True) Then
                                                    ' The entry is removed first with a leading space
                                                    ' and its ";", then with ";", then alone. Spaces and
                                                    ' doubled semicolons are then collapsed. Example:
                                                    ' style="margin:0; color:red" becomes style="
                                                    ' color:red".
                                                    sStylePathB4 = Replace(sStylePathB4, " " & sStyleItemBegining & ";", "")
                                                    sStylePathB4 = Replace(sStylePathB4, sStyleItemBegining & ";", "")
                                                    sStylePathB4 = Replace(sStylePathB4, sStyleItemBegining, "")
                                                    sStylePathB4 = Replace(sStylePathB4, "   ", " ")
                                                    sStylePathB4 = Replace(sStylePathB4, "  ", " ")
                                                    sStylePathB4 = Replace(sStylePathB4, "; ;", ";")
                                                    sStylePathB4 = Replace(sStylePathB4, ";;", ";")

                                                    ' The new style text replaces the old inside ret,
                                                    ' then ret is replaced across the whole text, so
                                                    ' every identical tag changes too.
                                                    Dim sNextStyleLine As String = Replace(ret, sOriginalStylePathB4, sStylePathB4)
                                                    sTemp1 = Replace(sTemp1, ret, sNextStyleLine)

                                                    sHTML = sTemp1
                                                End If

                                                Err.Clear()
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            End If
        End If
        Err.Clear()
        sHTMLout = sHTML
        Return sHTMLout
    End Function

    ''' <summary>
    ''' Same loop shape as RemoveStyleItem. It repeats RemoveItemFromTag_simple while ItemName="
    ''' appears anywhere in the text, up to 100 passes. ItemName defaults to "class".
    ''' </summary>
    Private Shared Function RemoveItemFromTag(ByVal InputHTML As String, ByVal TagName As String, Optional ByVal ItemName As String = "class") As String
        On Error Resume Next
        Dim sTemp1 As String
        Dim sHTMLout As String
        Dim sHTML As String

        sTemp1 = InputHTML
        sHTML = sTemp1

        sHTMLout = sHTML

        If (InStr(LCase(sTemp1), LCase(Trim(ItemName)) & "=""") > 0) Then
            For i As Integer = 1 To 100
                If (InStr(LCase(sTemp1), LCase(Trim(ItemName)) & "=""") > 0) Then
                    sTemp1 = RemoveItemFromTag_simple(sTemp1, TagName, ItemName)
                    sHTML = sTemp1
                Else
                    Exit For
                End If
            Next
        End If

        Err.Clear()
        sHTMLout = sHTML
        Return sHTMLout
    End Function

    ''' <summary>
    ''' One pass: removes the whole ItemName="…" attribute, value included, from the first
    ''' "&lt;TagName " tag and writes the tag back wherever that tag text occurs.
    ''' </summary>
    Private Shared Function RemoveItemFromTag_simple(ByVal InputHTML As String, ByVal TagName As String, Optional ByVal ItemName As String = "class") As String
        On Error Resume Next
        Dim sTemp1 As String
        Dim sHTMLout As String
        Dim sHTML As String

        sTemp1 = InputHTML
        sHTML = sTemp1

        sHTMLout = sHTML

        If (InStr(LCase(sHTML), LCase(Trim(ItemName)) & "=""") > 0) Then
            ' Remove style items for tag <TagName>  '!make sure whitespace before tag name
            Dim beg As Integer = sHTML.IndexOf("<" & TagName & " ")

            If (beg > -1) Then
                Dim en As Integer = sHTML.IndexOf(">", beg)

                If (en > -1 And en > beg) Then

                    Dim ret As String = Mid(sHTML, beg + 1, en - beg + 1)

                    If (Trim(ret) <> "") Then

                        If (InStr(ret, Chr(34)) > 0) Then
                            ' Text holding an IndexOf result, converted by CDbl below; -1 when the
                            ' tag lacks the attribute.
                            Dim curloc As String = ret.ToLower.IndexOf(LCase(Trim(ItemName)) & "=""")

                            If (CDbl(curloc) > 0) Then
                                ' For <p class="MsoNormal" style="x">, the tail is
                                ' class="MsoNormal" style="x">. The Split and the quote cut below
                                ' reduce it to class="MsoNormal".
                                Dim sStylePathB4 As String = Microsoft.VisualBasic.Right(ret, Len(ret) - CDbl(curloc))

                                If (InStr(sStylePathB4, Chr(34)) > 0) Then
                                    If (InStr(sStylePathB4, ">") > 0) Then
                                        sStylePathB4 = Split(sStylePathB4, ">")(0)
                                    End If

                                    Dim q, q2 As Integer

                                    q = sStylePathB4.IndexOf(Chr(34))
                                    q2 = sStylePathB4.IndexOf(Chr(34), q + 1)

                                    If (q2 > 0 And q2 > q) Then
                                        sStylePathB4 = Microsoft.VisualBasic.Left(sStylePathB4, q2 + 1)
                                        If (Trim(sStylePathB4) <> "") Then
                                            Dim sStyleAfter As String
                                            Dim sStyleNext As String

                                            sStyleAfter = ret

                                            ' Trying the leading-space form first avoids a double
                                            ' space: <p class="MsoNormal" style="x"> becomes <p
                                            ' style="x">. The other two forms cover the attribute
                                            ' elsewhere in the tag.
                                            sStyleAfter = Replace(sStyleAfter, " " & sStylePathB4, "")
                                            sStyleAfter = Replace(sStyleAfter, sStylePathB4 & " ", "")
                                            sStyleAfter = Replace(sStyleAfter, sStylePathB4, "")

                                            ' Replace is global, so identical tags elsewhere lose
                                            ' the attribute in the same pass.
                                            sStyleNext = Replace(sTemp1, ret, sStyleAfter)

                                            sTemp1 = sStyleNext
                                            sHTML = sTemp1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
        sHTMLout = sHTML
        Return sHTMLout
    End Function

    ' Doesn't work if no starting tag; must have starting tag.
    Public Shared Function RemoveIllegalObjects(ByVal InputHTML As String, ByVal TagName As String, Optional ByVal SimpleTagOnly As Boolean = True) As String
        ' Removes the opening and closing tags of TagName elements and keeps their content:
        ' "x<p>ab</p>y" becomes "xaby". Unwrapping is one pair per RemoveIllegalObjects_simple
        ' call, repeated here up to 100 times. Nothing runs unless both an opening and a closing
        ' tag are present.
        On Error Resume Next
        Dim bStartAndEndTagFound As Boolean
        Dim sHTML As String
        Dim sTemp1, sTempHTML As String
        Dim sHTMLout As String

        sTemp1 = InputHTML
        sTempHTML = InputHTML
        bStartAndEndTagFound = False
        sHTML = sTemp1
        sHTMLout = sHTML

        If (SimpleTagOnly = True) Then
            ' The input is lowercased but TagName is not, so callers pass lowercase names.
            If (InStr(LCase(InputHTML), "<" & TagName & ">") > 0 And InStr(LCase(InputHTML), "</" & TagName & ">") > 0) Then
                For i As Integer = 1 To 100
                    Dim sTempHTMLb4 = sTempHTML
                    sTempHTML = RemoveIllegalObjects_simple(sTempHTML, TagName, SimpleTagOnly)
                    ' An unchanged pass means nothing more could be unwrapped, so the loop stops.
                    If (sTempHTML = sTempHTMLb4) Then
                        bStartAndEndTagFound = True
                    End If

                    If (InStr(LCase(sTempHTML), "<" & TagName & ">") > 0 And InStr(LCase(sTempHTML), "</" & TagName & ">") > 0) Then

                    Else
                        bStartAndEndTagFound = True
                    End If

                    If (bStartAndEndTagFound = True) Then
                        Exit For
                    End If
                Next
            End If
        Else
            ' Here the opening tag must carry attributes ("<span ") or a colon ("<o:").
            If ((InStr(LCase(InputHTML), "<" & TagName & " ") > 0 And InStr(LCase(InputHTML), "</" & TagName & ">") > 0) Or (InStr(LCase(InputHTML), "<" & TagName & ":") > 0 And InStr(LCase(InputHTML), "</" & TagName & ">") > 0)) Then
                For i As Integer = 1 To 100
                    Dim sTempHTMLb4 = sTempHTML
                    sTempHTML = RemoveIllegalObjects_simple(sTempHTML, TagName, SimpleTagOnly)
                    If (sTempHTML = sTempHTMLb4) Then
                        bStartAndEndTagFound = True
                    End If

                    ' This check reads InputHTML, which the loop does not change, so this loop
                    ' ends on an unchanged pass or after 100.
                    If ((InStr(LCase(InputHTML), "<" & TagName & " ") > 0 And InStr(LCase(InputHTML), "</" & TagName & ">") > 0) Or (InStr(LCase(InputHTML), "<" & TagName & ":") > 0 And InStr(LCase(InputHTML), "</" & TagName & ">") > 0)) Then
                    Else
                        bStartAndEndTagFound = True
                    End If

                    If (bStartAndEndTagFound = True) Then
                        Exit For
                    End If
                Next
            End If
        End If



        If (sTempHTML <> sTemp1) Then
            sTemp1 = sTempHTML
        End If

        sHTML = sTemp1
        sHTMLout = sHTML

        Err.Clear()
        sHTMLout = sHTML
        Return sHTMLout
    End Function

    ' Doesn't work if no starting tag; must have starting tag.
    Private Shared Function RemoveIllegalObjects_simple(ByVal InputHTML As String, ByVal TagName As String, Optional ByVal SimpleTagOnly As Boolean = True) As String
        ' One pass. It normalises TagName, optionally rewrites the first attributed or colon
        ' opening tag to the bare form, removes self-closing forms, and unwraps the first bare
        ' opening tag together with the next closing tag. It then collapses empty style attributes
        ' and strips the class attribute of that tag name.
        On Error Resume Next
        Dim bStartAndEndTagFound As Boolean
        bStartAndEndTagFound = False
        Dim sHTML As String
        Dim sTemp1 As String
        Dim sHTMLout As String

        sTemp1 = InputHTML
        sHTML = sTemp1

        sHTMLout = sHTML

        ' remove < > if they are included by mistake
        TagName = LCase(Trim(Replace(TagName, "<", "")))
        TagName = LCase(Trim(Replace(TagName, ">", "")))

        ' lowercase and trim
        TagName = LCase(Trim(TagName))

        If (TagName <> "") Then

            ' make sure this works for opening tag that has spaces after tag name <ID attr1="">
            If (SimpleTagOnly = False) Then
                ' The first opening tag with attributes, e.g. <span style="x">, or with a colon,
                ' e.g. <o:p> for "o", is replaced everywhere by the bare form and then treated as
                ' bare.
                Dim curloc As Integer = InputHTML.ToLower.IndexOf("<" & TagName & " ")

                ' test for these other cases
                If (curloc < 0) Then
                    curloc = InputHTML.ToLower.IndexOf("<" & TagName & ":")
                End If

                If (curloc > -1) Then
                    Dim en As Integer = InputHTML.ToLower.IndexOf(">", curloc)

                    If (en > -1 And en > curloc) Then

                        Dim ret As String = Mid(InputHTML, curloc + 1, en - curloc + 1)

                        If (Trim(ret) <> "") Then
                            InputHTML = Replace(InputHTML, ret, "<" & TagName & ">")
                            SimpleTagOnly = True
                            Err.Clear()
                        End If
                    End If
                End If
            End If

            ' Self-closing forms have no content to keep, so they are simply deleted.
            If (InStr(LCase(InputHTML), "<" & LCase(TagName) & " />") > 0) Then
                InputHTML = Replace(InputHTML, "<" & LCase(TagName) & " />", "")
            End If

            If (InStr(LCase(InputHTML), "<" & LCase(TagName) & "/>") > 0) Then
                InputHTML = Replace(InputHTML, "<" & LCase(TagName) & "/>", "")
            End If

            If ((InStr(LCase(InputHTML), "<" & TagName & ">") > 0) And (InStr(LCase(InputHTML), "</" & TagName & ">") > 0)) Then

                Dim m As Integer = -1
                Dim itemfound As Integer = 0

                For d As Integer = 1 To 100
                    ' m is the last match position, starting at -1; each search begins after it.
                    Dim beg As Integer = InputHTML.ToLower.IndexOf("<" & TagName, m + 1)

                    If (beg > m) Then
                        m = beg
                        itemfound += 1
                        ' Takes "<", the name and one more character. This equals the bare tag
                        ' only when that character is ">": for "p", <pre> gives "<pr" and is
                        ' passed over.
                        Dim ret As String = Mid(InputHTML, beg + 1, 2 + Len(TagName))

                        If (Left(ret, 1) = "<" And Right(ret, 1) = ">") Then

                            ' With "x<p>ab</p>y" and beg 1, first_part is "x" and str3 is the text
                            ' after the opening tag, "ab</p>y" (length 7 - 1 - 2 - 1 = 3 removed).
                            Dim first_part As String = Microsoft.VisualBasic.Left(InputHTML, beg)

                            Dim str3 As String = Microsoft.VisualBasic.Right(InputHTML, Len(InputHTML) - Len(first_part) - 2 - Len(TagName))
                            Dim next_part As String = str3

                            For i As Integer = 1 To 100
                                ' Looking for the end tag
                                Dim curloc2 As Integer = next_part.ToLower.IndexOf("</" & TagName & ">")

                                If (curloc2 > -1) Then
                                    Err.Clear()
                                    ' curloc2 is 2, so the text before the end tag is "ab". The
                                    ' text after it is Right(str3, 7 - 2 - 3 - 1) = "y".
                                    Dim next_part_B4_end_tag As String = Microsoft.VisualBasic.Left(str3, curloc2)
                                    Dim next_part_After_end_tag As String = Microsoft.VisualBasic.Right(str3, Len(str3) - Len(next_part_B4_end_tag) - 3 - Len(TagName))

                                    ' The result is built from InputHTML, which already holds the
                                    ' rewritten opening tags and the self-closing removals above.
                                    ' When no pair is unwrapped, sTemp1 keeps the text as it was
                                    ' passed in.
                                    sTemp1 = first_part & next_part_B4_end_tag & next_part_After_end_tag
                                    bStartAndEndTagFound = True
                                Else
                                    bStartAndEndTagFound = True
                                    Exit For
                                End If
                            Next
                        Else
                            ' not the tag we're looking for
                        End If

                    Else
                        ' no item found;
                        Exit For
                    End If

                    ' Only one pair is unwrapped per call; the caller's loop repeats the call.
                    If (bStartAndEndTagFound = True) Then
                        Exit For
                    End If
                Next

            End If
        End If
        ' Removing class can leave an empty style: <p class="x" style=""> becomes <p style="">.
        ' That is why the collapse to <p> runs both before and after RemoveItemFromTag.
        sTemp1 = Replace(sTemp1, Replace("<" & TagName & " style=''>", "'", Chr(34)), "<" & TagName & ">")

        sTemp1 = RemoveItemFromTag(sTemp1, TagName)
        sTemp1 = Replace(sTemp1, Replace("<" & TagName & " style=''>", "'", Chr(34)), "<" & TagName & ">")

        sHTML = sTemp1

        sHTMLout = sHTML

        Err.Clear()
        sHTMLout = sHTML
        Return sHTMLout
    End Function


End Class
