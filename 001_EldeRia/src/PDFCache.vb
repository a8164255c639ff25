' Keeps process-wide settings in module fields so that paths, keys and registry values are looked
' up once and then reused. FontMapping reduces a font name to a key and checks a one-entry memo
' first, then a Collection, then the registry, and it records misses so each one is queried only
' once. EventLogging reads its registry flag on first use and keeps it, and WriteEventLogThreaded
' checks that flag before handing a message to PlainHelper.
Imports System.Diagnostics
<Serializable()> _
Friend Module PDFCache
    Public Const PDF_vs_TXTFactor As Double = 2.2
    Public Registered As Boolean = False
    ''' <summary>
    ''' Assigning Nothing to a Double gives 0, so this field starts at zero.
    ''' </summary>
    Public HTMLvsTXTFactorCache As Double = Nothing
    Public FormIniPathCache As String = ""
    Public FormIniPathCacheFormID As String = ""
    Public UploadPathCache As String = ""
    Public FormIniDirectoryPathCache As String = ""
    Public SettingsDirectoryPathCache As String = ""
    Public LicenseKeyCache As String = ""
    Public FormIDHashCache As String = ""
    Public FormIDHashCacheFormID As String = ""
    ''' <summary>
    ''' Held while a one-entry form cache (FormIniPathCache, FormIDHashCache, NormalizedFormID) is read
    ''' or written, so each value stays paired with its form ID when several threads ask at once.
    ''' </summary>
    Public ReadOnly FormCacheLock As New Object


    Private LastFontMappingResult As String = ""
    Private LastFontMappingInput As String = ""
    Private FontMappings As New Collection
    ReadOnly Property FontMapping(ByVal Font As String) As String
        Get
            On Error Resume Next
            Dim AS_Return As String = ""

            ' The memo holds the reduced name and its raw result, including "none", so a repeat
            ' request for that exact string skips every lookup.
            If LastFontMappingInput = Font And LastFontMappingResult <> "" Then
                AS_Return = LastFontMappingResult
            Else

                If FontMappings Is Nothing Then FontMappings = New Collection

                ' Keeps the part inside the brackets and before any plus sign: "x[Arial+Bold]y"
                ' becomes "Arial+Bold]y", then "Arial+Bold", then "Arial".
                If InStr(Font, "[") > 0 Then
                    Font = Split(Font, "[")(1)
                End If
                If InStr(Font, "]") > 0 Then
                    Font = Split(Font, "]")(0)
                End If
                If InStr(Font, "+") > 0 Then
                    Font = Split(Font, "+")(0)
                End If
                If FontMappings.Contains(Font) Then
                    AS_Return = FontMappings(Font)
                End If
                If AS_Return Is Nothing Or Trim(AS_Return) = "" Then
                    AS_Return = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\FontMapping\" & Trim(Font), True, False))
                    If AS_Return Is Nothing Or Trim(AS_Return) = "" Then
                        ' A missing mapping is stored as the marker "none" in both the registry
                        ' and the Collection, so later calls find a non-blank value and skip the
                        ' registry. The check below turns the marker back into an empty string for
                        ' callers.
                        AS_Return = "none"
                        PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\PDF\FontMapping\" & Trim(Font), False, False) = AS_Return
                    End If
                    If Not FontMappings.Contains(Font) Then FontMappings.Add(AS_Return, Font)
                End If
                LastFontMappingInput = Font
                LastFontMappingResult = AS_Return
            End If
            If AS_Return = "none" Then
                AS_Return = ""
            End If
            Err.Clear()
            FontMapping = AS_Return
        End Get
    End Property
    Public NormalizedFormID As String = ""
    Public NonNormalizedFormID As String = ""

    Private EventLoggingSTR As String = ""
    ReadOnly Property EventLogging() As Boolean
        Get
            On Error Resume Next
            EventLogging = False

            ' Only "1" or "0" count as a cached value. Anything else, including the empty starting
            ' value, forces a registry read, and an invalid entry is overwritten with 0. After
            ' that, the value is kept for the life of the process.
            If EventLoggingSTR <> "1" And EventLoggingSTR <> "0" Then
                EventLoggingSTR = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\EventLogging", True, False))
                If EventLoggingSTR <> "1" And EventLoggingSTR <> "0" Then
                    PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\EventLogging", True, True) = 0
                    EventLoggingSTR = "0"
                End If
            End If
            If EventLoggingSTR = "1" Then
                EventLogging = True
            End If
            Err.Clear()
        End Get
    End Property

    Public Sub WriteEventLogThreaded(ByVal Value As String, _
      Optional ByVal AModule As String = "Selravio", _
      Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information, _
      Optional ByVal EventID As Integer = 0)
        On Error Resume Next
        ' Messages are dropped when logging is off, and any error from the write is cleared rather
        ' than raised.
        If EventLogging Then
            PlainHelper.WriteEventLogThreaded(Value, AModule, EType, EventID)
        End If
        Err.Clear()
    End Sub
    Public CPalletteCache As String = ""

    Public ChangesPath As String = ""
    Public EnforcePath As String = ""
    Public Rules_Path As String = ""
    Public TemplatesListIniPath As String = ""
End Module
