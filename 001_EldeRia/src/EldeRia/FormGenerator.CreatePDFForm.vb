' Builds a fillable PDF form as a byte array from two INI descriptions, the master INI and the
' form INI, optionally laid over a letterhead PDF. After a license check, it reads document
' information and global settings. When needed, it turns a dynamic letterhead description into a
' PDF through a second FormGenerator and stores the result in the upload folder under a
' hash-derived path. It then counts pages from the numbered sections, builds the base document
' from the letterhead or from blank pages, sizes each page, and calls RenderFields. Finally it
' merges any append or prepend documents and saves. It reads and updates the shared fields
' _UniqueMasterFormID, _SelravioLicense and _lastError, and writes bookkeeping keys back into both
' INI objects.
Imports EldeRia.EldeRia
Imports System.IO
Imports System.Web
Namespace EldeRia
Partial Public Class FormGenerator

    ''' <summary>
    ''' Returns a zero-length array when the license check fails or PDFIni is Nothing. MotherForm
    ''' and No_SubmitButton are ByRef, so the caller sees the values assigned to them here.
    ''' MotherForm receives the stored master id when it is blank, and No_SubmitButton is replaced
    ''' by the INI setting unless it came in as "1".
    ''' </summary>
    Private Function CreatePDFForm(ByRef MasterIni As INIDatei, ByRef PDFIni As INIDatei, Optional ByRef UniqueID As String = "", Optional ByRef MotherForm As String = "", Optional ByRef No_SubmitButton As String = "0", Optional ByVal mailfieldsonly As String = "") As Byte()

        ' Every runtime error is skipped and execution goes on with the next statement. That is
        ' why conversions such as CInt are bracketed by Err.Clear and Err.Number tests, and why a
        ' failing library call simply leaves the document as it was.
        On Error Resume Next
        Dim Ok As Boolean, I, LastPage As Integer
        Dim Sections() As String, IniFile As INIDatei, MasterIniFile As INIDatei
        Dim AppendDoc, OrgLetterhead As String
        ' A bound of -1 makes a zero-length array, which is what callers get back whenever Ok
        ' stays False.
        Dim FormBytes(-1) As Byte
        ' The PDF object is created before the license lookup below, so it receives whatever
        ' _SelravioLicense held on entry, which may be blank or Nothing.
        Dim PeldeRex As New SelravioPDFNewLib(_SelravioLicense, "", "", False, False)
        Dim Letterhead, PrependDoc, DynLH, Author, Title, Subject, Keywords, Creator, Producer As String
        IniFile = Nothing
        MasterIniFile = Nothing
        ReDim Sections(-1)
        LastPage = 0
        ' A non-blank MotherForm seeds _UniqueMasterFormID only when that field is still blank.
        ' For example, with the field "A" and MotherForm "B", the field stays "A" and MotherForm
        ' stays "B". A blank MotherForm is overwritten with the stored id instead.
        If Trim(MotherForm) <> "" Then
            If Trim(_UniqueMasterFormID) = "" Then
                _UniqueMasterFormID = MotherForm
            End If
        Else
            MotherForm = _UniqueMasterFormID
        End If
        ' Both INI objects get Unicode and no-retry reading before any value is read from them
        ' below.
        MasterIni.UseUniCode = True
        MasterIni.DoNotRetryWhenRead = True
        PDFIni.UseUniCode = True
        PDFIni.DoNotRetryWhenRead = True
        If Not _SelravioLicense Is Nothing Then

        Else
            _SelravioLicense = ""
        End If
        ' Fallback chain for the license: the registry CSVs for ZUGFeRDsdk, ZUGFeRD and PDFViewer
        ' are tried in that order, and the first non-blank result stops the chain.
        If Trim(_SelravioLicense) = "" Then
            _SelravioLicense = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk)
        End If
        If Trim(_SelravioLicense) = "" Then
            _SelravioLicense = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD)
        End If
        If Trim(_SelravioLicense) = "" Then
            _SelravioLicense = LicKey.Registry_LicenseCSV(LicKey.Products.PDFViewer)
        End If
        ' ProcessLicense is called twice, once here only to log the outcome and once below to
        ' decide whether any PDF is built.
        If Not ProcessLicense(_SelravioLicense) Then
            PlainHelper.DotNetLogging("Selravio not licensed", "")
        Else
            PlainHelper.DotNetLogging("Selravio licensed", "")
        End If
        Ok = False
        ' Ok becomes True only when the license is accepted, the PDF object exists and PDFIni is
        ' not Nothing. Each failure sets _lastError and logs it.
        If ProcessLicense(_SelravioLicense) Then
            Err.Clear()
            If Not PeldeRex Is Nothing Then
                If Not PDFIni Is Nothing Then
                    Ok = True
                Else
                    _lastError = "Could not find the description ini"
                    PlainHelper.DotNetLogging(_lastError, "")

                End If
            Else
                _lastError = "Could not create internal PDF Lib. Please contact info@vendor.example"
                PlainHelper.DotNetLogging(_lastError, "")

            End If
            Err.Clear()
        Else
            _lastError = "Product not licensed. Please contact info@vendor.example"
            PlainHelper.DotNetLogging(_lastError, "")

            Err.Clear()
        End If
        If Ok Then
            Dim PageWidth, PageHeight, OrgPageCount As Integer
            Dim RawSection, PageValue, EveryPage As String
            Dim LetterHeadApplied As Boolean = False
            Dim I2, Start As Integer
            OrgPageCount = 0
            Letterhead = ReadINIProperty(MasterIni, PDFIni, "Global", "Letterhead", "")
            Author = ReadINIProperty(MasterIni, PDFIni, "Information", "Author", "")
            Title = ReadINIProperty(MasterIni, PDFIni, "Information", "Title", "")
            ' Falls back to the form's UniqueID. For example, UniqueID "INV7" gives the title
            ' "FormID: INV7", while a blank UniqueID leaves the title blank.
            If Trim(Title) = "" Then
                Title = ReadINIProperty(MasterIni, PDFIni, "Settings", "UniqueID", "")
                If Trim(Title) <> "" Then
                    Title = "FormID: " + Title
                End If
            End If
            Subject = ReadINIProperty(MasterIni, PDFIni, "Information", "Subject", "")
            Keywords = ReadINIProperty(MasterIni, PDFIni, "Information", "Keywords", "")
            Creator = ReadINIProperty(MasterIni, PDFIni, "Information", "Creator", "")
            Producer = ReadINIProperty(MasterIni, PDFIni, "Information", "Producer", "")
            PageWidth = Page_Width(MasterIni, PDFIni, "Global")
            PageHeight = Page_Height(MasterIni, PDFIni, "Global")
            ' Start begins as the page count of the still-empty PDF object and is raised to at
            ' least 1 below. It is only compared with OrgPageCount later, to decide whether the
            ' per-page sizing loop runs.
            Start = PeldeRex.Pages
            AppendDoc = ReadINIProperty(MasterIni, PDFIni, "Global", "AppendDocument", "")
            PrependDoc = ReadINIProperty(MasterIni, PDFIni, "Global", "PrependDocument", "")
            OrgLetterhead = ""
            DynLH = ReadINIProperty(MasterIni, PDFIni, "Global", "DynamicLetterhead", "")
            ' A caller value of "1" forces each of these two flags. Any other value is replaced by
            ' the INI setting, which may be blank.
            If No_SubmitButton <> "1" Then
                No_SubmitButton = ReadINIProperty(MasterIni, PDFIni, "Global", "nosubmitbutton", "")
            End If
            If mailfieldsonly <> "1" Then
                mailfieldsonly = ReadINIProperty(MasterIni, PDFIni, "Global", "mailfieldsonly", "")
            End If
            If Start < 1 Then
                Start = 1
            End If
            ' Sizes under 10 are treated as unset and fall back to a width of 595 and a height of
            ' 842.
            If PageWidth < 10 Then
                PageWidth = 595
            End If
            If PageHeight < 10 Then
                PageHeight = 842
            End If
            ' An empty setting is written back to both INIs as "none". The local variable stays
            ' empty, so no merge is attempted later.
            If AppendDoc Is Nothing Or AppendDoc = "" Then
                PDFIni.WertSchreiben("Global", "AppendDocument", "none", "")
                MasterIni.WertSchreiben("Global", "AppendDocument", "none", "")
            End If
            If PrependDoc Is Nothing Or PrependDoc = "" Then
                PDFIni.WertSchreiben("Global", "PrependDocument", "none", "")
                MasterIni.WertSchreiben("Global", "PrependDocument", "none", "")
            End If
            ' When the DynamicLetterhead description resolves through FormIniPath to an existing
            ' file, that path becomes OrgLetterhead and the subject becomes "LetterheadID: " plus
            ' the name. Letterhead then holds the name itself rather than a file path, so it
            ' normally fails the existence test below and enters the conversion branch.
            If Not DynLH Is Nothing Then
                If DynLH <> "" Then
                    If Trim(DynLH) <> "" Then
                        OrgLetterhead = FormIniPath(Trim(DynLH))
                        If OrgLetterhead <> "" Then
                            If Not System.IO.File.Exists(OrgLetterhead) Then
                                OrgLetterhead = ""
                            End If
                        End If
                        If OrgLetterhead <> "" Then
                            Subject = "LetterheadID: " + DynLH
                            Letterhead = DynLH
                        End If
                    End If
                End If
            End If
            If Letterhead Is Nothing Or Letterhead = "" Then
                PDFIni.WertSchreiben("Global", "Letterhead", "none", "")
                MasterIni.WertSchreiben("Global", "Letterhead", "none", "")
            End If

            ' An existing letterhead file is used as it is. A name that is not a file and does not
            ' contain ".pdf" is converted only when OrgLetterhead still exists. Anything else ends
            ' with an empty Letterhead.
            If Not Letterhead Is Nothing Then
                If Letterhead <> "" Then
                    If Not System.IO.File.Exists(Letterhead) Then
                        If InStr(LCase(Letterhead), ".pdf") = 0 Then
                            If OrgLetterhead <> "" Then
                                If Not System.IO.File.Exists(OrgLetterhead) Then
                                    OrgLetterhead = ""
                                Else
                                    ' The letterhead description is copied to a temporary .ini
                                    ' that shares its GUID-based base name with the temporary .pdf
                                    ' path. A separate generator's GetPDFForm is then called with
                                    ' that .pdf path, the letterhead name, the master id and both
                                    ' flags. Both temporary files are deleted afterwards.
                                    Dim NewGen As FormGenerator = New FormGenerator("")
                                    Dim OrgIniPath As String
                                    Dim ConvertedPDF() As Byte
                                    Dim TempFile, TempFileIni, TempFileResult As String
                                    Dim TempFolder As String = PlainHelper.TempFolder
                                    If Right(TempFolder, 1) <> "\" Then
                                        TempFolder = TempFolder & "\"
                                    End If
                                    ' For example, the temp folder "C:\Temp" first gains a
                                    ' trailing backslash, then the GUID string with spaces and
                                    ' dashes removed forms the unique base name.
                                    TempFile = TempFolder + Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", "")
                                    TempFileIni = TempFile + ".ini"
                                    TempFileResult = TempFile + ".pdf"
                                    System.IO.File.Copy(OrgLetterhead, TempFileIni)
                                    OrgIniPath = Letterhead
                                    ConvertedPDF = NewGen.GetPDFForm(TempFileResult, Letterhead, _UniqueMasterFormID, No_SubmitButton, mailfieldsonly)
                                    NewGen = Nothing
                                    Err.Clear()
                                    System.IO.File.Delete(TempFileIni)
                                    System.IO.File.Delete(TempFileResult)
                                    ' Err is cleared just before the length test, so the
                                    ' Err.Number test inside it only reflects an error raised by
                                    ' reading ConvertedPDF.Length.
                                    Err.Clear()
                                    If ConvertedPDF.Length > 0 Then
                                        If Err.Number = 0 Then
                                            Dim UploadFolder As String
                                            Dim strPathConverted, FullPath, ID, OrgIniFile As String
                                            Dim LetterheadIniPath As String
                                            Dim LetterheadIniFile As INIDatei, OrgFileNam As String
                                            Dim LastUsedID, DynLHHash, LetterGeneratedBy As String
                                            UploadFolder = UploadPath
                                            If UploadFolder <> "" Then
                                                If Right(UploadFolder, 1) <> "\" Then
                                                    UploadFolder = UploadFolder + "\"
                                                End If
                                            End If
                                            FullPath = ""
                                            ' The fresh storage key is the hex hash of the
                                            ' converted bytes with any backslashes stripped. It is
                                            ' used only when no earlier key applies below.
                                            ID = Replace(archivehelper.MD_5HashHEX(ConvertedPDF, "\"), "\", "")
                                            ' The previous state comes from two places.
                                            ' DynLetterheadHash and LetterGeneratedBy are read
                                            ' from the form INI. LastUsedID and LastUsedPath are
                                            ' read from the letterhead's own INI, which is located
                                            ' through FormIniPath.
                                            DynLHHash = PDFIni.WertLesen("Global", "DynLetterheadHash", "", 10240, Nothing, "")
                                            LetterGeneratedBy = PDFIni.WertLesen("Global", "LetterGeneratedBy", "", 10240, Nothing, "")
                                            LetterheadIniPath = FormIniPath(OrgIniPath)
                                            LetterheadIniFile = New INIDatei(LetterheadIniPath, False, False, Nothing)
                                            LetterheadIniFile.UseUniCode = True
                                            LetterheadIniFile.DoNotRetryWhenRead = True
                                            LastUsedID = LetterheadIniFile.WertLesen("Letterhead", "LastUsedID", "", 10240, Nothing, "")
                                            OrgIniFile = LetterheadIniFile.WertLesen("Letterhead", "LastUsedPath", "", 10240, Nothing, "")
                                            ' A LastUsedID stored with the letterhead wins. It
                                            ' becomes both the key and the folder, and the PDF
                                            ' currently named in the form's Global/Letterhead is
                                            ' deleted so it can be regenerated.
                                            If LastUsedID <> "" Then
                                                ID = LastUsedID
                                                DynLHHash = LastUsedID
                                                FullPath = archivehelper.Hash2path(Replace(LastUsedID, "\", ""))
                                                System.IO.File.Delete(PDFIni.WertLesen("Global", "Letterhead", "", 10240, Nothing, ""))
                                            Else
                                                ' The form INI's stored hash is kept only when
                                                ' LetterGeneratedBy matches OrgLetterhead
                                                ' case-insensitively and both are non-blank. For
                                                ' example, "c:\f\lh.ini" matches "C:\F\LH.ini". The
                                                ' old letterhead file is then deleted. In every
                                                ' other case the stored hash is dropped and the new
                                                ' ID decides the folder.
                                                If LCase(LetterGeneratedBy) = LCase(OrgLetterhead) Then

                                                    If Trim(LetterGeneratedBy) <> "" And Trim(OrgLetterhead) <> "" Then
                                                        System.IO.File.Delete(PDFIni.WertLesen("Global", "Letterhead", "", 10240, Nothing, ""))
                                                    Else
                                                        DynLHHash = ""
                                                    End If
                                                Else
                                                    DynLHHash = ""
                                                End If
                                                ' A kept hash goes through Hash2path, has its
                                                ' backslashes stripped, and goes through Hash2path
                                                ' again to form FullPath.
                                                If DynLHHash <> "" Then
                                                    DynLHHash = archivehelper.Hash2path(DynLHHash)
                                                End If
                                                If DynLHHash <> "" Then
                                                    FullPath = archivehelper.Hash2path(Replace(DynLHHash, "\", ""))
                                                Else
                                                    FullPath = archivehelper.Hash2path(Replace(ID, "\", ""))
                                                End If
                                            End If
                                            ' The value recorded is ID, which is either the fresh
                                            ' hash or the reused LastUsedID. Recording the source
                                            ' description lets a later run take the matching
                                            ' branch above.
                                            PDFIni.WertSchreiben("Global", "DynLetterheadHash", ID, "")
                                            PDFIni.WertSchreiben("Global", "LetterGeneratedBy", OrgLetterhead, "")
                                            ' With an empty UploadPath the folder is relative to
                                            ' the process's current directory.
                                            strPathConverted = UploadFolder + FullPath
                                            If Not Directory.Exists(strPathConverted) Then
                                                Directory.CreateDirectory(strPathConverted)
                                            End If
                                            ' The trailing backslash is dropped so that the .pdf
                                            ' and .selravio files sit beside the folder just
                                            ' created, carrying its name.
                                            If Right(strPathConverted, 1) = "\" Then
                                                strPathConverted = Left(strPathConverted, Len(strPathConverted) - 1)
                                            End If
                                            Dim strFileName, strIniFile, strOrgFileName As String
                                            strFileName = strPathConverted + ".pdf"
                                            strIniFile = strPathConverted + ".selravio"
                                            ' Any PDF already stored under this name is replaced
                                            ' by the new bytes.
                                            If System.IO.File.Exists(strFileName) Then
                                                System.IO.File.Delete(strFileName)
                                            End If
                                            System.IO.File.WriteAllBytes(strFileName, ConvertedPDF)
                                            ' The letterhead INI is updated only after the file is
                                            ' confirmed on disk. LastUsedID is FullPath stripped
                                            ' of spaces and backslashes, so later runs reuse this
                                            ' same storage location.
                                            If System.IO.File.Exists(strFileName) Then
                                                LetterheadIniFile.WertSchreiben("Letterhead", "LastUsedPath", strFileName, "")
                                                LetterheadIniFile.WertSchreiben("Letterhead", "LastUsedID", Replace(Replace(FullPath, " ", ""), "\", ""), "")
                                                LetterheadIniFile = Nothing
                                                Letterhead = strFileName
                                                Dim docWidth, docHeight As Integer
                                                docWidth = 0
                                                docHeight = 0
                                                ' The size of page 1 of the stored PDF is recorded
                                                ' as LetterheadX and LetterheadY only when both
                                                ' values are positive.
                                                If GetDAPageDimension(strFileName, docWidth, docHeight, 1, "") Then
                                                    If docWidth > 0 And docHeight > 0 Then
                                                        PDFIni.WertSchreiben("Global", "LetterheadX", CStr(docWidth), "")
                                                        PDFIni.WertSchreiben("Global", "LetterheadY", CStr(docHeight), "")
                                                    End If
                                                End If
                                                ' From here on the form INI names the stored PDF as
                                                ' its letterhead, so later reads of
                                                ' Global/Letterhead find a real file.
                                                PDFIni.WertSchreiben("Global", "LetterheadID", Replace(FullPath, "\", ""), "")
                                                PDFIni.WertSchreiben("Global", "Letterhead", strFileName, "")
                                                Dim NewIniFile As INIDatei
                                                NewIniFile = New INIDatei(strIniFile, False, False, Nothing)
                                                NewIniFile.UseUniCode = True
                                                NewIniFile.DoNotRetryWhenRead = True
                                                strOrgFileName = LCase(Trim(Split(strFileName, "\")(UBound(Split(strFileName, "\")))))
                                                OrgFileNam = Trim(OrgIniPath) + ".pdf"
                                                NewIniFile.WertSchreiben("Info", "UploadFilePath", strFileName, "")
                                                NewIniFile.WertSchreiben("Info", "ContentType", "application/pdf", "")
                                                NewIniFile.WertSchreiben("Info", "Length", CStr(ConvertedPDF.Length), "")
                                                NewIniFile.WertSchreiben("Info", "FileID", Replace(FullPath, "\", ""), "")
                                                NewIniFile.WertSchreiben("Info", "OrgFileName", OrgFileNam, "")
                                                NewIniFile.WertSchreiben("Info", "ArchFileName", strOrgFileName, "")
                                                NewIniFile.WertSchreiben("Info", "GeneratedFrom", OrgLetterhead, "")
                                                NewIniFile.WertSchreiben("Info", "Hash", ID, "")
                                                NewIniFile = Nothing
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The letterhead applies only if a file exists at this point.
                    ' LetterHeadApplied then stops the later loop from resizing its pages.
                    If Not System.IO.File.Exists(Letterhead) Then
                        Letterhead = ""
                    Else
                        LetterHeadApplied = True
                    End If
                Else
                    Letterhead = ""
                End If
            Else
                Letterhead = ""
            End If
            ' Two passes are made, first over the master INI and then over the form INI. Only one
            ' of IniFile and MasterIniFile is set in each pass, so ReadINIProperty sees just that
            ' source. The second-pass values, Nothing and PDFIni, remain set after the loop, so
            ' every later read that uses these variables reads only the form INI.
            For I = 1 To 2
                Select Case I
                    Case 1
                        Sections = MasterIni.SectionList("", Nothing)
                        IniFile = MasterIni
                        MasterIniFile = Nothing
                    Case 2
                        Sections = PDFIni.SectionList("", Nothing)
                        IniFile = Nothing
                        MasterIniFile = PDFIni
                End Select
                Dim SectionName As String
                Dim SectionNumber As Integer
                Dim Tok As String, PageNumbers() As String
                For Each RawSection In Sections
                    ' Only sections whose bracket-stripped name converts with CInt count. "[12]"
                    ' counts, while "Global" raises an error and is skipped. Each such section's
                    ' "page" value is a comma list, and each integer token raises LastPage and
                    ' OrgPageCount to the maximum seen. For example, "1,3" and "2" give 3, and
                    ' non-numeric tokens are ignored.
                    SectionName = Trim(Replace(Replace(RawSection, "[", ""), "]", ""))
                    Err.Clear()
                    SectionNumber = CInt(SectionName)
                    If Err.Number = 0 Then
                        PageValue = ReadINIProperty(IniFile, MasterIniFile, SectionName, "page", "")
                        PageNumbers = Split(PageValue, ",")
                        If Err.Number = 0 Then
                            For Each Tok In PageNumbers
                                Err.Clear()
                                I2 = CInt(Tok)
                                If Err.Number = 0 Then
                                    If I2 > LastPage Then
                                        LastPage = I2
                                    End If
                                    If I2 > OrgPageCount Then
                                        OrgPageCount = I2
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next

            ' When no section names a page, PageCount decides the count. Otherwise the maximum
            ' found is written back as Global/Pages.
            If OrgPageCount < 1 Then
                OrgPageCount = CInt(PageCount(MasterIni, PDFIni))
            Else
                PDFIni.WertSchreiben("Global", "Pages", CStr(OrgPageCount), "")
            End If

            ' Defaults to "0". Because this read uses the second-pass variables, only the form
            ' INI's value is seen.
            EveryPage = Trim(ReadINIProperty(IniFile, MasterIniFile, "Global", "LetterheadOnEveryPage", "0"))

            If Not Letterhead Is Nothing Then
                If Letterhead <> "" Then
                    If System.IO.File.Exists(Letterhead) Then
                        ' The letterhead is loaded, then FixDocument, MergeLayers and GetPageSize
                        ' for page 1 are called before its pages are counted.
                        PeldeRex.LoadPDFFromFile(Letterhead, False, "", "", False, "", "", "", "", "", "")
                        PeldeRex.FixDocument()
                        PeldeRex.MergeLayers()
                        PeldeRex.GetPageSize(1, PageWidth, PageHeight)
                        LastPage = PeldeRex.Pages
                        ' When a multi-page letterhead has more pages than the form needs,
                        ' DeletePages(2, LastPage - 1) is called and the count is read again. Any
                        ' letterhead that still has more than one page forces EveryPage to "1".
                        If LastPage > 1 Then
                            If LastPage > OrgPageCount Then
                                PeldeRex.DeletePages(2, LastPage - 1)
                                LastPage = PeldeRex.Pages
                            End If
                        End If
                        If LastPage > 1 Then
                            EveryPage = "1"
                        End If
                        ' A converted dynamic letterhead is extended to the form's page count. Its
                        ' last page is cloned when EveryPage is "1"; otherwise blank pages are
                        ' inserted. For example, 4 form pages, 1 letterhead page and EveryPage "0"
                        ' give InsertPages(2, 3). Each page then takes the size from its "pageN"
                        ' section when both values are positive integers.
                        If DynLH <> "" And OrgLetterhead <> "" Then
                            If OrgPageCount > 1 Then
                                If EveryPage = "1" Then
                                    If OrgPageCount - LastPage > 0 Then
                                        PeldeRex.ClonePage(LastPage, OrgPageCount - LastPage, True)
                                    End If
                                Else
                                    If OrgPageCount - LastPage > 0 Then
                                        PeldeRex.InsertPages(LastPage + 1, OrgPageCount - LastPage)
                                    End If
                                End If
                            End If
                            For I = 1 To OrgPageCount
                                Dim PageH, PageW As String
                                PageH = ReadINIProperty(IniFile, MasterIniFile, "page" & I.ToString, "PageHeight", "")
                                PageW = ReadINIProperty(IniFile, MasterIniFile, "page" & I.ToString, "PageWidth", "")
                                If Not PageH Is Nothing And Not PageW Is Nothing Then
                                    If PageH <> "" And PageW <> "" Then
                                        Err.Clear()
                                        If CInt(PageH) > 0 And CInt(PageW) > 0 Then
                                            If Err.Number = 0 Then
                                                PeldeRex.SetPageSize(I, CInt(PageW), CInt(PageH))
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            PeldeRex.FixDocument()
                            PeldeRex.MergeLayers()
                        Else
                            ' For a static letterhead, the last page is cloned OrgPageCount minus
                            ' current pages times, with the third argument False.
                            PeldeRex.ClonePage(PeldeRex.Pages, OrgPageCount - PeldeRex.Pages, False)
                        End If
                    Else
                        ' The letterhead name is non-empty but no file exists at this point, so a
                        ' blank document is built with the fallback size and OrgPageCount pages.
                        PeldeRex.NewDocument()
                        PeldeRex.FixDocument()
                        PeldeRex.MergeLayers()
                        PeldeRex.SetPageSize(1, PageWidth, PageHeight)
                        PeldeRex.SetTabOrderMode("R")
                        If OrgPageCount > 1 Then
                            PeldeRex.InsertPages(2, OrgPageCount - 1)
                        End If
                        PeldeRex.FixDocument()
                        PeldeRex.MergeLayers()
                    End If
                Else
                    ' Without a letterhead, the first page takes the global size and the remaining
                    ' pages are inserted. For example, 3 pages give InsertPages(2, 2). Each page's
                    ' own section may then override its size.
                    PeldeRex.NewDocument()
                    PeldeRex.SetPageSize(1, PageWidth, PageHeight)
                    If OrgPageCount > 1 Then
                        PeldeRex.InsertPages(2, OrgPageCount - 1)
                    End If
                    PeldeRex.SetTabOrderMode("R")
                    For I = 1 To OrgPageCount
                        Dim PageH, PageW As String
                        PageH = ReadINIProperty(IniFile, MasterIniFile, "page" & I.ToString, "PageHeight", "")
                        PageW = ReadINIProperty(IniFile, MasterIniFile, "page" & I.ToString, "PageWidth", "")
                        If Not PageH Is Nothing And Not PageW Is Nothing Then
                            If PageH <> "" And PageW <> "" Then
                                Err.Clear()
                                If CInt(PageH) > 0 And CInt(PageW) > 0 Then
                                    If Err.Number = 0 Then
                                        PeldeRex.SetPageSize(I, CInt(PageW), CInt(PageH))
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Else
                ' A Nothing letterhead gives the same blank document, without per-page sizes.
                PeldeRex.NewDocument()
                PeldeRex.SetPageSize(1, PageWidth, PageHeight)
                If OrgPageCount > 1 Then
                    PeldeRex.InsertPages(2, OrgPageCount - 1)
                End If
                PeldeRex.SetTabOrderMode("R")
            End If
            ' The sizing loop runs only when the form has more pages than Start, which is at least
            ' 1. So a one-page form skips it. On a three-page form, each page takes the size from
            ' its "pageN" section or else the global size, unless a letterhead was applied, in
            ' which case pages keep the letterhead's sizes.
            If Start < OrgPageCount Then

                For I = 1 To PeldeRex.Pages
                    Dim PageH, PageW As String
                    Dim bDone As Boolean = False

                    If LetterHeadApplied Then
                    Else
                        PageH = ReadINIProperty(IniFile, MasterIniFile, "page" & I.ToString, "PageHeight", "")
                        PageW = ReadINIProperty(IniFile, MasterIniFile, "page" & I.ToString, "PageWidth", "")
                        If Not PageH Is Nothing And Not PageW Is Nothing Then
                            If PageH <> "" And PageW <> "" Then
                                Err.Clear()
                                If CInt(PageH) > 0 And CInt(PageW) > 0 Then
                                    If Err.Number = 0 Then
                                        PeldeRex.SetPageSize(I, CInt(PageW), CInt(PageH))
                                        bDone = True
                                    End If
                                End If
                            End If
                        End If
                        If Not bDone Then
                            PeldeRex.SetPageSize(I, PageWidth, PageHeight)
                        End If
                    End If
                Next
            End If

            ' Fonts are enumerated before fields are rendered. RenderFields receives
            ' No_SubmitButton as possibly replaced from the INI above.
            Call enumFonts(PeldeRex)
            Call RenderFields(PeldeRex, MasterIni, PDFIni, UniqueID, _UniqueMasterFormID, No_SubmitButton)
            PeldeRex.SetInformation(Author, Title, Subject, Keywords, Producer, Creator)
            ' Buttons are moved before any other document is merged, so at that point the last
            ' page is still the form's own.
            PeldeRex.MoveButtons2LastPage(1, -1)
            PeldeRex.MoveNoneButtons2LastPage(1, -1)
            ' AppendDocument is merged with True and PrependDocument with False. Values of "none"
            ' or missing files are skipped by the existence test. The document information is set
            ' again only after a merge took place.
            Dim AppendOk As Boolean = False
            If AppendDoc <> "" Then
                If System.IO.File.Exists(AppendDoc) Then
                    PeldeRex.MergeDocument2Current(AppendDoc, True)
                    AppendOk = True
                End If
            End If
            If PrependDoc <> "" Then
                If System.IO.File.Exists(PrependDoc) Then
                    PeldeRex.MergeDocument2Current(PrependDoc, False)
                    AppendOk = True
                End If
            End If
            If AppendOk Then
                PeldeRex.SetInformation(Author, Title, Subject, Keywords, Producer, Creator)
            End If
            PeldeRex.SetTabOrderMode("R")
            PeldeRex.RemoveXFAEntries()
            PeldeRex.SetTabOrderMode("R")
            ' A "1" is stored both as custom info and as public custom info in the saved PDF.
            If mailfieldsonly Is Nothing Then
                mailfieldsonly = "0"
            End If
            If mailfieldsonly = "1" Then
                PeldeRex.SetCustomInfo("mailfieldsonly", mailfieldsonly)
                PeldeRex.SetPublicCustomInfo("mailfieldsonly", mailfieldsonly)
            End If
            ' The PDF object is released and a collection is forced before the bytes are returned.
            ' The array is zero-length whenever Ok was False.
            FormBytes = PeldeRex.SavePDFToArray("", "", "")
        End If
        PeldeRex = Nothing
        GC.Collect()
        Return FormBytes
        Err.Clear()
    End Function
End Class
End Namespace
