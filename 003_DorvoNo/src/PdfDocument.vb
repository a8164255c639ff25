' Wraps a late-bound PDF COM object with licence resolution, an evaluation watermark and cached
' page bitmaps. Both constructors first resolve the licence count through HighestLicenseCount,
' then call LoadQPLib and set PDFFile, either to a path or to "mem" with the bytes kept in
' MemVariant. The licence count and the writable folder path are cached in fields that
' HighestLicenseCount, save_key and Writeable_Appfolder fill lazily, so a helper object is built
' only while a cache is still empty. Every member runs under On Error Resume Next and clears Err
' before returning, so failures show up as default values rather than exceptions.
Imports System
Imports System.Web
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Resources
Imports SelravioCreateCOMObject

Partial Public Class PdfDocument

'/// <summary>
'/// Releases all COM objects within the calling AppDomain that are
'///   no longer needed
'/// </summary>
Private Declare Sub CoFreeUnusedLibraries Lib "ole32.dll" ()


        Private lastNormalisePDFPagesID As Integer = 0

        'internal main class to work with pdf
        Private DoForceNormalize As Boolean = False
        Private ForceNormalise As String = ""
        ''' <summary>
        ''' Holds the in-memory PDF bytes handed to the byte-array constructor, which stores them
        ''' only when the array is longer than 10 bytes.
        ''' </summary>
        Public MemVariant() As Byte
        Private FoundPilot As Boolean = False
        Private pass As String = ""
        '/// A reference to a QuickPDF COM object instance
        Private QP As Object
        '/// The COM ProgIDs of the registered QuickPDF COM object versions
        Private QPClassName0 As String = "QuickPDFAX0815.PDFLibrary"
        Private QPClassName As String = "QuickPDFAX0816.PDFLibrary"
        Private QPClassName1 As String = "QuickPDFAX0817.PDFLibrary"
        Dim LicenseKey As String = ""
        Dim TempFile As String = ""
        Dim QPLoaded As Boolean
        Dim PDFPath As String = ""


        '-Selravio vars
        Dim FingerPrint As String = ""
        Dim BMP As System.Drawing.Bitmap
        Dim ScaledBMP As System.Drawing.Bitmap
        ''' <summary>
        ''' Each cache records a bitmap with the DPI, page and path it was made for, and ClearCaches
        ''' resets all three to Nothing, 0 and "".
        ''' </summary>
        Dim RenderCache As DrawBMPCache
        Dim DrawCache As DrawBMPCache
        Dim ScaledCache As DrawBMPCache
        Dim Current_Page As Integer = -1
        Dim NewPageWidth As Integer = 0
        Dim InterpolationMode As String = ""

        Public Event GotNewFileName As GotNewFileNameEventHandler
        Public Event DocumentIs_Encrypted As DocumentIs_EncryptedEventHandler
        Public Event DocumentIs_NotEncrypted As DocumentIs_NotEncryptedEventHandler
        Public Event OpenPass As OpenPassEventHandler
        Public Event Selravio_HighestLicenseCount As Selravio_HighestLicenseCountEventHandler
        ''' <summary>
        ''' An empty string means the folder path has not been resolved yet, which makes the getter
        ''' and the licence lookup create a helper object.
        ''' </summary>
        Private Writeable_AppfolderCache As String = ""
        Dim NOOCR As Boolean = False
        ''' <summary>
        ''' Document ID that was last watermarked, 0 when none, so the same open document is not
        ''' stamped again.
        ''' </summary>
        Dim LastWriteEvalStringDoc As Integer = 0
        ''' <summary>
        ''' A value below 1 counts as unlicensed, and WriteEvalString then adds the evaluation
        ''' watermark.
        ''' </summary>
        Public SelravioHighestLicenseCount As Integer = 0
        Public Event TriggerEvents As TriggerEventsEventHandler

        Public Sub WriteEvalString()
            '-free and demo versions get a watermark for now
            On Error Resume Next
            Dim i As Integer = 0
            Dim p As Integer = 0
            Dim DocID As Integer
            Dim _Text As String
            DocID = 0
            _Text = ""

            ' Re-resolves the count through HighestLicenseCount only when the cached value is
            ' still below 1.
            If SelravioHighestLicenseCount < 1 Then
                SelravioHighestLicenseCount = HighestLicenseCount
            End If
            If SelravioHighestLicenseCount < 1 Then
                ' The catalog entry is read back because a document stamped earlier keeps the
                ' value "true", which stops a second stamp.
                _Text = QP.GetCatalogInformation("Selravio Evaluation Version")
                ' The selected page is saved here so it can be restored once the per-page loop has
                ' moved the selection.
                DocID = QP.selectedDocument
                p = QP.SelectedPage


                ' Stamps only when a document is selected, it is not the one stamped last, and its
                ' catalog is not marked yet.
                If DocID <> 0 And DocID <> LastWriteEvalStringDoc And (LCase(Trim(_Text)) <> "true") Then
                    If QP.Pagecount > 0 Then
                        ' Under Resume Next, this skips stamping if any earlier COM call in this
                        ' method failed.
                        If Err.Number = 0 Then
                            'Catalog
                            QP.SetCatalogInformation("Selravio Evaluation Version", "true")
                            For i = 1 To QP.pagecount
                                QP.SelectPage(i)
                                ' For a 612 by 792 page the box starts at 61.2 and 594 and spans
                                ' 489.6 by 396, and the link on the next line uses the same
                                ' rectangle.
                                QP.FitTextBox(QP.pagewidth * 0.1, QP.PageHeight * 0.75, QP.pagewidth * 0.8, QP.PageHeight * 0.5, "Running Selravio Evaluation Version", 100)
                                QP.AddLinkToWeb(QP.pagewidth * 0.1, QP.PageHeight * 0.75, QP.pagewidth * 0.8, QP.PageHeight * 0.5, "https://www.selravio.example", 0)
                                LastWriteEvalStringDoc = DocID
                            Next
                            _Text = QP.GetCatalogInformation("Selravio Evaluation Version")
                        End If
                    End If
                    ' Restores the page that was selected before the loop, and a page number of 0
                    ' means nothing was selected.
                    If p <> 0 Then
                        QP.SelectPage(p)
                    End If
                End If
            End If
            Err.Clear()
        End Sub
        ''' <summary>
        ''' A fingerprint of the currently loaded PDF document.
        ''' </summary>
        Public ReadOnly Property DocumentFingerPrint() As String
            Get
                On Error Resume Next
                Dim s As String = FingerPrint
                Err.Clear()
                Return s
            End Get
        End Property
        Public WriteOnly Property save_key() As String
            Set(ByVal value As String)
                ' Blank or whitespace-only keys are ignored and nothing is created.
                On Error Resume Next
                If Trim(value) <> "" Then
                    Dim da As SelravioObjects
                    da = New SelravioObjects
                    da.LicenseKey = value
                    ' Setting the key also fills the folder cache when it is still empty.
                    If Writeable_AppfolderCache = "" Then
                        Writeable_AppfolderCache = da.Writeable_Appfolder
                    End If
                    da = Nothing
                    Err.Clear()
                End If
                Err.Clear()
            End Set
        End Property
        Public ReadOnly Property Writeable_Appfolder() As String
            Get
                On Error Resume Next
                Dim da As SelravioObjects
                ' SelravioObjects is only created when no folder path is cached yet.
                If Writeable_AppfolderCache <> "" Then
                    Writeable_Appfolder = Writeable_AppfolderCache
                Else
                    da = New SelravioObjects
                    Writeable_AppfolderCache = da.Writeable_Appfolder
                    Writeable_Appfolder = Writeable_AppfolderCache
                    da = Nothing
                    Err.Clear()
                End If
                Err.Clear()
            End Get
        End Property
        ''' <summary>
        ''' Returns the highest license count for the operating company
        ''' </summary>
        Public ReadOnly Property HighestLicenseCount() As Integer
            Get
                On Error Resume Next
                Dim hightlicense As Integer = SelravioHighestLicenseCount
                ' A higher count from regi replaces the cached one and is announced through the
                ' event.
                If regi.SelravioHighestLicenseCount > hightlicense Then
                    hightlicense = regi.SelravioHighestLicenseCount
                    RaiseEvent Selravio_HighestLicenseCount(hightlicense)
                End If
                If hightlicense < 1 Then
                    ' Without any stored count, a positive LicKey.IsAnythingLicensed result still
                    ' counts as a licence of 1.
                    If LicKey.IsAnythingLicensed Then
                        hightlicense = 1
                    End If
                End If

                ' SelravioObjects is only queried when nothing above found a licence, and the same
                ' object also fills the folder cache.
                If hightlicense < 1 Then
                    Dim da As SelravioObjects
                    da = New SelravioObjects
                    hightlicense = da.HighestLicenseCount
                    If hightlicense > 0 Then
                        SelravioHighestLicenseCount = hightlicense
                        If SelravioHighestLicenseCount > 0 Then
                            RaiseEvent Selravio_HighestLicenseCount(SelravioHighestLicenseCount)
                        End If
                        If SelravioHighestLicenseCount > regi.SelravioHighestLicenseCount Then
                            regi.SelravioHighestLicenseCount = SelravioHighestLicenseCount
                        End If
                    End If
                    If Writeable_AppfolderCache = "" Then
                        Writeable_AppfolderCache = da.Writeable_Appfolder
                    End If
                    da = Nothing
                    Err.Clear()
                End If
                ' The resolved value, possibly 0, is written back to the public field and
                ' returned.
                SelravioHighestLicenseCount = hightlicense
                HighestLicenseCount = hightlicense
                Err.Clear()
            End Get
        End Property


        ''' <summary>
        ''' Creates a new PdfDocument instance. If PDF_Path is omitted, the PDFFile property has to be set before rendering.
        ''' </summary>
        Public Sub New(Optional ByVal PDF_Path As String = "")

            On Error Resume Next
            ' The licence count is resolved before the library is loaded and the file is set.
            SelravioHighestLicenseCount = HighestLicenseCount
            Err.Clear()
            'load and register dlls on first use


            LoadQPLib()

            PDFFile = PDF_Path
            Err.Clear()
        End Sub
    'constructor
    Public Sub New(ByVal Mem_Variant As Byte())
            On Error Resume Next
            SelravioHighestLicenseCount = HighestLicenseCount
            Err.Clear()

            ' If Mem_Variant is Nothing, reading Length raises an error and Resume Next continues
            ' into the body, so the Err.Number check keeps a null array from being stored.
            If Mem_Variant.Length > 10 Then
                If Err.Number = 0 Then
                    MemVariant = Mem_Variant
                    'load and register dlls on first use


                    LoadQPLib()


                    ' The literal "mem" is assigned instead of a path, and the bytes stay in
                    ' MemVariant.
                    PDFFile = "mem"
                End If
        End If
        Err.Clear()
        End Sub


        ''' <summary>
        ''' Drops every bitmap reference and resets each cache's DPI, page and path, so the next
        ''' render cannot match a stale entry.
        ''' </summary>
        Sub ClearCaches()
            On Error Resume Next
            BMP = Nothing
            ScaledBMP = Nothing
            RenderCache.bmp = Nothing
            RenderCache.DPI = 0
            RenderCache.Page = 0
            RenderCache.PDFPath = ""
            DrawCache.bmp = Nothing
            DrawCache.DPI = 0
            DrawCache.Page = 0
            DrawCache.PDFPath = ""

            DrawCache.bmp = Nothing
            DrawCache.DPI = 0
            DrawCache.Page = 0
            DrawCache.PDFPath = ""
            ScaledCache.DPI = 0
            ScaledCache.PDFPath = ""
            ScaledCache.bmp = Nothing
            ScaledCache.Page = 0
            ' Forces a collection so the released bitmaps can be reclaimed right away.
            GC.Collect()
            Err.Clear()
        End Sub

End Class
