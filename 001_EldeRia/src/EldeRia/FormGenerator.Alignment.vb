' Aligns, resizes, spaces and groups field entries of a form description kept in an INI file. Each
' field is a section with a numeric name and keys such as left, top, width, height, title and
' groupid. AlignFormFields takes an action written as name:argument plus a comma-separated list of
' field sections and hands both to Align_FormFields. Align_FormFields picks a reference field
' through lookup helpers and writes the shared value through SetValues, or passes the list to the
' spacing and centering routines. SameGroup writes one group id to all listed fields. Each routine
' does nothing unless the path contains a backslash and the file exists, and each runs under On
' Error Resume Next, so a failing read or conversion skips only the statement it occurs in.
Namespace EldeRia
Partial Public Class FormGenerator
    ''' <summary>
    ''' Gives all listed fields one shared group id and makes sure each has a title. The id is
    ''' taken, in this order, from the reference field found by FindTopFieldObject, then from the
    ''' first listed field with a groupid, then from the first listed field's title without spaces,
    ''' and last from PlainHelper.SecondsFromMidnight. If a field outside the list already uses that
    ''' id (compared trimmed and case-insensitive), a new SecondsFromMidnight value replaces it.
    ''' </summary>
    Public Shared Sub SameGroup(ByRef Formini As String, ByRef actionstring As String, ByRef FieldObjects As String)
        On Error Resume Next
        Dim x1 As String
        Dim fieldobj() As String = {}   ' field Objects to work on
        Dim strRefField As String
        Dim strGroupID As String
        Dim NewGroupName As String = ""
        Dim TopFieldObjectRef As Integer = 0
        Dim sections() As String

        strGroupID = ""
        strRefField = ""

        x1 = actionstring
        sections = {}
        If InStr(Formini, "\") > 0 And FieldObjects <> "" Then
            If System.IO.File.Exists(Formini) Then ' formini update nur wenn datei vorhanden
                Dim inid As New INIDatei(Formini, False, False)

                inid.DoNotRetryWhenRead = True
                inid.UseUniCode = True

                ' The full section list is needed later to find fields outside the selection that
                ' already carry the chosen id.
                sections = inid.SectionList()

                ' For " 3, 5 ,x" the parts are "3", " 5 " and "x". Each loop trims its entry, and
                ' "x" is skipped because CInt fails on it.
                fieldobj = Split(Trim(FieldObjects), ",")
                ' Grouping needs at least two fields; a single field is left unchanged.
                If fieldobj.Count > 1 Then
                    ' strRefField is read afterwards as the reference field's section name; the
                    ' last three arguments are passed empty because only the reference is used
                    ' here.
                    TopFieldObjectRef = FindTopFieldObject(Formini, fieldobj, strRefField, "", "", "")
                    If TopFieldObjectRef > 0 Then
                        ' groupid des referenzfeldes
                        strGroupID = inid.WertLesen(strRefField, "groupid")
                    End If

                    ' gib es eine referenz-feld?
                    If Trim(strGroupID) = "" Then
                        For Each s1 As String In fieldobj
                            s1 = Trim(s1)
                            ' Err.Clear before CInt and the Err.Number test after it are what
                            ' filter out non-numeric entries. When CInt fails, Resume Next
                            ' continues with the next statement inside the If, so the If alone
                            ' would not skip the entry.
                            Err.Clear()
                            If CInt(s1) > 0 Then
                                If Err.Number = 0 Then
                                    If Trim(strGroupID) = "" Then
                                        ' finde eine groupid
                                        strGroupID = inid.WertLesen(s1, "groupid")
                                    Else
                                        ' referenzfeld apparent, ggfs. nehmen wir das erste element
                                        Exit For
                                    End If
                                End If
                            End If
                            ' Stops at the first field that yielded a groupid, so the earliest
                            ' listed field wins.
                            If Trim(strGroupID) <> "" Then
                                Exit For
                            End If
                        Next
                    End If
                    ' Falls back to the first listed field that has a title; spaces are removed so
                    ' the title can serve as the id.
                    If Trim(strGroupID) = "" Then
                        For Each s2 As String In fieldobj
                            s2 = Trim(s2)
                            Err.Clear()
                            If CInt(s2) > 0 Then
                                If Err.Number = 0 Then
                                    If Trim(strGroupID) = "" Then
                                        ' finde eine groupid
                                        strGroupID = Replace(inid.WertLesen(s2, "title"), " ", "")
                                    Else
                                        ' referenzfeld apparent, ggfs. nehmen wir das erste element
                                        Exit For
                                    End If
                                End If
                            End If
                            If Trim(strGroupID) <> "" Then
                                Exit For
                            End If
                        Next
                    End If
                    ' Last resort is the seconds-since-midnight value from PlainHelper, turned
                    ' into text.
                    If Trim(strGroupID) = "" Then
                        strGroupID = CStr(PlainHelper.SecondsFromMidnight)
                    End If

                    If Trim(strGroupID) <> "" Then
                        ' Scans every numeric section of the file. If a field outside the
                        ' selection already has the chosen id, it would share the group, so the id
                        ' is replaced once by a new SecondsFromMidnight value and the scan stops.
                        For Each s3 As String In sections
                            s3 = Trim(s3)
                            Err.Clear()
                            If CInt(s3) > 0 Then
                                If Err.Number = 0 Then
                                    ' finde eine groupid
                                    x1 = inid.WertLesen(s3, "groupid")
                                    If Trim(x1) <> "" Then
                                        Dim exists As Boolean = False
                                        ' Selected fields are skipped here because they receive
                                        ' the id anyway.
                                        For Each s4 As String In fieldobj
                                            If Trim(s4) = Trim(s3) Then
                                                exists = True
                                                Exit For
                                            End If
                                        Next
                                        If Not exists Then
                                            ' gleiche gruppe: ev. neue GRUPPENID vergeben
                                            If LCase(Trim(x1)) = LCase(Trim(strGroupID)) Then
                                                strGroupID = CStr(PlainHelper.SecondsFromMidnight)
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' Writes the id to every numeric selected field. A field whose title is empty
                    ' after removing spaces gets PlainHelper.GetMd5Hash of PlainHelper.GUIDstr as
                    ' its title.
                    For Each s5 As String In fieldobj
                        s5 = Trim(s5)
                        Err.Clear()
                        If CInt(s5) > 0 Then
                            If Err.Number = 0 Then
                                inid.WertSchreiben(s5, "groupid", strGroupID)
                                NewGroupName = ""
                                NewGroupName = Replace(inid.WertLesen(s5, "title"), " ", "")
                                If Trim(NewGroupName) = "" Then
                                    inid.WertSchreiben(s5, "title", PlainHelper.GetMd5Hash(PlainHelper.GUIDstr))
                                End If
                                NewGroupName = ""
                            End If
                        End If
                    Next
                End If

                inid = Nothing
            End If
        End If
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Checks path, file and action, then passes the unchanged action string and field list to
    ''' Align_FormFields. For "lalign:7", x1 becomes "lalign" and s2 becomes "7". Without a colon,
    ''' Right gets a negative length and fails, and Resume Next skips that line.
    ''' </summary>
    Public Shared Sub AlignFormFields(ByRef Formini As String, ByRef actionstring As String, ByRef FieldObjects As String)
        On Error Resume Next
        Dim x1 As String = actionstring
        If InStr(Formini, "\") > 0 And FieldObjects <> "" And actionstring <> "" Then
            If System.IO.File.Exists(Formini) Then ' formini update nur wenn datei vorhanden
                x1 = Split(x1, ":")(0)
                Dim s2 As String = Trim(Right(actionstring, Len(actionstring) - Len(x1) - 1))
                x1 = LCase(Trim(x1))

                Select Case x1
                    Case "dalign" ' gleichen abstand zwischen objekten
                    Case "xalign" ' gleichen abstand zwischen objekten
                End Select
                Align_FormFields(Formini, actionstring, FieldObjects)
            End If
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Dispatches on the part of the action before the colon. Most cases pick a reference field and
    ''' check that the helper returned a positive result and that the reference value is usable.
    ''' They then write that value to every listed field through SetValues.
    ''' </summary>
    Private Shared Sub Align_FormFields(ByRef Formini As String, ByRef actionstring As String, ByRef FieldObjects As String)
        On Error Resume Next
        Dim fieldobj() As String = {}   ' field Objects to work on
        Dim refWidth As String = ""
        Dim refLeft As String = ""
        Dim refHeight As String = ""
        Dim refTop As String = ""
        Dim TopFieldObjectRef As Integer = 0
        Dim RightFieldObjectRef As Integer = 0
        Dim LeftFieldObjectRef As Integer = 0
        Dim x1 As String = actionstring

        If InStr(Formini, "\") > 0 And FieldObjects <> "" Then
            If System.IO.File.Exists(Formini) Then ' formini update nur wenn datei vorhanden

                fieldobj = Split(FieldObjects, ",")
                ' At least two fields are needed, except for ccalign, which is also run for a
                ' single field.
                If fieldobj.Count > 1 Or InStr(LCase(x1), "ccalign") > 0 Then
                    Dim TopRefField As String = ""

                    ' An action without a colon, such as plain "lalign", changes nothing.
                    If InStr(x1, ":") > 0 Then

                        ' x1 ist die funktion, z.B. walign, halign
                        x1 = LCase(Trim(Split(x1, ":")(0)))

                        Select Case x1
                            Case "lalign" ' feldobjekte alle auf die linke seite aligned. referenz-feldobjekt ist das oberste
                                ' nach obenstehender routine, nehme das oberste feldobjekt als referenz oder das vom user angegeben referenzfeld
                                TopFieldObjectRef = FindTopFieldObject(Formini, fieldobj, TopRefField, refWidth, refHeight, refLeft)
                                ' refLeft comes from the top reference field; an empty value or
                                ' "-1" counts as no value and nothing is written.
                                If TopFieldObjectRef > 0 And refLeft <> "" And refLeft <> "-1" Then
                                    SetValues(Formini, fieldobj, "left", refLeft)
                                End If
                            Case "ralign" ' feldobjekte alle auf die rechte seite aligned. referenz-feldobjekt ist das am weitesten rechts
                                RightFieldObjectRef = FindMostRightFieldObject(Formini, fieldobj, refHeight, refTop, refWidth, refLeft)
                                ' The helper's return value, not refLeft, is passed as the common
                                ' right edge. SetValues then sets each field's left to that edge
                                ' minus the field's own width.
                                If RightFieldObjectRef > 0 And refLeft <> "" And refLeft <> "-1" And refWidth <> "" And refWidth <> "-1" Then
                                    ' left = (linker rand des referenz-feldobjektes) + (breite des refFieldObjektes) - breite des zu alignenden feldObjektes
                                    SetValues(Formini, fieldobj, "right", CStr(RightFieldObjectRef))
                                End If
                            Case "halign" ' gleichme hoehe - referenz hoehe = das erste feldobjekt
                                TopFieldObjectRef = FindTopFieldObject(Formini, fieldobj, TopRefField, refWidth, refHeight, "")
                                ' halign and walign only require a non-empty reference height or
                                ' width.
                                If TopFieldObjectRef > 0 And refHeight <> "" Then
                                    SetValues(Formini, fieldobj, "height", refHeight)
                                End If
                            Case "walign" ' gleiche breite - referenz hoehe = das erste feltobjekt
                                TopFieldObjectRef = FindTopFieldObject(Formini, fieldobj, TopRefField, refWidth, refHeight, "")
                                If TopFieldObjectRef > 0 And refWidth <> "" Then
                                    SetValues(Formini, fieldobj, "width", refWidth)
                                End If
                            Case "talign" 'oberen rand ausrichten: gleicher 'top'-wert
                                ' talign and balign use the field returned by
                                ' FindMostLeftFieldObject as the reference, not the top field.
                                LeftFieldObjectRef = FindMostLeftFieldObject(Formini, fieldobj, refHeight, refTop, refWidth)
                                If LeftFieldObjectRef > 0 And refTop <> "" And refTop <> "-1" Then
                                    SetValues(Formini, fieldobj, "top", refTop)
                                End If
                            Case "balign" 'unteren rand ausrichten
                                LeftFieldObjectRef = FindMostLeftFieldObject(Formini, fieldobj, refHeight, refTop, refWidth)
                                If LeftFieldObjectRef > 0 And refTop <> "" And refTop <> "-1" And refHeight <> "" And refHeight <> "-1" Then
                                    ' Top values grow upward here, so the bottom edge is top minus
                                    ' height. refTop 500 and refHeight 100 give 400, and SetValues
                                    ' then puts a field of height 60 at top 460. refTop and
                                    ' refHeight are strings converted implicitly.
                                    Dim i As Integer = refTop - refHeight
                                    SetValues(Formini, fieldobj, "bottom", CStr(i))
                                End If
                            Case "ccalign" 'zentriert ausrichten
                                ' This is the only case that can run with a single field.
                                CenterAlignBlocks(Formini, fieldobj)
                            Case "dalign" ' gleichen abstand zwischen objekten
                                ' dalign spaces the fields evenly in the vertical direction,
                                ' xalign in the horizontal direction.
                                Bring2SameDistance(Formini, fieldobj)
                            Case "xalign" ' gleichen abstand zwischen objekten
                                Bring2SameXDistance(Formini, fieldobj)
                        End Select
                    End If


                End If

            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Spreads fields evenly along the horizontal axis. The leftmost keeps its left, and the span
    ''' from the lowest left to the highest right edge stays the same. The space not covered by
    ''' widths is divided into equal gaps.
    ''' </summary>
    Public Shared Sub Bring2SameXDistance(ByRef Formini As String, ByRef fObjects() As String)
        On Error Resume Next

        Dim firstrun As Boolean = True
        Dim LowestLeftValue As Integer = 0
        Dim TotalWidths As Integer = 0
        Dim HighestFieldObjEnd As Integer = 0
        Dim ObjectList As New List(Of ObjectLeft)
        Dim HasEntries As Boolean = False
        If InStr(Formini, "\") > 0 Then
            If System.IO.File.Exists(Formini) Then ' formini update nur wenn datei vorhanden
                Dim inid As New INIDatei(Formini, False, False)
                inid.DoNotRetryWhenRead = True
                inid.UseUniCode = True
                Dim s As String, sLeft As String, sWidth As String
                Dim leftpos As Integer, OBjectEnd As Integer, Objwidth As Integer
                Dim leftValue As Integer
                For Each f As String In fObjects
                    sLeft = inid.WertLesen(f, "left", "0")
                    sWidth = inid.WertLesen(f, "width", "0")

                    ' A field with a missing, empty or zero left or width is left out of both the
                    ' span and the placement.
                    If sLeft <> "0" And sWidth <> "0" And sLeft <> "" And sWidth <> "" Then
                        leftpos = CInt(sLeft)
                        Objwidth = CInt(sWidth)
                        OBjectEnd = leftpos + Objwidth
                        ObjectList.Add(New ObjectLeft(CInt(f), leftpos))
                        ' sWidth is a string added to an Integer and is converted implicitly.
                        TotalWidths = TotalWidths + sWidth
                        ' And binds tighter than Or, so this keeps the smallest positive left, and
                        ' takes any left while the minimum is still 0.
                        If leftpos < LowestLeftValue And leftpos > 0 Or LowestLeftValue = 0 Then
                            LowestLeftValue = leftpos
                        End If
                        If firstrun Then
                            firstrun = False
                            HighestFieldObjEnd = OBjectEnd

                            HasEntries = True
                        Else
                            If OBjectEnd > HighestFieldObjEnd Then
                                HighestFieldObjEnd = OBjectEnd
                            End If
                        End If
                    End If
                Next
                If HasEntries Then
                    If HighestFieldObjEnd > LowestLeftValue Then
                        ' es gibt distanz platz zu verteilen
                        If HighestFieldObjEnd - LowestLeftValue > 0 Then
                            sLeft = ""
                            s = ""
                            ' Order is by current left, so the leftmost field keeps its left and
                            ' the fields keep their order.
                            Dim MaxLeftSortFields = From Flds In ObjectList Select Flds Order By Flds.Left

                            firstrun = True
                            ' Example: lefts 10, 50 and 100 with widths 20, 10 and 30 give a span
                            ' from 10 to 130 and total widths of 60, so the gap is (130 - 10 - 60)
                            ' \ 2 = 30. The fields are then placed at 10, 60 and 100. Integer
                            ' division drops any remainder. With one usable field the divisor is
                            ' zero, the failing assignment is skipped and the gap stays 0.
                            Dim newAbstand As Integer = (HighestFieldObjEnd - LowestLeftValue - TotalWidths) \ (MaxLeftSortFields.Count - 1)

                            Dim TelNr As Integer = 0
                            Dim widthMaxLeft As Integer = 0
                            For Each mlf In MaxLeftSortFields
                                TelNr = TelNr + 1
                                s = CStr(mlf.ObjectID)
                                Objwidth = CInt(inid.WertLesen(s, "width", "0"))
                                leftValue = 0

                                ' widthMaxLeft carries the next left: the previous left plus the
                                ' previous width plus the gap.
                                If TelNr = 1 Then
                                    leftValue = LowestLeftValue
                                    widthMaxLeft = leftValue + Objwidth + newAbstand
                                Else
                                    leftValue = widthMaxLeft
                                    widthMaxLeft = leftValue + Objwidth + newAbstand
                                End If
                                inid.WertSchreiben(s, "left", CStr(leftValue))
                                sLeft = CStr(mlf.ObjectID)
                            Next
                        End If

                    End If
                End If

                inid = Nothing
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Vertical counterpart of Bring2SameXDistance. Top grows upward, so a field spans from its top
    ''' down to top minus height. The highest top and the lowest bottom fix the span, and the height
    ''' not covered by fields is split into equal gaps.
    ''' </summary>
    Public Shared Sub Bring2SameDistance(ByRef Formini As String, ByRef fObjects() As String)
        On Error Resume Next
        Dim s As String, [sTop] As String, sHeight As String
        Dim firstrun As Boolean = True
        Dim LowestBottomValue As Integer = 0
        Dim HighestTopValue As Integer = 0
        Dim TotalHeights As Integer = 0
        Dim TopValue As Integer
        Dim BottomValue As Integer
        Dim HasEntries As Boolean = False
        Dim HeightValue As Integer
        Dim ObjectList As New List(Of objecttop)
        If InStr(Formini, "\") > 0 Then
            If System.IO.File.Exists(Formini) Then ' formini update nur wenn datei vorhanden
                Dim inid As New INIDatei(Formini, False, False)
                inid.DoNotRetryWhenRead = True
                inid.UseUniCode = True


                For Each f As String In fObjects
                    [sTop] = inid.WertLesen(f, "top", "0")
                    sHeight = inid.WertLesen(f, "height", "0")

                    If [sTop] <> "0" And sHeight <> "0" And [sTop] <> "" And sHeight <> "" Then
                        TopValue = CInt([sTop])
                        HeightValue = CInt(sHeight)
                        BottomValue = TopValue - HeightValue
                        ObjectList.Add(New objecttop(CInt(f), TopValue))
                        TotalHeights = TotalHeights + HeightValue
                        ' HighestTopValue starts at 0, so only positive tops can raise it.
                        If TopValue > HighestTopValue Then
                            HighestTopValue = TopValue
                        End If
                        If firstrun Then
                            firstrun = False
                            LowestBottomValue = BottomValue
                            HasEntries = True
                        Else
                            If BottomValue < LowestBottomValue Then
                                LowestBottomValue = BottomValue
                            End If
                        End If
                    End If
                Next
                If HasEntries Then
                    If HighestTopValue > LowestBottomValue Then
                        ' es gibt distanz platz zu verteilen
                        If HighestTopValue - LowestBottomValue > 0 Then
                            [sTop] = ""
                            s = ""
                            ' Fields are placed by descending top. The top-most one keeps its top,
                            ' and each next one goes below the one before it.
                            Dim MaxTopSortFields = From Flds In ObjectList Select Flds Order By Flds.ObjectTop Descending

                            firstrun = True
                            ' Example: tops 500, 350 and 150 with heights 100, 50 and 50 give
                            ' bottoms 400, 300 and 100. The span is 500 - 100 = 400 and total
                            ' heights are 200, so the gap is (400 - 200) \ 2 = 100. The second
                            ' field moves to 500 - 100 - 100 = 300 and the third to 300 - 50 - 100
                            ' = 150.
                            Dim newAbstand As Integer = (HighestTopValue - LowestBottomValue - TotalHeights) \ (MaxTopSortFields.Count - 1)

                            Dim TelNr As Integer = 0
                            For Each mlf In MaxTopSortFields
                                TelNr = TelNr + 1
                                s = CStr(mlf.ObjectID)
                                If firstrun Then
                                    firstrun = False
                                Else
                                    ' [sTop] holds the section of the field placed just before.
                                    ' Its top is read back from the file, so it already reflects
                                    ' the value written in the previous iteration.
                                    Dim tp As Integer = CInt(inid.WertLesen([sTop], "top", "0"))
                                    Dim ht As Integer = CInt(inid.WertLesen([sTop], "height", "0"))
                                    inid.WertSchreiben(s, "top", CStr(tp - ht - newAbstand))
                                End If
                                [sTop] = CStr(mlf.ObjectID)
                            Next
                        End If

                    End If
                End If

                inid = Nothing
            End If
        End If


        Err.Clear()
    End Sub


    ''' <summary>
    ''' Writes one value to every listed field. "right" and "bottom" are not stored as keys: they
    ''' become a left or top value so that the field's right or bottom edge lands on NewValue. Any
    ''' other name is written as given, trimmed.
    ''' </summary>
    Public Shared Sub SetValues(ByRef Formini As String, ByRef fObjects() As String, ByRef IniValName As String, ByRef NewValue As String)
        On Error Resume Next
        ' in den fieldobjekten den gegebenen value wert nach oben holen
        If InStr(Formini, "\") > 0 Then
            If System.IO.File.Exists(Formini) Then ' formini update nur wenn datei vorhanden
                Dim inid As New INIDatei(Formini, False, False)
                inid.DoNotRetryWhenRead = True
                inid.UseUniCode = True

                For Each s As String In fObjects
                    s = Trim(s)
                    If Trim(LCase(IniValName)) = "right" Then
                        'wir stellen den rechten abstand aufs gemeinsame niveau. (= left +width des referenzfeldes)
                        Dim w As String = inid.WertLesen(s, "width")
                        Dim lt As Integer
                        If w <> "" Then
                            ' Left is NewValue minus the field's width. A result below 0 or a
                            ' missing width leaves the field unchanged. For right edge 300 and
                            ' width 80 the left becomes 220.
                            lt = CInt(NewValue) - CInt(w)
                            If lt >= 0 Then
                                inid.WertSchreiben(s, Trim("left"), Trim(CStr(lt)))
                            End If
                        End If
                    Else
                        If Trim(LCase(IniValName)) = "bottom" Then
                            Dim w As String = inid.WertLesen(s, "height")
                            ' A field without a height keeps its top.
                            Dim lt As String = ""
                            ' Top is height plus the bottom edge. If height is empty the
                            ' conversion fails, Resume Next skips the assignment and lt stays
                            ' empty, so nothing is written. A negative result is not written
                            ' either.
                            lt = CStr(CInt(CDbl(w) + CDbl(NewValue)))
                            If lt <> "" AndAlso CDbl(lt) >= 0 Then
                                inid.WertSchreiben(s, Trim("top"), Trim(lt))
                            End If
                        Else
                            inid.WertSchreiben(s, Trim(IniValName), Trim(NewValue))
                        End If
                    End If
                Next

                inid = Nothing

            End If
        End If
        Err.Clear()
    End Sub

End Class
End Namespace
