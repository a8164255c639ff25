' Works out where form INI files live, holds the license state of the form generator, and returns
' PDF form bytes. The constructor picks a license key from its argument, the shared cache or
' stored registry values, and hands it to ProcessLicense, which sets the licensed fields and
' stores newly supplied keys. GetPDFForm derives a companion INI path from the PDF path and makes
' sure the local INI and any master INI named in it carry a UniqueID. It then builds the PDF
' through CreatePDFForm when the file does not exist yet, or otherwise reads the existing file.
' Every member runs under On Error Resume Next, so failing steps are skipped rather than raised.
Imports System.IO
Imports System.Web
Imports System.Xml

Imports System.Security.Cryptography.X509Certificates
Imports System.ComponentModel
Imports System.Threading.Thread
Imports System.Security.Cryptography
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms

Namespace EldeRia
Partial Public Class FormGenerator
    Private _SelravioLicense As String = ""
    ''' <summary>
    ''' Starts at none and is set only by ProcessLicense from the key it is given.
    ''' </summary>
    Private _LicenseType As LicKey.LicenseType = LicKey.LicenseType.none
    Private _LicenseProduct As LicKey.Products = LicKey.Products.unknown
    Private _IsLicensed As Boolean = False
    ''' <summary>
    ''' ProcessLicense replaces the count read from the key with 1001 whenever it grants a license.
    ''' </summary>
    Private _licensedUser As Integer = 0
    Private _lastError As String = ""

    ''' <summary>
    ''' Holds the first UniqueID or MotherForm seen by this instance and is kept across GetPDFForm
    ''' calls, so later forms are tied to the same master form.
    ''' </summary>
    Private _UniqueMasterFormID As String = ""
    Private FindBestHeightCache As Double = 0
    Private FindBestHeightCacheGroup As Object = ""
    Private PostURLCache As String = ""

    Public Shared ReadOnly Property TemplateINIPath(Optional UserGroup As String = "") As String
        Get
            On Error Resume Next
            Dim retv As String = ""
            Dim PDFFormPath As String
            PDFFormPath = FormIniDirectoryPath
            ' The trailing backslash is added only to a non-empty directory, so with no directory
            ' the INI name stays relative.
            If PDFFormPath IsNot Nothing And PDFFormPath <> "" Then
                If Microsoft.VisualBasic.Right(PDFFormPath, 1) <> "\" Then PDFFormPath += "\"
            End If

            ' The group is lowercased and its spaces removed before it is used as a file name
            ' prefix, so "Sales Team" gives "salesteam_templates.ini".
            UserGroup = LCase(Replace(UserGroup, " ", ""))

            If UserGroup <> "" Then
                retv = PDFFormPath + UserGroup + "_templates.ini"
            Else
                retv = PDFFormPath + "templates.ini"
            End If
            ' The placeholder writes create the missing file, and the deletions that follow take
            ' those test entries out again, so callers can rely on the file existing.
            If Not File.Exists(retv) Then
                With New INIDatei(retv)
                    .UseUniCode = True
                    .DoNotRetryWhenRead = True
                    .WertSchreiben("Templates", "test", "test")
                    .WertSchreiben("test", "test", "test")
                    .WertSchreiben("Templates", "test", "")
                    .WertSchreiben("test", "test", "")

                    .SchlüsselLöschen("test", "test")
                    .SchlüsselLöschen("Templates", "test")
                    .SektionLöschen("test")
                End With
            End If
            TemplateINIPath = retv
            Err.Clear()

            Return retv
        End Get
    End Property
    Public Shared ReadOnly Property FormIniDirectoryPath As String
        Get
            On Error Resume Next
            If PDFCache.FormIniDirectoryPathCache Is Nothing Then PDFCache.FormIniDirectoryPathCache = ""
            ' A cached value counts as valid only if it holds a backslash, so an empty or unset
            ' cache makes the path be resolved again.
            If InStr(PDFCache.FormIniDirectoryPathCache, "\", CompareMethod.Binary) > 0 Then
                FormIniDirectoryPath = PDFCache.FormIniDirectoryPathCache
            Else
                ' Lookup order is the registry FormsPath, then the install folder plus "Forms",
                ' then the application data folder plus "Selravio\Forms".
                Dim FormsPath As String = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\FormsPath", True, False))
                If FormsPath Is Nothing Or FormsPath = "" Then
                    FormsPath = PlainHelper.GetInstallPath()
                    If FormsPath IsNot Nothing Then
                        If FormsPath <> "" Then
                            If Right(FormsPath, 1) <> "\" Then FormsPath += "\"
                            ' The result here is joined to a path that already ends in a
                            ' backslash, which is why doubled separators are collapsed further
                            ' down.
                            FormsPath += "\Forms"
                            Directory.CreateDirectory(FormsPath)
                            If Right(FormsPath, 1) <> "\" Then FormsPath += "\"
                            ' The derived folder is written back to the registry, so the next
                            ' resolution takes it straight from the registry value.
                            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\FormsPath", True, False) = FormsPath
                        End If
                    End If
                Else
                    If Right(FormsPath, 1) <> "\" Then FormsPath += "\"
                End If

                If FormsPath Is Nothing Or FormsPath = "" Then
                    FormsPath = PlainHelper.ApplicationDataFolder
                    If FormsPath IsNot Nothing Then
                        If FormsPath <> "" Then
                            If Right(FormsPath, 1) <> "\" Then FormsPath += "\"
                            FormsPath += "\Selravio\Forms"
                            Directory.CreateDirectory(FormsPath)
                            If Right(FormsPath, 1) <> "\" Then FormsPath += "\"
                            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\FormsPath", True, False) = FormsPath
                        End If
                    End If
                Else
                    If Right(FormsPath, 1) <> "\" Then FormsPath += "\"
                End If

                ' Whatever branch ran, the returned path ends in a backslash, so callers can
                ' append file names directly.
                If Right(FormsPath, 1) <> "\" Then FormsPath += "\"
                Err.Clear()
                ' Doubled backslashes are collapsed only for drive-letter paths, which leaves the
                ' leading double backslash of a UNC path intact.
                If InStr(FormsPath, ":", CompareMethod.Binary) > 0 Then
                    FormsPath = Replace(FormsPath, "\\", "\")
                End If
                ' Stored in the shared PDFCache, so later calls, including calls from other
                ' instances, skip the registry and folder lookups.
                PDFCache.FormIniDirectoryPathCache = FormsPath
                FormIniDirectoryPath = FormsPath
            End If
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Checks a key only while the instance is not yet licensed, so a second call after success
    ''' changes nothing and just returns true.
    ''' </summary>
    Private Function ProcessLicense(Optional LicenseKey As String = "") As Boolean
        On Error Resume Next
        Dim LicField As String = ""
        Dim kLicenseKey As String = ""


        If _IsLicensed = False Then
            If LicenseKey Is Nothing Then LicenseKey = ""
            If LicenseKey = "" Then
                If Trim(PDFCache.LicenseKeyCache) <> "" Then LicenseKey = Trim(PDFCache.LicenseKeyCache)
            End If
            If LicenseKey = "" Then
                ' Only the first comma-separated entry of the stored value is taken, and only if
                ' the value holds a comma at all; a value without a comma leaves the key empty.
                LicField = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk)
                If LicField IsNot Nothing Then
                    LicField = Replace(Trim(LicField), " ", "")
                    If LicField <> "" Then
                        If InStr(LicField, ",", CompareMethod.Binary) > 0 Then
                            LicenseKey = Split(LicField, ",")(0)
                        End If
                    End If
                End If
                ' kLicenseKey is set only on this registry path, so later it tells a key that came
                ' from the registry apart from one passed in or taken from the cache.
                kLicenseKey = LicenseKey
            End If

            If LicenseKey IsNot Nothing Then
                If LicenseKey <> "" Then
                    _LicenseType = LicKey.License_Type(LicenseKey)
                    _LicenseProduct = LicKey.Licensed_Product(LicenseKey)
                    _licensedUser = LicKey.Licensed_User(LicenseKey, LicKey.Products.unknown)

                    If _LicenseType <> LicKey.LicenseType.none Then
                        ' Any of the eval, sdk or unlimited types is enough on its own; the
                        ' product and user-count checks below can each grant the license too.
                        If _LicenseType = LicKey.LicenseType.eval Or _LicenseType = LicKey.LicenseType.sdk Or _LicenseType = LicKey.LicenseType.unlimited Then
                            _IsLicensed = True
                            If Trim(PDFCache.LicenseKeyCache) = "" Then PDFCache.LicenseKeyCache = LicenseKey
                            _licensedUser = 1001
                            PlainHelper.LicensedHighestCountCache = 1001
                        End If
                    End If

                    If _LicenseProduct = LicKey.Products.ZUGFeRDsdk Then
                        _IsLicensed = True
                        If Trim(PDFCache.LicenseKeyCache) = "" Then PDFCache.LicenseKeyCache = LicenseKey
                        _licensedUser = 1001
                        PlainHelper.LicensedHighestCountCache = 1001
                    End If

                    ' A user count above 24 also licenses: 25 users passes and is raised to 1001,
                    ' while 24 grants nothing through this branch.
                    If _licensedUser > 24 Then
                        _IsLicensed = True
                        If Trim(PDFCache.LicenseKeyCache) = "" Then PDFCache.LicenseKeyCache = LicenseKey
                        _licensedUser = 1001
                        PlainHelper.LicensedHighestCountCache = 1001
                    End If

                End If
            End If
        End If


        Err.Clear()

        If _IsLicensed = True Then
            If LicenseKey IsNot Nothing Then
                If LicenseKey <> "" Then
                    ' Keys read from the registry on this call match kLicenseKey and are not
                    ' written back; a passed-in or cached key differs from the empty kLicenseKey
                    ' and gets stored.
                    If Trim(UCase(kLicenseKey)) <> Trim(UCase(LicenseKey)) Then
                        If _LicenseType <> LicKey.LicenseType.none Then
                            If _LicenseProduct <> LicKey.Products.unknown Then
                                Dim cLicense As String = ThreadCache.CacheItem("PDFLicense", 0)
                                ' The per-thread cache stops the same key from being written to
                                ' the registry again on every construction.
                                If Trim(UCase(cLicense)) <> Trim(UCase(LicenseKey)) Then
                                    ThreadCache.CacheItem("PDFLicense", 0) = LicenseKey
                                    LicKey.Registry_LicenseCSV(_LicenseProduct) = LicenseKey
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return _IsLicensed

        Err.Clear()
        Return ProcessLicense
    End Function
    Public Shared Sub MyHandler(sender As Object, args As UnhandledExceptionEventArgs)
        Err.Clear()
    End Sub
    Public Sub New(Optional LicenseKey As String = "")
        On Error Resume Next
        ' Removing the handler before adding it keeps one registration per process, however many
        ' instances are built.
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler


        If LicenseKey Is Nothing Then LicenseKey = ""
        If LicenseKey = "" Then
            If Trim(PDFCache.LicenseKeyCache) <> "" Then LicenseKey = Trim(PDFCache.LicenseKeyCache)
        Else
            ' A key passed in is stored under its own product right away, before it is checked, as
            ' long as the product is recognised.
            Dim usedprod As LicKey.Products = LicKey.Licensed_Product(LicenseKey)
            If usedprod <> LicKey.Products.unknown Then
                LicKey.Registry_LicenseCSV(usedprod) = LicenseKey
            End If
        End If
        If LicenseKey = "" Then
            Dim LicField As String = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRDsdk)
            Dim LicField2 As String = LicKey.Registry_LicenseCSV(LicKey.Products.ZUGFeRD)
            Dim LicField3 As String = LicKey.Registry_LicenseCSV(LicKey.Products.PDFViewer)
            Dim lLicensedUsercount As Integer = 0
            ' The count is always compared against zero, so each later registry value with users
            ' replaces the earlier one; with ZUGFeRDsdk and PDFViewer keys both valid, the
            ' PDFViewer key is used.
            If LicField <> "" Then
                Err.Clear()
                If LicKey.Licensed_User(LicField, LicKey.Products.unknown) > lLicensedUsercount Then
                    ' Under Resume Next, an error inside the If condition resumes at the first
                    ' line of the block, so Err.Number is checked to skip keys whose count could
                    ' not be read.
                    If Err.Number = 0 Then
                        LicenseKey = LicField
                        ' The shared cache is filled only while empty, so it keeps the first valid
                        ' key found even if a later one is chosen.
                        If Trim(PDFCache.LicenseKeyCache) = "" Then PDFCache.LicenseKeyCache = LicenseKey
                    End If
                End If
            End If

            If LicField2 <> "" Then
                Err.Clear()
                If LicKey.Licensed_User(LicField2, LicKey.Products.unknown) > lLicensedUsercount Then
                    If Err.Number = 0 Then
                        LicenseKey = LicField2
                        If Trim(PDFCache.LicenseKeyCache) = "" Then PDFCache.LicenseKeyCache = LicenseKey
                    End If
                End If
            End If

            If LicField3 <> "" Then
                Err.Clear()
                If LicKey.Licensed_User(LicField3, LicKey.Products.unknown) > lLicensedUsercount Then
                    If Err.Number = 0 Then
                        LicenseKey = LicField3
                        If Trim(PDFCache.LicenseKeyCache) = "" Then PDFCache.LicenseKeyCache = LicenseKey
                    End If
                End If
            End If
        End If

        If ProcessLicense(LicenseKey) Then
            ' On success the shared cache is overwritten with the key actually used, so later
            ' instances built without a key reuse it.
            PDFCache.LicenseKeyCache = LicenseKey
            Err.Clear()
        Else
            _lastError = "Product not licensed. Please contact info@pdf-vendor.example"
            PlainHelper.Logge2EventLog(_lastError, "Selravio", EventLogEntryType.Error, 0)
            Err.Clear()
        End If

        Err.Clear()
    End Sub
    Public Function GetPDFForm(PDFFormPath As String, Optional ByRef UniqueID As String = "", Optional ByVal MotherForm As String = "", Optional ByRef nosubmitbutton As String = "", Optional ByRef mailfieldsonly As String = "") As Byte()
        On Error Resume Next
        Dim IniFieldnamesDirectory As String = ""
        Dim formFile As String = ""
        Dim INIFieldFile As String = ""
        Dim LocalIniFieldnamesPath As String = ""
        Dim MasterIniPath As String = ""
        Dim MasterIni As INIDatei = Nothing
        Dim LocalIni As INIDatei = Nothing
        Dim SourceUniqueID As String = ""
        Dim neuesFormular As Boolean = False
        Dim refPDF() As Byte = {}

        ' A MotherForm argument becomes the master ID only if none is set yet; without the
        ' argument, the stored master ID is used instead.
        If Trim(MotherForm) <> "" Then
            If Trim(_UniqueMasterFormID) = "" Then _UniqueMasterFormID = MotherForm
        Else
            MotherForm = _UniqueMasterFormID
        End If
        If PDFFormPath IsNot Nothing Then
            If PDFFormPath <> "" Then
                If File.Exists(PDFFormPath) = False Then neuesFormular = True
                ' For "C:\forms\a.pdf" this gives the file "a.pdf" and the directory "C:\forms\",
                ' and below the INI path "C:\forms\a.ini".
                formFile = Split(PDFFormPath, "\")(UBound(Split(PDFFormPath, "\")))
                IniFieldnamesDirectory = Left(PDFFormPath, Len(PDFFormPath) - Len(formFile))

                If Right(IniFieldnamesDirectory, 1) <> "\" Then IniFieldnamesDirectory += "\"
                If System.IO.Directory.Exists(IniFieldnamesDirectory) Then
                    ' The extension test ignores case, so "A.PDF" also gets a companion INI; any
                    ' other extension leaves both INI objects unset.
                    If Right(LCase(formFile), 4) = ".pdf" Then
                        INIFieldFile = Left(formFile, Len(formFile) - 4) & ".ini"
                        If Right(IniFieldnamesDirectory, 1) <> "\" Then IniFieldnamesDirectory += "\"
                        LocalIniFieldnamesPath = IniFieldnamesDirectory + INIFieldFile
                        If System.IO.File.Exists(LocalIniFieldnamesPath) = False Then
                            With New INIDatei(LocalIniFieldnamesPath)
                                .UseUniCode = True
                                .DoNotRetryWhenRead = True
                                ' A new INI gets a fresh ID only when the caller gave none; a
                                ' caller ID is written by the block below.
                                If Trim(UniqueID) = "" Then
                                    ' The GUID text has spaces and hyphens removed and is
                                    ' upper-cased, giving a compact ID of hex digits.
                                    UniqueID = UCase(Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", ""))
                                    .WertSchreiben("Settings", "UniqueID", UniqueID)
                                End If
                                If Trim(_UniqueMasterFormID) = "" Then
                                    _UniqueMasterFormID = UniqueID
                                End If
                            End With
                        Else
                            ' These run only on an INI that already existed before this call, not
                            ' on one created just now.
                            DoAutoChanges(LocalIniFieldnamesPath)
                            Enforcement(LocalIniFieldnamesPath)
                        End If
                        If System.IO.File.Exists(LocalIniFieldnamesPath) = True Then
                            LocalIni = New INIDatei(LocalIniFieldnamesPath)
                            With LocalIni
                                .UseUniCode = True
                                .DoNotRetryWhenRead = True
                                MasterIniPath = .WertLesen("Settings", "MasterINI", "")

                                ' The caller's UniqueID wins and overwrites the stored one;
                                ' without it the stored ID is returned through the ByRef argument,
                                ' and a new one is made only if none is stored.
                                If Trim(UniqueID) = "" Then
                                    UniqueID = .WertLesen("Settings", "UniqueID", "")
                                    If Trim(UniqueID) = "" Then
                                        UniqueID = UCase(Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", ""))
                                        .WertSchreiben("Settings", "UniqueID", UniqueID)
                                    End If
                                Else
                                    If .WertLesen("Settings", "UniqueID", "") <> UniqueID Then
                                        .WertSchreiben("Settings", "UniqueID", UniqueID)
                                    End If
                                End If
                                If Trim(_UniqueMasterFormID) = "" Then
                                    _UniqueMasterFormID = UniqueID
                                End If
                                ' A MasterINI setting points to a master INI, which is given a
                                ' UniqueID of its own if it lacks one.
                                If MasterIniPath <> "" Then
                                    MasterIni = New INIDatei(MasterIniPath)
                                    With MasterIni
                                        .UseUniCode = True
                                        .DoNotRetryWhenRead = True
                                        .DoNotRetryWhenRead = True
                                        SourceUniqueID = .WertLesen("Settings", "UniqueID", "")
                                        If Trim(SourceUniqueID) = "" Then
                                            SourceUniqueID = UCase(Replace(Replace(PlainHelper.GUIDstr, " ", ""), "-", ""))
                                            .WertSchreiben("Settings", "UniqueID", SourceUniqueID)
                                        End If

                                    End With
                                End If
                            End With
                        End If
                    End If

                End If
            End If
        End If

        ' The PDF is generated only when the file was missing at the start; an existing file is
        ' returned as it is.
        If neuesFormular Then

            MasterIni.UseUniCode = True
            MasterIni.DoNotRetryWhenRead = True
            LocalIni.UseUniCode = True
            LocalIni.DoNotRetryWhenRead = True
            refPDF = CreatePDFForm(MasterIni, LocalIni, UniqueID, _UniqueMasterFormID, nosubmitbutton, mailfieldsonly)

            If refPDF IsNot Nothing Then
                ' Results of 100 bytes or fewer are returned but not saved, so the next call tries
                ' to generate the form again.
                If refPDF.Length > 100 Then
                    ' The old file is removed before writing, so the saved file holds only the new
                    ' bytes.
                    If File.Exists(PDFFormPath) = True Then File.Delete(PDFFormPath)
                    File.WriteAllBytes(PDFFormPath, refPDF)
                End If
            End If

        Else
            If System.IO.File.Exists(PDFFormPath) = True Then
                refPDF = System.IO.File.ReadAllBytes(PDFFormPath)
            End If
        End If
        LocalIni = Nothing
        MasterIni = Nothing

        Err.Clear()
        ' With no path, or a path whose file neither exists nor could be generated, this returns
        ' the empty array from the start.
        Return refPDF

        Err.Clear()
        Return GetPDFForm
    End Function
End Class
End Namespace
