Imports System.IO
Imports Microsoft.Win32
Imports EldeRia.EldeRia
Imports System.Security.Cryptography
Namespace EldeRia
Partial Public Class FormGenerator

    Public Shared ReadOnly Property PDFUserTemp As String
        Get
            ' Errors from creating the folder are ignored; the path is still returned and cached.
            On Error Resume Next
            ' An empty cache value means not yet resolved; once set, the folder is returned
            ' without checking that it still exists.
            If Not ThreadCache._UserTempDir Is Nothing Then
            Else
                ThreadCache._UserTempDir = ""
            End If
            If ThreadCache._UserTempDir <> "" Then
                Return ThreadCache._UserTempDir
            End If
            ' PDFFormArchive always ends with a backslash, so the joined text has a doubled
            ' separator, e.g. "D:\Data\FormArchive\\UserTemp\", which the Replace collapses to a
            ' single one; a share's leading "\\" stays.
            Dim res As String = Replace(PDFFormArchive & "\UserTemp\", "\\UserTemp\", "\UserTemp\")
            If res <> "" Then
                If Not Directory.Exists(res) Then
                    Directory.CreateDirectory(res)
                End If
                If Right(res, 1) <> "\" Then res = res & "\"
                ThreadCache._UserTempDir = res
            End If
            Err.Clear()
            Return res
        End Get
    End Property

    ''' <summary>
    ''' We should get the path from the central registry
    ''' </summary>
    Public Shared ReadOnly Property PDFFormArchive() As String
        Get
            Dim res As String = ""
            If ThreadCache._pathCache Is Nothing Then ThreadCache._pathCache = ""
            If Not ThreadCache._pathCache Is Nothing And ThreadCache._pathCache <> "" Then
                Return ThreadCache._pathCache
            End If
            Dim webServerKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Selravio\WebServer", False)
            If Not webServerKey Is Nothing Then res = Trim(CStr(webServerKey.GetValue("PDFFormArchive"))) : webServerKey.Close()
            If res Is Nothing Or res = "" Then
                'So create a default entry
                Registry.LocalMachine.OpenSubKey("Software", True).CreateSubKey("Selravio")
                Registry.LocalMachine.OpenSubKey("Software\Selravio", True).CreateSubKey("WebServer")
                ' The archive defaults to a FormArchive folder under the upload folder and is
                ' written back to the registry, so later starts read it from there.
                res = UploadPath                                        'this will do all the housekeeping
                If Not Directory.Exists(res) Then Directory.CreateDirectory(res)
                If Not Right(res, 1) = "\" Then res = res & "\"
                res = res & "FormArchive\"
                If Not Directory.Exists(res) Then Directory.CreateDirectory(res)
                If Not Right(res, 1) = "\" Then res = res & "\"               'always add a backslash at the end
                'mkdir
                Directory.CreateDirectory(res)
                Registry.LocalMachine.OpenSubKey("Software\Selravio\WebServer", True).SetValue("PDFFormArchive", res)
            Else
                If Not Directory.Exists(res) Then Directory.CreateDirectory(res)
                If Not Right(res, 1) = "\" Then res = res & "\"      'always add a backslash at the end
            End If
            If Not Right(res, 1) = "\" Then res = res & "\"       'always add a backslash at the end
            If Not Directory.Exists(res) Then Directory.CreateDirectory(res)
            If Not Right(res, 1) = "\" Then res = res & "\"       'always add a backslash at the end
            ' This property has no On Error handler, so a registry or directory exception skips
            ' this cache and reaches the caller.
            ThreadCache._pathCache = res
            Return res
        End Get
    End Property

    ''' <summary>
    ''' just increase the Pagenumber of the Form to make Forms available for
    ''' download again
    ''' </summary>
    Public Shared Sub IncreasePageNumber(ByVal IniPath As String, ByVal Increment As Integer)
        On Error Resume Next
        ' Zero and negative increments change nothing.
        If Not Increment > 0 Then Exit Sub
        If IniPath Is Nothing Then Exit Sub
        If IniPath = "" Then Exit Sub
        If Not File.Exists(IniPath) Then Exit Sub
        Dim formini As New INIDatei(IniPath, False, False, Nothing)
        formini.UseUniCode = True
        formini.DoNotRetryWhenRead = True
        Dim prvalue As String
        Dim sektionen As String() = formini.SectionList("", Nothing) 'these are the form id organized as subsections
        For Each nextform In sektionen
            nextform = Trim$(nextform)
            prvalue = formini.WertLesen(nextform, "page", "", 10240, Nothing, "")
            Dim p_existiert As Boolean = False
            Err.Clear()
            Dim pagenumber As Integer
            ' Under Resume Next a non-numeric section name only sets Err.Number, so p_existiert is
            ' true just for section names that are positive integers.
            pagenumber = CInt(nextform)              'try to convert to integer <=> page number setting
            If Err.Number = 0 Then If pagenumber > 0 Then p_existiert = True     'so we have actually a page number
            If p_existiert Or (Val(prvalue) > 0) Then
                ' An unset or non-positive page counts as 1 before the increment. For example,
                ' page "3" with Increment 2 becomes "5", and an unset numeric section becomes "3".
                If prvalue < 1 Then                     'meaning that nothing is set yet
                    prvalue = CStr(1)
                End If
                Err.Clear()
                prvalue = CStr(CInt(prvalue) + Increment) 'Zeile kopieren (Pagenumber ezt. hochzaehlen)
                ' The value is written only when the conversion worked, so a non-numeric page
                ' value stays as it is.
                If Err.Number = 0 Then formini.WertSchreiben(nextform, "page", prvalue, "")
            End If
        Next
        ' Changes are written to disk once, after all sections are processed.
        formini.FlushObject2Disk()
        formini = Nothing
        Err.Clear()
    End Sub

    ''' <summary>
    '''  the actual thing - basically create a new entry and import this PDF forms file into iniFile
    ''' </summary>
    Public Shared Sub ImportPDF2IniFile(ByRef PDFPath As String, ByVal IniPath As String, _
    Optional ByRef PDFPassword As String = "", Optional ByRef LicenseKey As String = "")
        On Error Resume Next
        If PDFPath Is Nothing Then Exit Sub
        If IniPath Is Nothing Then Exit Sub
        If PDFPath = "" Then Exit Sub
        If IniPath = "" Then Exit Sub

        ' This is a substring test, not an extension check: "form.pdf.bak" also passes.
        If InStr(LCase(PDFPath), ".pdf") <= 0 Then Exit Sub
        If InStr(LCase(IniPath), ".ini") <= 0 Then Exit Sub

        If Not File.Exists(PDFPath) Then
            Exit Sub
        End If

        Dim PDFLib As New SelravioPDFNewLib(LicenseKey, PDFPath, PDFPassword, False, True)
        PDFLib.ImportPDF2IniFile(PDFPath, IniPath, PDFPassword, LicenseKey)
        PDFLib = Nothing
        Err.Clear()
    End Sub


    Public Shared ReadOnly Property DocumentContent(ByVal PDFDocumentPath As String, Optional ByVal PDFPassword As String = "") As SelravioPDFNewLib.PDFDocument
        Get
            On Error Resume Next
            Dim PDFLib As New SelravioPDFNewLib("", "", "", False, False)
            Dim Content As SelravioPDFNewLib.PDFDocument = PDFLib.GetDocumentContent(PDFDocumentPath, PDFPassword)
            PDFLib = Nothing
            Err.Clear()
            Return Content
        End Get
    End Property


    Public Shared ReadOnly Property PDFFromImage(ByVal ImageFilePath As String, Optional ByVal px As Integer = 0, Optional ByVal py As Integer = 0) As Byte()
        Get
            On Error Resume Next
            Dim PDFLib As New SelravioPDFNewLib("", "", "", False, False)
            Dim bytes() As Byte = PDFLib.PDFFromImage(ImageFilePath, px, py)            'convert to PDF
            PDFLib = Nothing
            Err.Clear()
            Return bytes
        End Get
    End Property


    Public Shared Function GetDAPageDimension(ByVal PDFPath As String, ByRef X As Integer, ByRef Y As Integer, _
    Optional page As Integer = 1, Optional Password As String = "") As Boolean
        On Error Resume Next
        Dim res As Boolean = False
        If PDFPath Is Nothing Then Exit Function
        If PDFPath = "" Then Exit Function
        If Not File.Exists(PDFPath) Then Exit Function
        res = SelravioPDFNewLib.GetDAPageDimension(PDFPath, X, Y, page, Password)
        Err.Clear()
        Return res
    End Function

    ''' <summary>
    ''' The result is always 2.2, whatever FontSize and teststring are passed.
    ''' </summary>
    Public Shared ReadOnly Property HTMLvsTEXTSizeFactor(Optional ByVal FontSize As Integer = 12, Optional ByVal teststring As String = "WAAA") As Double
        Get
            On Error Resume Next
            Return PDFCache.PDF_vs_TXTFactor
        End Get
    End Property


    Public Shared Function FontList() As Collection
        On Error Resume Next
        Dim PDFLib As New SelravioPDFNewLib("", "", "", False, False)
        Err.Clear()
        Return PDFLib.FontList
    End Function


    ''' <summary>
    ''' not ready opminimzed Alom hierational approach (Geht bis zu 10000 Files pro Ordner)
    ''' 100 x 100 = 10000 pfade mit 3tel pot. 10000 files pro pfad also 10 hoch 12-th files
    ''' sollte reichev
    ''' </summary>
    Public Shared Function PathFromFileID(ByVal FID As String, Optional ByRef OrgFileName As String = "", Optional ByRef ContentType As String = "") As String
        On Error Resume Next
        Dim res As String = ""                                      'Initialize 
        ' Tags, spaces and line breaks are removed first, because the value can carry more than
        ' the plain file ID.
        FID = Replace(FID, "<br>", "")
        FID = Replace(FID, "<hr>", "")
        FID = Replace(FID, "<", "")  'Sometimes (e.g. when CONFIRM is activated) more than the plain fileid param is provided as a value
        FID = Replace(FID, ">", "")  'Sometimes (e.g. when CONFIRM is activated) more than the plain fileid param is provided as a value
        FID = Replace(FID, " ", "")  'Sometimes (e.g. when CONFIRM is activated) more than the plain fileid param is provided as a value
        FID = Replace(FID, vbCr, "")  'Sometimes (e.g. when CONFIRM is activated) more than the plain fileid param is provided as a value
        FID = Replace(FID, vbLf, "")  'Sometimes (e.g. when CONFIRM is activated) more than the plain fileid param is provided as a value
        If FID Is Nothing = False And FID <> "" Then
            Dim worker As String = archivehelper.Hash2path(FID)              'The hashfunktion takes the first 3*2 (48bits = 281474976710656 possible) values and makes a special 3 level path out of that
            Dim basepath As String = UploadPath
            If Not basepath Is Nothing And worker Is Nothing = False And basepath <> "" And worker <> "" Then
                If Right(basepath, 1) <> "\" Then basepath = basepath & "\"
                Dim pfadteil1 As String = basepath & worker
                ' The metadata file sits at the hashed path plus ".selravio". Its Info section
                ' names the archived file, which lies in the same directory.
                Dim aloahaini As String = pfadteil1 & ".selravio"
                Dim path As String = (New FileInfo(aloahaini)).Directory.FullName
                If Right(path, 1) <> "\" Then path = path & "\"
                If File.Exists(aloahaini) Then
                    Dim meta As New INIDatei(aloahaini, False, False, Nothing)
                    meta.UseUniCode = True
                    meta.DoNotRetryWhenRead = True
                    ContentType = meta.WertLesen("Info", "ContentType", ContentType, 10240, Nothing, "")
                    OrgFileName = meta.WertLesen("Info", "OrgFileName", "", 10240, Nothing, "")
                    res = meta.WertLesen("Info", "ArchFileName", "", 10240, Nothing, "")
                    If res <> "" Then res = path & res
                    ' The result is "" when there is no metadata, no ArchFileName, or no archived
                    ' file. OrgFileName may still have been set from the metadata.
                    If Not File.Exists(res) Then res = ""
                    meta = Nothing
                End If
            End If
        End If
        Err.Clear()
        Return res
    End Function



    ''' <summary>
    ''' From Option: give me an all-uploads directory
    ''' </summary>
    Public Shared ReadOnly Property AdditionalFilesUploadPath() As String
        Get
            On Error Resume Next
            Dim basedir As Object
            basedir = UploadPath
            If Not basedir Is Nothing Then
                If basedir <> "" Then
                    If Right(CStr(basedir), 1) <> "\" Then
                        basedir = basedir + "\"
                    End If
                End If
            End If
            ' The result is the upload folder with a trailing backslash and, on a drive, with
            ' doubled separators collapsed (a share keeps its leading "\\", as in UploadPath).
            If InStr(CStr(basedir), ":") > 0 Then basedir = Replace(CStr(basedir), "\\", "\")
            AdditionalFilesUploadPath = CStr(basedir)
            Err.Clear()
            AdditionalFilesUploadPath = CStr(basedir)
        End Get
    End Property

    ''' <summary>
    ''' where should we put uploaded (more or less any received) files uploaded to the webserver (should be more or less hashed nomenclature)
    ''' </summary>
    Public Shared ReadOnly Property UploadPath As String
        Get
            On Error Resume Next
            If PDFCache.UploadPathCache Is Nothing Then PDFCache.UploadPathCache = ""
            ' The cached value counts only if it holds a backslash; an empty cache runs the
            ' registry lookup and fallbacks again.
            If InStr(PDFCache.UploadPathCache, "\") > 0 Then
                Return PDFCache.UploadPathCache
            End If
            ' The registry value has priority. The fallbacks below run only when it is missing or
            ' empty, and each fallback writes its result back to the registry.
            Dim res As String = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\UploadPath", True, False))
            If res Is Nothing Or res = "" Then
                'So create a default entry (beside win 98)
                res = FormIniDirectoryPath
                If Not res Is Nothing Then
                    If res <> "" Then
                        If Right(res, 1) <> "\" Then res = res & "\"
                        res = res & "\uploads"
                        Directory.CreateDirectory(res)
                        If Right(res, 1) <> "\" Then res = res & "\"
                        PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\UploadPath", True, False) = res
                    End If
                End If
            Else
                If Right(res, 1) <> "\" Then res = res & "\"
            End If
            ' The second fallback uses the application data folder when the form ini directory
            ' gave nothing.
            If res Is Nothing Or res = "" Then
                'So create a default entry (beside win 98)
                res = PlainHelper.ApplicationDataFolder
                If Not res Is Nothing Then
                    If res <> "" Then
                        If Right(res, 1) <> "\" Then res = res & "\"
                        res = res & "\Selravio\uploads"
                        Directory.CreateDirectory(res)
                        If Right(res, 1) <> "\" Then res = res & "\"
                        PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\UploadPath", True, False) = res
                    End If
                End If
            Else
                If Right(res, 1) <> "\" Then res = res & "\"
            End If
            If Right(res, 1) <> "\" Then
                res = res & "\"
            End If

            Err.Clear()
            If InStr(res, ":") > 0 Then       'otherwise this is probably a path to an UNC resource with NetBios/UNC format (\\server\c$\xyz)
                res = Replace(res, "\\", "\")
            End If
            PDFCache.UploadPathCache = res
            Err.Clear()
            Return res
        End Get
    End Property


    Public Shared ReadOnly Property FormHashID(ByVal FormID As String) As String
        Get

            On Error Resume Next
            Dim res As String = ""
            ' Spaces, case and punctuation are removed before hashing, so variants such as "Form
            ' A" and "forma" share one hash. Any change here changes every resulting hash.
            FormID = NormalizeFormID(LCase(Trim(Replace(FormID, " ", ""))))               'Important - remove all spaces for the right hash value
            'REMOVE ALL CHARACTERS < and >, also all chars [ and ] for a standardized hash value
            If PDFCache.FormIDHashCache Is Nothing Then PDFCache.FormIDHashCache = ""
            If PDFCache.FormIDHashCacheFormID Is Nothing Then PDFCache.FormIDHashCacheFormID = ""
            If FormID Is Nothing Then FormID = ""
            ' This is a single-entry cache, keyed on the last form ID that was hashed.
            SyncLock PDFCache.FormCacheLock
                If PDFCache.FormIDHashCache <> "" And PDFCache.FormIDHashCacheFormID <> "" Then
                    If PDFCache.FormIDHashCacheFormID = FormID Then
                        'SHORTCUT to htmlcript calls mass data and race condition
                        Return PDFCache.FormIDHashCache
                    End If
                End If
            End SyncLock
            FormID = Trim(Replace(FormID, "_", ""))
            FormID = Trim(Replace(FormID, "&", ""))
            FormID = Trim(Replace(FormID, ".", ""))
            FormID = Trim(Replace(FormID, "|", ""))
            FormID = Trim(Replace(FormID, "?", ""))
            '12 charakter - hax code reicht im prinzip aus. Mit Vielfachen nichtreserviertne charaketern
            'in etwa 2^(5*8) = 2^ 40 Formulare hinzunehmen (ausgeschlossen zweites mal!)
            Dim strx As String = LCase(Replace(PlainHelper.GenerateMD5_HEX(FormID), " ", ""))  'generate a hexnumber - normally shorted to 32 characters - 
            strx = Replace(strx, "\", "")
            strx = Replace(strx, "/", "")
            strx = Replace(strx, " ", "")
            res = strx
            SyncLock PDFCache.FormCacheLock
                PDFCache.FormIDHashCache = res
                PDFCache.FormIDHashCacheFormID = FormID
            End SyncLock
            Err.Clear()
            Return res
        End Get
    End Property


    Public Shared Function NormalizeFormID(ByVal FormID As String) As String
        On Error Resume Next
        Dim res As String = FormID
        ' This is a single-entry cache. An ID that normalizes to "" is never served from it and is
        ' computed again each time.
        SyncLock PDFCache.FormCacheLock
            If PDFCache.NonNormalizedFormID = FormID Then
                If PDFCache.NormalizedFormID <> "" Then
                    Return PDFCache.NormalizedFormID
                End If
            End If
        End SyncLock
        ' Example: "Form-A (v2)" becomes "formav2".
        res = LCase(Trim(Replace(res, " ", "")))
        res = Replace(res, "-", "")
        res = Replace(res, "_", "")
        res = Replace(res, """", "")
        res = Replace(res, "'", "")
        res = Replace(res, "@", "")
        res = Replace(res, "-", "")
        res = Replace(res, "_", "")
        res = Replace(res, "#", "")
        res = Replace(res, "+", "")
        res = Replace(res, "&", "")
        res = Replace(res, "\", "")
        res = Replace(res, "/", "")
        res = Replace(res, ">", "")
        res = Replace(res, "<", "")
        res = Replace(res, "(", "")
        res = Replace(res, ")", "")
        res = Replace(res, "{", "")
        res = Replace(res, "}", "")
        res = Replace(res, "[", "")
        res = Replace(res, "]", "")
        res = Replace(res, "\", "")
        res = Replace(res, "/", "")
        res = Replace(res, " ", "")
        res = Replace(res, "&", "")
        res = Replace(res, "?", "")
        res = Replace(res, ".", "")

        Dim i As Integer
        ' This removes codes 0 to 34, 91 to 96 and 126 to 255. Input is already lowercase here, so
        ' the 91 to 96 range removes no letters.
        For i = 0 To 255         'remove illegal characters for Win File Systems In Filenames
            If (i < 35) Then
                res = Trim(Replace(res, Chr(i), ""))
            Else
                If (i > 90) And (i < 97) Then
                    res = Trim(Replace(res, Chr(i), ""))
                Else
                    If (i > 125) Then
                        res = Trim(Replace(res, Chr(i), ""))
                    End If
                End If
            End If
        Next
        SyncLock PDFCache.FormCacheLock
            PDFCache.NormalizedFormID = res
            PDFCache.NonNormalizedFormID = FormID
        End SyncLock
        Err.Clear()
        Return res
    End Function

End Class
End Namespace
