' Edits a block layout kept in an INI file, where each numeric section is one block holding values
' such as page, top, left, width, height, text, blocktype, table and groupid. Each shared routine
' acts only when the Formini path contains a backslash and the file exists, and it goes through
' INIDatei with Unicode on and read retries off. The routines can delete blocks by page or by an
' id list, fold selected text blocks into one, or mark selected blocks as a table whose blocks are
' grouped into rows by vertical overlap. Every routine runs under On Error Resume Next and clears
' Err before returning, so a bad value skips a step instead of raising to the caller. The routines
' share no state: each opens its own INIDatei and works only from the file and its arguments.
Imports System.IO
Imports EldeRia.EldeRia.Plain2PDF
Imports System.Xml.XPath
Imports System.Windows.Forms

Namespace EldeRia

Partial Public Class FormGenerator

    ''' <summary>
    ''' Removes every block on Currentpage and moves blocks on later pages down by one, so deleting
    ''' page 2 removes the page 2 blocks, turns page 3 into page 2 and leaves page 1 alone.
    ''' </summary>
    Public Shared Sub DeletePage(ByRef Formini As String, ByVal Currentpage As Integer)
        On Error Resume Next
        Dim elemente() As String = {}
        ' A page number of zero or less does nothing; pages count from 1.
        If InStr(Formini, "\") > 0 And Currentpage > 0 Then


            If System.IO.File.Exists(Formini) Then

                Dim iniDat As New INIDatei(Formini)
                iniDat.DoNotRetryWhenRead = True
                iniDat.UseUniCode = True
                elemente = iniDat.SectionList
                If elemente.Length > 0 Then
                    Dim ret As Integer
                    For Each s As String In elemente
                        ' Clearing Err before CInt lets the Err.Number test below skip a section
                        ' name that CInt cannot convert, instead of treating it as a block.
                        Err.Clear()
                        If CInt(s) > 0 Then
                            If Err.Number = 0 Then
                                ' A block with no page value reads as "0" and is left untouched by
                                ' the ret > 0 test.
                                ret = CInt(iniDat.WertLesen(s, "page", "0"))
                                If ret > 0 Then
                                    ' If the page value fails to convert, ret still holds the
                                    ' previous section's value, so this test keeps that stale
                                    ' number from being acted on.
                                    If Err.Number = 0 Then
                                        If ret = Currentpage Then
                                            iniDat.SektionLöschen(s)
                                        Else
                                            If ret > Currentpage Then
                                                iniDat.WertSchreiben(s, "page", CStr(ret - 1))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                iniDat = Nothing
            End If
        End If
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Deletes the sections named in the comma-separated FieldObjects list; an empty list leaves
    ''' the file untouched.
    ''' </summary>
    Public Shared Sub DeleteBlocks(ByRef Formini As String, ByRef actionstring As String, ByRef FieldObjects As String)
        On Error Resume Next
        Dim elemente() As String = {}
        Dim elems() As String = {}
        If InStr(Formini, "\") > 0 And Not FieldObjects = "" Then

            If System.IO.File.Exists(Formini) Then

                Dim iniDat As New INIDatei(Formini)
                iniDat.DoNotRetryWhenRead = True
                iniDat.UseUniCode = True
                elemente = iniDat.SectionList
                elems = Split(Trim(FieldObjects), ",")
                If elems.Count > 0 Then
                    For Each s As String In elems
                        Err.Clear()
                        ' Only ids that convert to a positive integer are deleted; others are
                        ' skipped through the Err.Number test under On Error Resume Next.
                        If CInt(s) > 0 Then
                            If Err.Number = 0 Then
                                iniDat.SektionLöschen(s)
                            End If
                        End If
                    Next
                End If

                ' INIDatei has written each deletion at once; these flush calls find nothing left.
                iniDat.FlushObject2Disk()
                iniDat.FlushStream2Disk()
                iniDat = Nothing

            End If
        End If
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Folds the selected text blocks into the one with the largest top. That block gets the joined
    ''' text and a box whose left is the smallest left, whose width is the largest width and whose
    ''' height is the sum of all heights. The other blocks are deleted.
    ''' </summary>
    Public Shared Sub MergeBlocks(ByRef Formini As String, ByRef actionstring As String, ByRef FieldObjects As String)
        On Error Resume Next
        Dim elemente() As String = {}
        Dim ltop As Integer = 0
        Dim top As Integer = 0
        Dim left As Integer = 0
        Dim width As Integer = 0
        Dim height As Integer = 0
        Dim count As Integer = 0
        Dim lelems() As String = {}
        Dim llocaltop() As Integer = {}
        Dim elems() As String = {}
        If InStr(Formini, "\") > 0 And Not FieldObjects = "" Then
            If System.IO.File.Exists(Formini) Then

                Dim iniDat As New INIDatei(Formini)
                iniDat.DoNotRetryWhenRead = True
                iniDat.UseUniCode = True
                elemente = iniDat.SectionList
                elems = Split(Trim(FieldObjects), ",")
                Dim elem As String
                Dim coll As New Collection
                Dim localtop As Integer
                Dim locallef As Integer
                Dim localwid As Integer
                Dim localhei As Integer
                Dim i As Integer
                Dim eingabe As String
                Dim eingabel As String
                ' At least two ids are needed; with one id there is nothing to merge.
                If elems.Count > 1 Then
                    For Each elem In elems
                        ' Blocks whose blocktype is not text are ignored, so they neither move nor
                        ' lose their text.
                        If Trim(LCase(iniDat.WertLesen(elem, "blocktype", ""))) = "text" Then
                            coll.Add(elem, elem)
                            ReDim Preserve lelems(count)
                            ReDim Preserve llocaltop(count)
                            lelems(count) = elem
                            ' The first text block seeds the box; later blocks widen it. A left of
                            ' 0 counts as unset and is replaced by the next block's left.
                            If count = 0 Then
                                top = CInt(iniDat.WertLesen(elem, "top", "0"))
                                left = CInt(iniDat.WertLesen(elem, "left", "0"))
                                width = CInt(iniDat.WertLesen(elem, "width", "0"))
                                height = CInt(iniDat.WertLesen(elem, "height", "0"))
                                llocaltop(count) = top
                            Else
                                localtop = CInt(iniDat.WertLesen(elem, "top", "0"))
                                locallef = CInt(iniDat.WertLesen(elem, "left", "0"))
                                localwid = CInt(iniDat.WertLesen(elem, "width", "0"))
                                localhei = CInt(iniDat.WertLesen(elem, "height", "0"))
                                If left = 0 Or locallef < left Then
                                    left = locallef
                                End If
                                ' Heights add up while top takes the maximum. For example, A has
                                ' top 500, height 20, left 50 and width 100, and B has top 480,
                                ' height 30, left 40 and width 120; the result is top 500, height
                                ' 50, left 40 and width 120.
                                height = height + localhei
                                If localtop > top Then
                                    top = localtop
                                End If
                                If localwid > width Then
                                    width = localwid
                                End If
                                llocaltop(count) = localtop
                            End If
                            count = count + 1
                        End If
                    Next
                    ' Sorting the ids by their tops in ascending order leaves the block with the
                    ' largest top last, which becomes the survivor.
                    Array.Sort(llocaltop, lelems)
                    If lelems.Length > 1 Then
                        ' Text starts with the survivor's own text, then adds each remaining block
                        ' from the next largest top downward. In the example above, A's text comes
                        ' first and B's follows.
                        eingabe = iniDat.WertLesen(lelems(lelems.Length - 1), "text", "")
                        For i = lelems.Length - 2 To 0 Step -1
                            eingabel = iniDat.WertLesen(lelems(i), "text", "")
                            If Not eingabel Is Nothing Then
                                If Trim(eingabel) <> "" Then
                                    ' Line breaks are stored as the @@vbcrlf@@ marker. Real CR, LF
                                    ' and CRLF breaks in the text gathered so far are turned into
                                    ' the marker each time a non-blank piece is added. If every
                                    ' other block's text is blank, the survivor's own breaks stay
                                    ' as they are.
                                    eingabe = eingabe + "@@vbcrlf@@" + eingabel
                                    eingabe = Replace(eingabe, vbCrLf, "@@vbcrlf@@")
                                    eingabe = Replace(eingabe, vbLf, "@@vbcrlf@@")
                                    eingabe = Replace(eingabe, vbCr, "@@vbcrlf@@")
                                End If
                            End If
                            ' Each non-surviving block is deleted even when its text is blank.
                            iniDat.SektionLöschen(lelems(i))
                        Next
                        iniDat.WertSchreiben(lelems(lelems.Length - 1), "text", eingabe)
                        iniDat.WertSchreiben(lelems(lelems.Length - 1), "top", CStr(top))
                        iniDat.WertSchreiben(lelems(lelems.Length - 1), "left", CStr(left))
                        iniDat.WertSchreiben(lelems(lelems.Length - 1), "width", CStr(width))
                        iniDat.WertSchreiben(lelems(lelems.Length - 1), "height", CStr(height))
                    End If
                    iniDat = Nothing
                End If
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Toggles table membership for the selected blocks. Any table already named by a selected
    ''' block is first cleared from every block in the file. With fewer than four ids the selection
    ''' stays untableed. With four or more ids the blocks are retabled and split into rows.
    ''' </summary>
    Public Shared Sub istable(ByRef Formini As String, ByRef actionstring As String, ByRef FieldObjects As String)
        On Error Resume Next
        Dim elems() As String = {}
        Dim elemente() As String = {}
        Dim tab As String = ""
        If InStr(Formini, "\") > 0 And Not FieldObjects = "" Then
            If System.IO.File.Exists(Formini) Then

                Dim iniDat As New INIDatei(Formini)
                iniDat.DoNotRetryWhenRead = True
                iniDat.UseUniCode = True
                elemente = iniDat.SectionList
                elems = Split(Trim(FieldObjects), ",")
                Dim elem As String
                Dim s As String
                Dim eins As String

                If elems.Count > 0 Then
                    ' Only the first selected block that has a table name is used; its name
                    ' decides which table is dissolved below.
                    For Each s In elems
                        tab = iniDat.WertLesen(s, "table", "")
                        If Len(Trim(tab)) > 0 Then
                            Exit For
                        End If
                    Next

                    If Len(Trim(tab)) > 0 Then

                        ' Every section in the file is scanned, not just the selection, and names
                        ' are compared without regard to case. Each match has its value blanked
                        ' and its key then removed.
                        For Each s In elemente
                            eins = iniDat.WertLesen(s, "table", "")
                            If Len(Trim(eins)) > 0 Then
                                If LCase(Trim(eins)) = LCase(Trim(tab)) Then
                                    iniDat.WertSchreiben(s, "table", "")
                                    iniDat.SchlüsselLöschen(s, "table")
                                End If
                            End If
                        Next
                    End If

                    ' Below four ids the selection is only unmarked. This loop catches selected
                    ' blocks whose table name differed from the one dissolved above.
                    If elems.Count < 4 Then
                        For Each s In elems

                            tab = iniDat.WertLesen(s, "table", "")
                            If Len(Trim(tab)) > 0 Then
                                iniDat.WertSchreiben(s, "table", "")
                                iniDat.SchlüsselLöschen(s, "table")
                            End If

                        Next
                    Else
                        ' When no selected block had a table, a new name is made from the first 10
                        ' characters of the GUIDstr value with spaces and hyphens removed.
                        ' Otherwise the dissolved table's name is reused.
                        If Len(Trim(tab)) = 0 Then
                            tab = Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", "")
                            tab = Left(tab, 10)
                        End If


                        For Each elem In elems
                            iniDat.WertSchreiben(elem, "table", tab)
                        Next

                        Dim coll As New Collection
                        Dim combined As New Collection
                        Dim currenttop As String = ""
                        ' Each pass builds one row: the first block not yet in combined becomes
                        ' the anchor, and later blocks that overlap the anchor vertically join its
                        ' row. Every pass adds at least the anchor, so elems.Length passes are
                        ' enough, and the loop stops early once every block is placed.
                        For i As Integer = 1 To elems.Length
                            Dim rowTop As String = ""
                            Dim groupid As String = ""
                            Dim rowHeight As String = ""
                            Dim anchorDone As Boolean = False
                            For Each s In elems
                                s = Trim(s)
                                If combined.Count = elems.Length Then
                                    Exit For
                                Else
                                    If combined.Contains(s) Then
                                        Continue For
                                    End If
                                    If Not anchorDone Then
                                        ' Only the anchor is added here; other blocks enter
                                        ' combined only when they join a row. Blocks that do not
                                        ' join stay free for a later pass.
                                        combined.Add(s, s)
                                    End If
                                End If
                                Dim top As String = iniDat.WertLesen(s, "top", "")
                                Dim height As String = iniDat.WertLesen(s, "height", "")
                                ' The row's top and height come from the anchor, or from the next
                                ' block if the anchor has no top or height. Later blocks are
                                ' always compared to these values, never to each other.
                                If Len(Trim(rowTop)) = 0 Or rowHeight = "" Then
                                    rowTop = top
                                    rowHeight = height
                                End If
                                If Len(Trim(groupid)) = 0 Then
                                    groupid = iniDat.WertLesen(s, "groupid", "")
                                    If Len(Trim(groupid)) > 0 Then
                                        ' coll holds the lower-cased group ids already given to
                                        ' earlier rows. If the anchor's stored groupid is already
                                        ' taken, a fresh one is written so that two rows never
                                        ' share an id.
                                        If coll.Contains(LCase(Trim(groupid))) Then
                                            groupid = Left(Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", ""), 10)
                                            iniDat.WertSchreiben(s, "groupid", groupid)
                                        End If
                                    End If
                                End If
                                If Len(Trim(groupid)) = 0 Then
                                    groupid = Left(Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", ""), 10)
                                    iniDat.WertSchreiben(s, "groupid", groupid)
                                End If
                                If Not coll.Contains(LCase(Trim(groupid))) Then
                                    coll.Add(LCase(Trim(groupid)), LCase(Trim(groupid)))
                                End If
                                If anchorDone Then
                                    Dim joinRow As Boolean = False
                                    ' Bottom is computed as top minus height, so a larger top lies
                                    ' higher.
                                    Dim ctop As Double = PlainHelper.Str2Double(top, False)
                                    Dim cheight As Double = PlainHelper.Str2Double(height, False)
                                    Dim cbottom As Double = ctop - cheight
                                    Dim ctop2 As Double = PlainHelper.Str2Double(rowTop, False)
                                    Dim cheight2 As Double = PlainHelper.Str2Double(rowHeight, False)
                                    Dim cbottom2 As Double = ctop2 - cheight2

                                    If Not joinRow Then
                                        ' There are five join tests: the tops are within 2 units,
                                        ' either block spans the other, or either bottom falls
                                        ' inside the other block. For example, an anchor with top
                                        ' 700 and height 20 spans 680 to 700. A block with top 701
                                        ' joins by the first test. A block with top 690 and height
                                        ' 30, bottom 660, joins because 680 lies between 660 and
                                        ' 690. A block with top 650 and height 20 does not join.
                                        If Math.Abs(ctop - ctop2) < 2 Then
                                            joinRow = True
                                        End If
                                    End If

                                    If Not joinRow Then
                                        If (ctop > ctop2 And cbottom2 > cbottom) Then
                                            joinRow = True
                                        End If
                                    End If

                                    If Not joinRow Then
                                        If (ctop2 > ctop And cbottom > cbottom2) Then
                                            joinRow = True
                                        End If
                                    End If

                                    If Not joinRow Then
                                        If cbottom2 > cbottom And cbottom2 < ctop Then
                                            joinRow = True
                                        End If
                                    End If
                                    If Not joinRow Then
                                        If cbottom > cbottom2 And cbottom < ctop2 Then
                                            joinRow = True
                                        End If
                                    End If

                                    If joinRow Then
                                        ' A joined block takes the row's group id and is snapped
                                        ' to the row's top, so every block in the row shares one
                                        ' top value.
                                        iniDat.WertSchreiben(s, "groupid", groupid)
                                        iniDat.WertSchreiben(s, "top", rowTop)
                                        combined.Add(s, s)
                                    End If
                                End If
                                ' After the first block of a pass is handled, every later block in
                                ' that pass is tested against the row.
                                anchorDone = True
                            Next
                            If combined.Count = elems.Length Then
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Sub


End Class

End Namespace
