' These members read field geometry (left, top, width, height, page) from a form description file
' through INIDatei and find the rightmost, leftmost, lowest or widest of a given list of field
' codes. Each search returns the extreme value and passes the winning field's other keys back
' through ByRef parameters. FindTopFieldObject is the shared step: the right and left searches
' fall back to it when all candidates share one edge, and CenterAlignBlocks uses it to pick the
' reference field that the other fields are centred on before writing new left values back. Other
' members rewrite a PDF through SelravioPDFNewLib to enter eID data or an expiry date, keeping the
' original as a ".moved" copy while saving, and resolve cached temp folders. Each member runs
' under On Error Resume Next, so a failure shows up only as a default result such as 0, an empty
' string or an empty byte array.
Imports System.IO
Imports System.Security
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports Gma.QrCodeNet.Encoding

Namespace EldeRia
    Partial Public Class FormGenerator

        ''' <summary>
        ''' Returns the largest left+width among fObjects and fills Height, Top, width and left from
        ''' the field that has it, mapping a "-1" read to "". If every measured field has the same
        ''' right edge, those four outputs come instead from the field with the largest top, as
        ''' found by FindTopFieldObject.
        ''' </summary>
        Public Shared Function FindMostRightFieldObject(ByRef Formini As String, ByRef fObjects() As String, Optional ByRef Height As String = "", Optional ByRef Top As String = "", Optional ByRef width As String = "", Optional ByRef left As String = "") As Integer
            On Error Resume Next
            Dim n, MaxRight, right2 As Integer
            Dim sc, topFieldID, leftstring, widthstring As String
            Dim gleich As Boolean = True
            Dim first As Boolean
            Dim referenceleft As String = ""
            first = True
            MaxRight = 0
            ' Formini must contain a backslash and name an existing file; otherwise 0 is returned
            ' and the ByRef outputs are left as the caller passed them.
            If InStr(Formini, "\") > 0 Then
                If System.IO.File.Exists(Formini) Then
                    Dim FormULF As New INIDatei(Formini, False, False)
                    FormULF.DoNotRetryWhenRead = True
                    FormULF.UseUniCode = True
                    'Alle Seiten des Ursprungsdokumentes abarbeiten
                    For Each iCode As String In fObjects
                        iCode = Trim(iCode)
                        leftstring = FormULF.WertLesen(iCode, "left", "-1")
                        widthstring = FormULF.WertLesen(iCode, "width", "-1")
                        ' A field counts only when both left and width are present, because "-1"
                        ' is the fallback passed for a missing key.
                        If Not leftstring = "-1" And Not widthstring = "-1" Then
                            ' Example: left 30 and width 40 give a right edge of 70; a second
                            ' field at left 10 with width 50 gives 60, so 70 is kept.
                            right2 = CInt(leftstring) + CInt(widthstring)
                            sc = CStr(right2)
                            If first Then
                                first = False
                                referenceleft = sc
                            End If
                            ' Despite its name, referenceleft holds the first field's right edge,
                            ' so gleich stays True only while every measured right edge matches it
                            ' as a string.
                            If Not referenceleft = sc Then
                                gleich = False
                            End If
                            ' The comparison is strict and MaxRight starts at 0, so on a tie the
                            ' first field wins, and a right edge of 0 or less is never taken.
                            If right2 > MaxRight Then
                                MaxRight = right2 'größten Wert ermitteln
                                Height = FormULF.WertLesen(iCode, "height", "-1")
                                If Height = "-1" Then Height = ""
                                Top = FormULF.WertLesen(iCode, "top", "-1")
                                If Top = "-1" Then Top = ""
                                'Der Einfachheit halber, schauen wir uns auch die 'left' und die width Propertie an:
                                width = FormULF.WertLesen(iCode, "width", "-1")
                                If width = "-1" Then width = ""
                                left = FormULF.WertLesen(iCode, "left", "-1")
                                If left = "-1" Then left = ""
                            End If
                        End If
                    Next iCode
                    ' gleich is also still True when no field had both keys; in that case the
                    ' outputs come only from the lowest field.
                    If gleich = True Then
                        'Das Ganze noch einmal für die vorhandenen Top Fields
                        FormULF = Nothing
                        topFieldID = ""
                        ' FindTopFieldObject reads the same file on its own and returns the code
                        ' of the field with the largest top in topFieldID; the file is then opened
                        ' again here to read that field's keys.
                        n = FindTopFieldObject(Formini, fObjects, topFieldID)
                        FormULF = New INIDatei(Formini, False, False)
                        'Wir ergänzen den Höhen und Top Eintrag; auch wenn dieser möglicherweise schon vorhanden sein könnte
                        If Not topFieldID = "" And Not topFieldID = "-1" Then
                            Height = FormULF.WertLesen(topFieldID, "height", "-1")
                            If Height = "-1" Then Height = ""
                            Top = FormULF.WertLesen(topFieldID, "top", "-1")
                            If Top = "-1" Then Top = ""
                            'Der Einfachheit halber, schauen wir uns auch die 'left' und die width Propertie an:
                            width = FormULF.WertLesen(topFieldID, "width", "-1")
                            If width = "-1" Then width = ""
                            left = FormULF.WertLesen(topFieldID, "left", "-1")
                            If left = "-1" Then left = ""
                        End If
                    End If
                    FormULF = Nothing
                End If
            End If
            ' The returned value is still the maximum right edge from the loop; only the ByRef
            ' outputs are replaced by the lowest-field fallback.
            FindMostRightFieldObject = MaxRight
            Err.Clear()
        End Function
        ''' <summary>
        ''' Returns the smallest left among fObjects and fills Height, Top and width from that
        ''' field. When all left values match, these come instead from the field with the largest
        ''' top, as in FindMostRightFieldObject.
        ''' </summary>
        Public Shared Function FindMostLeftFieldObject(ByRef Formini As String, ByRef fObjects() As String, Optional ByRef Height As String = "", Optional ByRef Top As String = "", Optional ByRef width As String = "") As Integer
            On Error Resume Next
            Dim n, MinLeft, left2 As Integer
            Dim topFieldID, leftstring As String
            Dim gleich As Boolean = True
            Dim first As Boolean
            Dim referenceleft As String = ""
            first = True
            MinLeft = 0
            If InStr(Formini, "\") > 0 Then
                If System.IO.File.Exists(Formini) Then
                    Dim FormULF As New INIDatei(Formini, False, False)
                    FormULF.DoNotRetryWhenRead = True
                    FormULF.UseUniCode = True
                    'Alle Seiten des Ursprungsdokumentes abarbeiten
                    For Each iCode As String In fObjects
                        iCode = Trim(iCode)
                        leftstring = FormULF.WertLesen(iCode, "left", "-1")

                        ' Only left is needed here; height, top and width are read only for the
                        ' field that becomes the new minimum.
                        If Not leftstring = "-1" Then
                            If first Then
                                first = False
                                referenceleft = leftstring
                            End If
                            ' The left values are compared as raw strings, so " 10" and "10" count
                            ' as different.
                            If Not referenceleft = leftstring Then
                                gleich = False
                            End If
                            left2 = CInt(leftstring)
                            ' A MinLeft of 0 stands for nothing found yet, so the first field read
                            ' always takes the minimum.
                            If left2 < MinLeft Or MinLeft = 0 Then
                                MinLeft = left2 'kleinsten Wert ermitteln
                                Height = FormULF.WertLesen(iCode, "height", "-1")
                                If Height = "-1" Then Height = ""
                                Top = FormULF.WertLesen(iCode, "top", "-1")
                                If Top = "-1" Then Top = ""
                                'Der Einfachheit halber, schauen wir uns auch die width Propertie an:
                                width = FormULF.WertLesen(iCode, "width", "-1")
                                If width = "-1" Then width = ""
                            End If
                        End If
                    Next iCode
                    ' As in the right-edge search, matching left values mean the geometry of the
                    ' lowest field is reported instead of the first field's.
                    If gleich = True Then
                        'Das Ganze noch einmal für die vorhandenen Top Fields
                        FormULF = Nothing
                        topFieldID = ""
                        n = FindTopFieldObject(Formini, fObjects, topFieldID)
                        FormULF = New INIDatei(Formini, False, False)
                        'Wir ergänzen den Höhen und Top Eintrag; auch wenn dieser möglicherweise schon vorhanden sein könnte
                        If Not topFieldID = "" And Not topFieldID = "-1" Then
                            Height = FormULF.WertLesen(topFieldID, "height", "-1")
                            If Height = "-1" Then Height = ""
                            Top = FormULF.WertLesen(topFieldID, "top", "-1")
                            If Top = "-1" Then Top = ""
                            'Der Einfachheit halber, schauen wir uns auch die width Propertie an:
                            width = FormULF.WertLesen(topFieldID, "width", "-1")
                            If width = "-1" Then width = ""
                        End If
                    End If
                    FormULF = Nothing
                End If
            End If
            ' Stays 0 when the file is missing or no field has a left entry.
            FindMostLeftFieldObject = MinLeft
            Err.Clear()
        End Function
        ''' <summary>
        ''' Centres fields horizontally in place. A single field is centred on its page. With
        ''' several fields, the one with the largest top becomes the reference, and every other
        ''' field gets a left value that puts its centre on the reference field's centre. The new
        ''' left values are written back to Formini.
        ''' </summary>
        Public Shared Sub CenterAlignBlocks(ByRef Formini As String, ByRef fObjects() As String)
            On Error Resume Next
            Dim newleft, n, refWidth, ob2total As Integer
            Dim newx As Integer
            Dim h As String
            Dim FormULF As INIDatei
            Dim refFieldID As String = ""
            Dim refHeight, refPage As Integer
            Dim PgWd As Integer
            Dim refLeft As Integer
            'Das erste Field-Only-Dokument in finden, welches eine der fObjects hat
            refHeight = 0
            refWidth = 0
            refPage = 0
            PgWd = 0
            If Not Formini Is Nothing And Not fObjects Is Nothing Then
                If System.IO.File.Exists(Formini) And fObjects.Length > 0 Then
                    ' FindTopFieldObject fills its ByRef width and height parameters here, so
                    ' refWidth ends up holding the width of the lowest field and refHeight its
                    ' height, both converted from String to Integer on return.
                    n = FindTopFieldObject(Formini, fObjects, refFieldID, refWidth, refHeight)
                    ' Nothing is changed unless some field has a positive top (n > 0) and the
                    ' reference field has both a positive width and a positive height.
                    If n > 0 And Not refFieldID = "" And Not refFieldID Is Nothing And refWidth > 0 And refHeight > 0 Then
                        'Die Ausrichtung der Felder ergibt sich nach dem ersten Feld
                        Err.Clear()
                        FormULF = New INIDatei(Formini, False, False)
                        FormULF.UseUniCode = True
                        FormULF.DoNotRetryWhenRead = True
                        ' The reference field's page number selects which page's PageWidth
                        ' applies; a missing or zero page skips the alignment, but the flush calls
                        ' below still run.
                        refPage = CInt(FormULF.WertLesen(refFieldID, "page", "0"))
                        If Err.Number = 0 Then
                            If refPage > 0 Then
                                'PageWidth
                                PgWd = CInt(FormULF.WertLesen("Global", "PageWidth", "0"))
                                ' A PageWidth key in the "page<n>" section overrides the Global
                                ' one, and the Global value is passed as the fallback.
                                PgWd = CInt(FormULF.WertLesen("page" & CStr(refPage), "PageWidth", CStr(PgWd)))
                                If PgWd > 0 And Err.Number = 0 Then
                                    If fObjects.Length = 1 Then 'Alleinstehendes Feld
                                        ' Example: a page width of 600 and a field width of 200
                                        ' give a left of (600 - 200) \ 2 = 200.
                                        newleft = (PgWd - refWidth) \ 2
                                        FormULF.WertSchreiben(refFieldID, "left", CStr(newleft))
                                    Else
                                        'Mitte des Referenzobjektes ermitteln:
                                        refLeft = CInt(FormULF.WertLesen(refFieldID, "left", "0"))
                                        ' The / operator gives a Double that is rounded into the
                                        ' Integer newx. Example: left 100 and width 200 give a
                                        ' centre of 200, so a field 80 wide gets a left of 200 -
                                        ' 80 \ 2 = 160.
                                        newx = refLeft + refWidth / 2
                                        For Each h In fObjects
                                            Err.Clear()
                                            ' If CInt fails inside the If test, Resume Next goes
                                            ' on into the If body, so the Err.Number check that
                                            ' follows is what skips an entry that is not numeric.
                                            If CInt(h) > 0 Then
                                                If Err.Number = 0 Then
                                                    ' The reference field keeps its own left value; only
                                                    ' the other fields move toward its centre.
                                                    If Not CInt(h) = CInt(refFieldID) Then
                                                        ' A field with no width reads as 0, so its left is
                                                        ' set to the centre point itself.
                                                        ob2total = FormULF.WertLesen(h, "width", "0")
                                                        newleft = newx - ob2total \ 2
                                                        FormULF.WertSchreiben(h, "left", CStr(newleft))
                                                    End If
                                                End If
                                            End If
                                        Next h
                                    End If
                                End If
                            End If
                            ' Both flush calls run after the page read succeeds, whether or not
                            ' any left value was written.
                            FormULF.FlushStream2Disk()
                            FormULF.FlushObject2Disk()
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Sub
        ''' <summary>
        ''' Returns the largest positive top value among fObjects. It also fills FormFieldID,
        ''' height, width and left from that field, with "-1" reads turned into "".
        ''' CenterAlignBlocks and both edge searches rely on it.
        ''' </summary>
        Public Shared Function FindTopFieldObject(ByRef Formini As String, ByRef fObjects() As String, Optional ByRef FormFieldID As String = "", Optional ByRef width As String = "", Optional ByRef height As String = "", Optional ByRef left As String = "") As Integer
            'Findet das Objekt im Array objects, welches den größten .Top Wert hat und damit am Weitesten unten liegt
            On Error Resume Next
            Dim topValue, n As Integer
            Dim fieldID, topText As String
            n = 0
            If InStr(Formini, "\") > 0 Then
                If System.IO.File.Exists(Formini) Then
                    Dim PDFFormULF As New INIDatei(Formini, False, False)
                    PDFFormULF.DoNotRetryWhenRead = True
                    PDFFormULF.UseUniCode = True
                    'Alle Objekte abarbeiten
                    For Each fieldID In fObjects
                        fieldID = Trim(fieldID)
                        ' A missing top falls back to "0" and is skipped by the test below, as is
                        ' any top of 0 or less.
                        topText = PDFFormULF.WertLesen(fieldID, "top", "0")
                        topValue = CInt(topText)
                        If topValue > 0 Then
                            ' The comparison is strict, so when two fields share the largest top,
                            ' the first one in fObjects is kept.
                            If topValue > n Then
                                FormFieldID = fieldID
                                n = topValue
                                'Der Einfachheit halber, schauen wir uns auch die 'height', 'left' und die width Propertie an:
                                height = PDFFormULF.WertLesen(fieldID, "height", "-1")
                                If height = "-1" Then height = ""
                                width = PDFFormULF.WertLesen(fieldID, "width", "-1")
                                If width = "-1" Then width = ""
                                left = PDFFormULF.WertLesen(fieldID, "left", "-1")
                                If left = "-1" Then left = ""
                            End If
                        End If
                    Next fieldID
                    PDFFormULF = Nothing
                End If
            End If
            ' Returns 0, and leaves FormFieldID and the other outputs as the caller passed them,
            ' when the path has no backslash, the file is missing or no field has a positive top.
            FindTopFieldObject = n
            Err.Clear()
        End Function
        ''' <summary>
        ''' Returns the largest positive width among fObjects and puts its field code in
        ''' FormFieldID; on a tie the first field is kept, and 0 means none was found.
        ''' </summary>
        Public Shared Function FindMaxWidth(ByRef Formini As String, ByRef fObjects() As String, Optional ByRef FormFieldID As String = "") As Integer
            'Findet das Objekt mit der größten width
            On Error Resume Next
            Dim widthValue, n As Integer
            Dim fieldID, widthText As String
            n = 0
            If InStr(Formini, "\") > 0 Then
                If System.IO.File.Exists(Formini) Then
                    Dim PDFFormULF As New INIDatei(Formini, False, False)
                    PDFFormULF.DoNotRetryWhenRead = True
                    PDFFormULF.UseUniCode = True
                    'Alle Objekte abarbeiten
                    For Each fieldID In fObjects
                        fieldID = Trim(fieldID)
                        widthText = PDFFormULF.WertLesen(fieldID, "width", "0")
                        widthValue = CInt(widthText)
                        If widthValue > 0 Then
                            If widthValue > n Then
                                FormFieldID = fieldID
                                n = widthValue
                            End If
                        End If
                    Next fieldID
                    PDFFormULF = Nothing
                End If
            End If
            FindMaxWidth = n
            Err.Clear()
        End Function
        ''' <summary>
        ''' Works the same way as FindTopFieldObject but reports only the field code and its top,
        ''' not its height, width or left.
        ''' </summary>
        Public Shared Function FindLowestFieldObject(ByRef Formini As String, ByRef fObjects() As String, Optional ByRef FormFieldID As String = "") As Integer
            'Findet das Objekt mit dem größten top Wert
            On Error Resume Next
            Dim topValue, n As Integer
            Dim fieldID, topText As String
            n = 0
            If InStr(Formini, "\") > 0 Then
                If System.IO.File.Exists(Formini) Then
                    Dim PDFFormULF As New INIDatei(Formini, False, False)
                    PDFFormULF.DoNotRetryWhenRead = True
                    PDFFormULF.UseUniCode = True
                    'Alle Objekte abarbeiten
                    For Each fieldID In fObjects
                        fieldID = Trim(fieldID)
                        topText = PDFFormULF.WertLesen(fieldID, "top", "0")
                        topValue = CInt(topText)
                        If topValue > 0 Then
                            If topValue > n Then
                                FormFieldID = fieldID
                                n = topValue
                            End If
                        End If
                    Next fieldID
                    PDFFormULF = Nothing
                End If
            End If
            FindLowestFieldObject = n
            Err.Clear()
        End Function

        ''' <summary>
        ''' Writes eid into PDFDoc only when at least one of Name, Surname or FirstName is not
        ''' blank. The file is loaded, the original is renamed to PDFDoc.moved, and the new version
        ''' is saved under the original name.
        ''' </summary>
        Public Shared Sub entereid(ByVal PDFDoc As String, ByRef eid As SelravioPDFNewLib.eID)
            On Error Resume Next
            'Einloggen des eID Identifikators - anhand der vorhandenen Daten
            If Not Trim(eid.Name) = "" Or Not Trim(eid.Surname) = "" Or Not Trim(eid.FirstName) = "" Then
                If System.IO.File.Exists(PDFDoc) Then
                    Dim tmpAPDF1 As New SelravioPDFNewLib(PDFCache.LicenseKeyCache, PDFDoc, "", False, False)
                    tmpAPDF1.entereid(eid)
                    If System.IO.File.Exists(PDFDoc) Then
                        ' Any leftover .moved file is deleted first, because File.Move fails when
                        ' the target already exists.
                        If System.IO.File.Exists(PDFDoc + ".moved") Then
                            System.IO.File.Delete(PDFDoc + ".moved")
                        End If
                        System.IO.File.Move(PDFDoc, PDFDoc + ".moved")
                    End If
                    ' Because of Resume Next, a failed save does not stop the method; the next
                    ' check restores the original from .moved when no file exists at PDFDoc.
                    tmpAPDF1.SavePDFToFile(PDFDoc, False, "", False, True, "", "")
                    tmpAPDF1 = Nothing
                    If Not System.IO.File.Exists(PDFDoc) Then
                        If System.IO.File.Exists(PDFDoc + ".moved") Then
                            System.IO.File.Move(PDFDoc + ".moved", PDFDoc)
                        End If
                    End If
                    ' Once a file exists at PDFDoc again, either the saved or the restored one,
                    ' the .moved copy is deleted.
                    If System.IO.File.Exists(PDFDoc + ".moved") Then
                        System.IO.File.Delete(PDFDoc + ".moved")
                    End If
                End If
            End If
            Err.Clear()
        End Sub
        ''' <summary>
        ''' Always sets the expiry data, and also enters eid under the same name test as entereid.
        ''' The result is saved with the same .moved rename-and-restore steps.
        ''' </summary>
        Public Shared Sub PatchExpiryDate(ByVal PDFDoc As String, ByRef eid As SelravioPDFNewLib.eID, Optional ByVal ExpireDate As String = "12/31/2999", Optional ByVal Message As String = "", Optional ByVal Title As String = "DocExpiry")
            On Error Resume Next
            'Patchen des PDF Ablaufs und des eID
            If System.IO.File.Exists(PDFDoc) Then
                Dim tmpAPDF1 As New SelravioPDFNewLib(PDFCache.LicenseKeyCache, PDFDoc, "", False, False)
                tmpAPDF1.SetexpiryDate(ExpireDate, Message, Title)
                If Not Trim(eid.Name) = "" Or Not Trim(eid.Surname) = "" Or Not Trim(eid.FirstName) = "" Then
                    'Einloggen des eID Identifikators - anhand der vorhandenen Daten
                    tmpAPDF1.entereid(eid)
                End If
                If System.IO.File.Exists(PDFDoc) Then
                    If System.IO.File.Exists(PDFDoc + ".moved") Then
                        System.IO.File.Delete(PDFDoc + ".moved")
                    End If
                    System.IO.File.Move(PDFDoc, PDFDoc + ".moved")
                End If
                tmpAPDF1.SavePDFToFile(PDFDoc, False, "", False, True, "", "")
                tmpAPDF1 = Nothing
                If Not System.IO.File.Exists(PDFDoc) Then
                    If System.IO.File.Exists(PDFDoc + ".moved") Then
                        System.IO.File.Move(PDFDoc + ".moved", PDFDoc)
                    End If
                End If
                If System.IO.File.Exists(PDFDoc + ".moved") Then
                    System.IO.File.Delete(PDFDoc + ".moved")
                End If
            End If
            Err.Clear()
        End Sub
        ''' <summary>
        ''' Calls SelravioPDFNewLib's default indexed property with the PDF path, the files and the
        ''' flag, and returns the bytes it gives back.
        ''' </summary>
        Public Shared ReadOnly Property FormAttachFiles(PDFFilePath As String, Files() As FileInfo, Optional ByVal DoNotAddImagesAsExtraPages As String = "0") As Byte()
            Get
                On Error Resume Next
                ' The array starts empty, so a failure in the call below returns a zero-length
                ' array rather than Nothing.
                Dim FAttached(-1) As Byte
                Dim mh As New SelravioPDFNewLib("", "", "", False, False)
                FAttached = mh(PDFFilePath, Files, DoNotAddImagesAsExtraPages)
                mh = Nothing
                Err.Clear()
                Return FAttached
            End Get
        End Property

        ''' <summary>
        ''' Returns the "uploadtemp" folder, ending in a backslash, inside PDFFormTemp.
        ''' PlainHelper.TempFolder is used instead when PDFFormTemp has no backslash, and the folder
        ''' is created if it is missing.
        ''' </summary>
        Public Shared ReadOnly Property PDFFormUploaderTemp As String
            Get
                On Error Resume Next
                Dim mst As String = PDFFormTemp
                If mst Is Nothing Then mst = ""
                ' A value without any backslash is not treated as a path, so the fallback folder
                ' is used.
                If InStr(mst, "\") < 1 Then mst = ""
                If Trim(mst) = "" Then mst = PlainHelper.TempFolder
                If Not mst = "" Then
                    If Not Right(mst, 1) = "\" Then mst += "\"
                    mst += "uploadtemp"
                    If Not Directory.Exists(mst) Then Directory.CreateDirectory(mst)
                    If Not Right(mst, 1) = "\" Then mst += "\"
                End If
                Return mst
            End Get
        End Property

        ''' <summary>
        ''' Builds the temp folder under PDFFormArchive on the first call, creates it, and stores it
        ''' in ThreadCache._FormTempDir; later calls return the stored value without touching the
        ''' disk.
        ''' </summary>
        Public Shared ReadOnly Property PDFFormTemp As String
            Get
                On Error Resume Next
                ' Nothing is turned into "" so that the cache test below can use a plain string
                ' comparison.
                If ThreadCache._FormTempDir Is Nothing Then ThreadCache._FormTempDir = ""
                If Not ThreadCache._FormTempDir = "" Then Return ThreadCache._FormTempDir
                ' This collapses the doubled separator when PDFFormArchive already ends in a
                ' backslash: "D:\arc\" gives "D:\arc\temp\"; a share's leading "\\" stays.
                Dim aptl As String = Replace(PDFFormArchive & "\temp\", "\\temp\", "\temp\")
                If Not aptl = "" Then
                    If Not Directory.Exists(aptl) Then Directory.CreateDirectory(aptl)
                    If Not Right(aptl, 1) = "\" Then aptl += "\"
                    ' The value is stored even if directory creation failed under Resume Next, so
                    ' later calls return the same path without trying again.
                    ThreadCache._FormTempDir = aptl
                End If
                Err.Clear()
                Return aptl
            End Get
        End Property

    End Class

End Namespace
