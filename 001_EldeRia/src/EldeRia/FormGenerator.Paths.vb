Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Namespace EldeRia
Partial Public Class FormGenerator


    ''' <summary>
    ''' Retourniert den vollständigen Pfad zur ini-Datei der Maske mit der übergebenen Form-ID.
    ''' </summary>
    ''' <param name="FormID">Die Form-ID möglichst per MD5 verschlüsselt. Auf den Dateinamen der ini-Datei hat dieser Parameter keine Auswirkung, da dieser immer der Form-ID entspricht, allerdings ohne Extension.</param>
    ''' <returns>Der Pfad mit dem konfigurierten Pfadnamen, wenn die übergebene Form-ID der aktuell in PDF-Run im Formloader geöffneten Maske entspricht, ansonsten eine leerer String.</returns>
    Public Shared ReadOnly Property FormIniPath(ByVal FormID As String) As String
        Get
            On Error Resume Next

            '--- Lokale Deklarationen ---
            Dim TempFormID As String
            Dim inifile As String
            Dim mdNr As String
            Dim pdNr As String
            Dim inipath As String = ""
            Dim inipath2 As String = ""
            Dim maskpath As String = ""
            Dim mdAppPath As String = ""

            mdNr = ""
            pdNr = ""

            '--- "FormID" und Pfade zwischenspeichern, da diese Property sehr oft aufgerufen wird. ---
            TempFormID = FormID
            If (PDFCache.FormIniPathCacheFormID Is Nothing) Then
                PDFCache.FormIniPathCacheFormID = ""
            End If
            If (PDFCache.FormIniPathCache Is Nothing) Then
                PDFCache.FormIniPathCache = ""
            End If
            If (TempFormID Is Nothing) Then
                TempFormID = ""
            End If
            SyncLock PDFCache.FormCacheLock
                If (TempFormID <> "") And (PDFCache.FormIniPathCacheFormID <> "") And (TempFormID = PDFCache.FormIniPathCacheFormID) And (PDFCache.FormIniPathCache <> "") Then
                    Return PDFCache.FormIniPathCache
                End If
            End SyncLock

            If (FormID Is Nothing = False) Then
                If (FormID = "") = False Then
                    '--- Formularpfad ist abhängig vom Installationsverzeichnis. ---

                    FormID = NormalizeFormID(LCase(Trim(Replace(FormID, " ", ""))))
                    FormID = LCase(Trim(Replace(FormID, "-", "")))
                    FormID = LCase(Trim(Replace(FormID, "_", "")))
                    FormID = LCase(Trim(Replace(FormID, Chr(34), "")))        '--- " entfernen ---
                    If InStr(FormID, ".") > 0 Then
                        FormID = Split(FormID, ".")(0)
                    End If


                    inifile = FormID
                    mdNr = LCase(Replace(PlainHelper.GenerateMD5_HEX(inifile), " ", ""))
                    pdNr = archivehelper.GetPartPath(mdNr)


                    '--- 1. Versuch: ---
                    mdAppPath = FormIniDirectoryPath
                    If InStr(mdAppPath, ":") > 0 Then mdAppPath = Replace(mdAppPath, "\\", "\")
                    maskpath = Replace(mdAppPath & "\" & pdNr, "\\" & pdNr, "\" & pdNr)

                    If (mdAppPath = "") = False And (mdAppPath Is Nothing) = False Then
                        '--- Anwendungspfad feststehend "daten\formloader\forms\"
                        If System.IO.Directory.Exists(mdAppPath) = False Then
                            '--- Pfad anlegen ----
                            System.IO.Directory.CreateDirectory(mdAppPath)
                        End If

                        If Right(mdAppPath, 1) <> "\" Then
                            mdAppPath &= "\"
                        End If

                        inipath = mdAppPath & FormID & ".ini"
                    End If

                    If (maskpath = "") = False And (maskpath Is Nothing) = False Then
                        '--- Anwendungspfad aufgesplittet "daten\formloader\forms\x\y\"
                        If System.IO.Directory.Exists(maskpath) = False Then
                            '--- Pfad anlegen ---
                            System.IO.Directory.CreateDirectory(maskpath)
                        End If

                        If Right(maskpath, 1) <> "\" Then
                            maskpath &= "\"
                        End If

                        inipath2 = maskpath & FormID & ".ini"
                    End If


                    Err.Clear()

                    If System.IO.File.Exists(inipath) Then
                        If Err.Number <> 0 Then
                            inipath = inipath2
                        End If
                    Else
                        inipath = inipath2
                    End If

                End If
            End If

            '--- Entfernen von eventuellen Doppelbackslashes wegen C:\\formloader... ---
            If InStr(inipath, ":") > 0 Then
                inipath = LCase(Replace(inipath, "\\", "\"))
                SyncLock PDFCache.FormCacheLock
                    PDFCache.FormIniPathCache = inipath
                    PDFCache.FormIniPathCacheFormID = TempFormID
                End SyncLock
            End If

            '--- Return value ---
            Return inipath
        End Get
    End Property

    ''' <summary>
    ''' Retourniert den Pfad zur HTML-Datei der Maske mit der übergebenen Form-ID
    ''' </summary>
    ''' <param name="FormID">Die Form-ID möglichst per MD5 verschlüsselt. Auf den Dateinamen der HTML-Datei hat dieser Parameter keine Auswirkung, da dieser immer der Form-ID entspricht, allerdings ohne Extension.</param>
    ''' <returns>Der Pfad mit dem konfigurierten Pfadnamen, wenn die übergebene Form-ID der aktuell in PDF-Run im Formloader geöffneten Maske entspricht, ansonsten eine leerer String</returns>
    ''' <remarks>Hier beim Abrufen der HTML-Datei wird ebenso wie schon bei der ini-Datei vorgegangen.</remarks>
    Public Shared ReadOnly Property FormHTMLPath(ByVal FormID As String) As String
        Get
            On Error Resume Next

            '--- Lokale Deklarationen ---
            Dim tm() As String
            Dim IniPath As String = ""
            Dim HtmlPath As String = ""
            Dim FormIDExt As String = ""

            If (FormID Is Nothing = False) Then
                If (FormID = "") = False Then
                    IniPath = FormIniPath(FormID)
                    tm = Split(IniPath, ".")
                    FormIDExt = tm(UBound(tm))
                    HtmlPath = Left(IniPath, Len(IniPath) - Len(FormIDExt)) & "html"
                End If
            End If

            If InStr(HtmlPath, ":") > 0 Then
                HtmlPath = LCase(Replace(HtmlPath, "\\", "\"))
            End If
            Return HtmlPath
        End Get
    End Property

    ''' <summary>
    ''' Retourniert den Pfad zur statischen HTML-Datei der Maske mit der übergebenen Form-ID
    ''' </summary>
    ''' <param name="FormID">Die Form-ID möglichst per MD5 verschlüsselt. Auf den Dateinamen der HTML-static-Datei hat dieser Parameter keine Auswirkung, da dieser immer der Form-ID entspricht, allerdings ohne Extension.</param>
    ''' <returns>Der Pfad mit dem konfigurierten Pfadnamen, wenn die übergebene Form-ID der aktuell in PDF-Run im Formloader geöffneten Maske entspricht, ansonsten eine leerer String</returns>
    ''' <remarks>Hier beim Abrufen der HTML-Datei wird ebenso wie schon bei der ini-Datei vorgegangen.</remarks>
    Public Shared ReadOnly Property StaticFormHTMLPath(ByVal FormID As String) As String
        Get
            On Error Resume Next

            '--- Lokale Deklarationen ---
            Dim retStr As String = ""
            Dim tm() As String
            Dim FormIDExt As String = ""

            If (FormID Is Nothing = False) Then
                If (FormID = "") = False Then
                    retStr = FormIniPath(FormID)
                    tm = Split(retStr, ".")
                    FormIDExt = tm(UBound(tm))
                    retStr = Left(retStr, Len(retStr) - Len(FormIDExt)) & "static.html"
                End If
            End If

            If InStr(retStr, ":") > 0 Then
                retStr = LCase(Replace(retStr, "\\", "\"))
            End If
            Return retStr
        End Get
    End Property

    ''' <summary>
    ''' Retourniert den Pfad zur PDF-Datei der Maske mit der übergebenen Form-ID
    ''' </summary>
    ''' <param name="FormID">Die Form-ID möglichst per MD5 verschlüsselt. Auf den Dateinamen der PDF-Datei hat dieser Parameter keine Auswirkung, da dieser immer der Form-ID entspricht, allerdings ohne Extension.</param>
    ''' <returns>Der Pfad mit dem konfigurierten Pfadnamen, wenn die übergebene Form-ID der aktuell in PDF-Run im Formloader geöffneten Maske entspricht, ansonsten eine leerer String</returns>
    ''' <remarks>Hier beim Abrufen der PDF-Datei wird ebenso wie schon bei der ini-Datei vorgegangen.</remarks>
    Public Shared ReadOnly Property FormPDFPath(ByVal FormID As String) As String
        Get
            On Error Resume Next

            '--- Lokale Deklarationen ---
            Dim tm() As String
            Dim IniPath As String = ""
            Dim PdfPath As String = ""
            Dim FormIDExt As String = ""

            If (FormID Is Nothing = False) Then
                If (FormID = "") = False Then
                    IniPath = FormIniPath(FormID)
                    tm = Split(IniPath, ".")
                    FormIDExt = tm(UBound(tm))
                    PdfPath = Left(IniPath, Len(IniPath) - Len(FormIDExt)) & "pdf"
                End If
            End If

            If InStr(PdfPath, ":") > 0 Then
                PdfPath = LCase(Replace(PdfPath, "\\", "\"))
            End If
            Return PdfPath
        End Get
    End Property

    ''' <summary>
    ''' Retourniert den Pfad zur CSS-Datei der Maske mit der übergebenen Form-ID
    ''' </summary>
    ''' <param name="FormID">Die Form-ID möglichst per MD5 verschlüsselt. Auf den Dateinamen der css-Datei hat dieser Parameter keine Auswirkung, da dieser immer der Form-ID entspricht, allerdings ohne Extension.</param>
    Public Shared ReadOnly Property FormCSSPath(ByVal FormID As String) As String
        Get
            On Error Resume Next

            '--- Lokale Deklarationen ---
            Dim tm() As String
            Dim IniPath As String = ""
            Dim CSSPath As String = ""
            Dim FormIDExt As String = ""

            If (FormID Is Nothing = False) Then
                If (FormID = "") = False Then
                    IniPath = FormIniPath(FormID)
                    tm = Split(IniPath, ".")
                    FormIDExt = tm(UBound(tm))
                    CSSPath = Left(IniPath, Len(IniPath) - Len(FormIDExt)) & "css"
                End If
            End If

            If InStr(CSSPath, ":") > 0 Then
                CSSPath = LCase(Replace(CSSPath, "\\", "\"))
            End If
            Return CSSPath
        End Get
    End Property


    ''' <summary>
    ''' Retourniert den Pfad zur Formularliste. Evtl. übergibt man noch eine Benutzergruppe, damit der Pfad zur passenden Liste generiert werden kann.
    ''' </summary>
    ''' <param name="UserGroup">Benutzergruppe, von der die Formularliste abhängt.</param>
    ''' <returns>Der auszuwertende Pfad zur passenden Formularliste.</returns>
    ''' <remarks>Das Formverzeichnis und der Listenpfad entstehen parallel in der entsprechenden Installation.</remarks>
    Public Shared ReadOnly Property FormListFile(Optional ByVal UserGroup As String = "") As String
        Get
            On Error Resume Next

            '--- Deklarationen ---
            Dim ManageFileName As String = ""
            Dim FormListPath As String = ""

            FormListPath = FormIniDirectoryPath

            If (FormListPath = "") = False And (FormListPath Is Nothing) = False Then
                If Right(FormListPath, 1) <> "\" Then
                    FormListPath &= "\"
                End If
            End If

            UserGroup = LCase(Replace(UserGroup, " ", ""))
            If UserGroup <> "" Then
                ManageFileName = FormListPath & UserGroup & "_formlist.ini"
            Else
                ManageFileName = FormListPath & "formlist.ini"
            End If


            If System.IO.File.Exists(ManageFileName) = False Then

                Dim Inif As INIDatei = New INIDatei(ManageFileName, False, False)
                Inif.UseUniCode = True
                Inif.DoNotRetryWhenRead = True

                Inif.WertSchreiben("test", "test", "test")
                Inif.WertSchreiben("List", "test", "test")

                Inif.WertSchreiben("test", "test", "")
                Inif.WertSchreiben("List", "test", "")

                Inif.SchlüsselLöschen("test", "test")
                Inif.SchlüsselLöschen("List", "test")
                Inif.SektionLöschen("test")

                Inif = Nothing

            End If


            '--- Return ---
            Err.Clear()
            Return ManageFileName

        End Get
    End Property


    Public Shared Function TemplatesListIniPath() As String
        On Error Resume Next

        '--- Declaration ---
        Dim TpListPath As String
        Dim SettingsPath As String


        '--- Load from Cache
        TpListPath = PDFCache.TemplatesListIniPath

        If Trim(TpListPath) = "" Then
            SettingsPath = SettingsDirectoryPath()

            If SettingsPath Is Nothing = False Then
                If SettingsPath = "" = False Then
                    If Right(SettingsPath, 1) <> "\" Then SettingsPath &= "\"
                    If Not System.IO.Directory.Exists(SettingsPath) Then System.IO.Directory.CreateDirectory(SettingsPath)

                    If System.IO.Directory.Exists(SettingsPath) Then

                        If Right(SettingsPath, 1) <> "\" Then SettingsPath &= "\"
                        If System.IO.File.Exists(SettingsPath & "SectorConfig.ini") Then
                            TpListPath = SettingsPath & "SectorConfig.ini"
                            PDFCache.TemplatesListIniPath = TpListPath
                        End If
                    End If
                End If
            End If
        End If


        Err.Clear()
        Return TpListPath
    End Function


    ''' <summary>
    ''' Dieses ist das Verzeichnis, in dem die Daten für Selravio Forms abgelegt werden (Settings)
    ''' </summary>
    Public Shared ReadOnly Property SettingsDirectoryPath() As String
        Get
            '--- Declaration ---
            On Error Resume Next

            Dim retStr As String
            Dim SettingsPath As String


            '--- To increase performance, we cache this path: ---
            If (PDFCache.SettingsDirectoryPathCache Is Nothing) = True Then PDFCache.SettingsDirectoryPathCache = ""
            If InStr(PDFCache.SettingsDirectoryPathCache, "\") > 0 Then
                retStr = PDFCache.SettingsDirectoryPathCache
                Err.Clear()
                Return retStr
            End If


            '------------------------------------------------------------------------------
            '--- We try different paths, for getting informations ABOUT the data path ---
            '------------------------------------------------------------------------------

            '--- 1 Versuch: ---'
            SettingsPath = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\SettingsPath", True, False))

            If (Trim(SettingsPath) = "" Or SettingsPath = Nothing) Then
                '--- 2 Versuch ---
                SettingsPath = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\FormsPath", True, False))
            End If

            If (SettingsPath Is Nothing Or SettingsPath = "") Then
                '--- 3 Versuch: Installationspfad Forms Verzeichnis
                SettingsPath = PlainHelper.GetInstallPath()
                If (SettingsPath Is Nothing = False) Then
                    If (SettingsPath = "") = False Then
                        If Right(SettingsPath, 1) <> "\" Then SettingsPath &= "\"
                        SettingsPath &= "\Settings"
                        System.IO.Directory.CreateDirectory(SettingsPath)

                        If Right(SettingsPath, 1) <> "\" Then SettingsPath &= "\"
                        PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\SettingsPath", True, False) = SettingsPath
                    End If
                End If
            Else
                If Right(SettingsPath, 1) <> "\" Then SettingsPath &= "\"
            End If


            If (SettingsPath Is Nothing Or SettingsPath = "") Then
                '--- 4 Versuch: Programm-Data-Verzeichnis ---
                SettingsPath = PlainHelper.ApplicationDataFolder
                If (SettingsPath Is Nothing = False) Then
                    If (SettingsPath = "") = False Then
                        If Right(SettingsPath, 1) <> "\" Then SettingsPath &= "\"
                        SettingsPath &= "\Selravio\Settings"

                        System.IO.Directory.CreateDirectory(SettingsPath)

                        If Right(SettingsPath, 1) <> "\" Then SettingsPath &= "\"
                        PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Forms\SettingsPath", True, False) = SettingsPath
                    End If
                End If
            Else
                If Right(SettingsPath, 1) <> "\" Then SettingsPath &= "\"
            End If

            If Right(SettingsPath, 1) <> "\" Then SettingsPath &= "\"

            Err.Clear()


            If InStr(SettingsPath, ":") > 0 Then
                SettingsPath = Replace(SettingsPath, "\\", "\")
            End If

            PDFCache.SettingsDirectoryPathCache = SettingsPath
            '--- Return value ---
            retStr = SettingsPath

            Err.Clear()
            Return retStr
        End Get
    End Property

    Public Shared ReadOnly Property UserGroupINIPath() As String
        Get
            On Error Resume Next

            Dim INIPath As String
            Dim iniFile As String = ""

            INIPath = SettingsDirectoryPath
            If (INIPath Is Nothing = False) And (INIPath = "") = False Then
                If Right(INIPath, 1) <> "\" Then INIPath &= "\"
            End If
            '--- default ini-File ---
            iniFile = INIPath & "usergroups.ini"
            If System.IO.File.Exists(iniFile) = False Then

                Dim Inif As INIDatei = New INIDatei(iniFile, False, False)
                Inif.UseUniCode = True
                Inif.DoNotRetryWhenRead = True

                Inif.WertSchreiben("test", "test", "test")
                Inif.WertSchreiben("test", "test", "")
                Inif.SchlüsselLöschen("test", "test")

                Inif.WertSchreiben("usergroup", "guest", "public")
                Inif.WertSchreiben("usergroup", "admin", "public")
                Inif.WertSchreiben("usergroup", "user", "public")

                Inif.SektionLöschen("test")

                Inif = Nothing

            End If

            Err.Clear()
            Return iniFile
        End Get
    End Property


    ''' <summary>
    ''' Retourniert den Pfad zur grouplist.ini, wo alle Benutzergruppen stehen.
    ''' </summary>
    ''' <returns>Der Pfad zur grouplist.ini</returns>
    Public Shared ReadOnly Property GroupsINIPath() As String
        Get
            On Error Resume Next

            Dim INIPath As String
            Dim iniFile As String

            iniFile = ""
            INIPath = SettingsDirectoryPath

            If (INIPath Is Nothing = False) And (INIPath = "") = False Then
                If Right(INIPath, 1) <> "\" Then INIPath &= "\"
            End If

            '--- default ini-File ---
            iniFile = INIPath & "grouplist.ini"
            If System.IO.File.Exists(iniFile) = False Then
                Dim Inif As INIDatei = New INIDatei(iniFile, False, False)
                Inif.UseUniCode = True
                Inif.DoNotRetryWhenRead = True

                Inif.WertSchreiben("test", "test", "test")
                Inif.WertSchreiben("test", "test", "")
                Inif.SchlüsselLöschen("test", "test")

                Inif.WertSchreiben("usergroup", "public", "public")
                Inif.WertSchreiben("usergroup", "public", "public")
                Inif.WertSchreiben("usergroup", "public", "public")

                Inif.SektionLöschen("test")

                Inif = Nothing

            End If

            Err.Clear()
            Return iniFile
        End Get
    End Property

    Public Shared ReadOnly Property BCAddressUserMappingINIPath() As String
        Get
            On Error Resume Next


            Dim INIPath As String
            Dim iniFile As String

            iniFile = ""
            INIPath = SettingsDirectoryPath

            If (INIPath Is Nothing = False) And (INIPath = "") = False Then
                If Right(INIPath, 1) <> "\" Then INIPath &= "\"
            End If

            '--- default ini-File ---
            iniFile = INIPath & "bcusermapping.ini"
            If System.IO.File.Exists(iniFile) = False Then
                Dim Inif As INIDatei = New INIDatei(iniFile, False, False)
                Inif.UseUniCode = True
                Inif.DoNotRetryWhenRead = True

                Inif.WertSchreiben("test", "test", "test")
                Inif.WertSchreiben("test", "test", "")
                Inif.SchlüsselLöschen("test", "test")

                Inif.SektionLöschen("test")

                Inif = Nothing

            End If

            Err.Clear()
            Return iniFile
        End Get
    End Property


    Public Shared ReadOnly Property UserPassINIPath() As String
        '--- Returnwert: Path of UserPass.ini
        '--- Parameter: " leer " !!!!!!

        Get
            On Error Resume Next

            Dim INIPath As String
            Dim iniFile As String = ""

            INIPath = SettingsDirectoryPath
            If (INIPath Is Nothing = False) And (INIPath = "") = False Then
                If Right(INIPath, 1) <> "\" Then INIPath &= "\"
            End If
            '--- default ini-File ---
            iniFile = INIPath & "userpass.ini"
            If System.IO.File.Exists(iniFile) = False Then
                Dim Inif As INIDatei = New INIDatei(iniFile, False, False)
                Inif.UseUniCode = True
                Inif.DoNotRetryWhenRead = True

                Inif.WertSchreiben("test", "test", "test")
                Inif.WertSchreiben("test", "test", "")
                Inif.SchlüsselLöschen("test", "test")


                ' The default accounts get random passwords (a new GUID each), to be read or changed in this file.
                Inif.WertSchreiben("userpass", "guest", PlainHelper.GUIDstr)
                Inif.WertSchreiben("userpass", "admin", PlainHelper.GUIDstr)
                Inif.WertSchreiben("userpass", "user", PlainHelper.GUIDstr)

                Inif.SektionLöschen("test")

                Inif = Nothing

            End If

            '--- Rückgabe
            Err.Clear()
            Return iniFile
        End Get
    End Property

    Public Shared ReadOnly Property IDCardMappingPath() As String
        '--- Returnwert: Path of idcardmapping.ini
        '--- Parameter: " leer " !!!!!!

        Get
            On Error Resume Next


            Dim INIPath As String
            Dim iniFile As String

            iniFile = ""
            INIPath = SettingsDirectoryPath

            If (INIPath Is Nothing = False) And (INIPath = "") = False Then
                If Right(INIPath, 1) <> "\" Then INIPath &= "\"
            End If

            '--- Standard-ini-Datei ---
            iniFile = INIPath & "idcardmapping.ini"
            If System.IO.File.Exists(iniFile) = False Then
                Dim Inif As INIDatei = New INIDatei(iniFile, False, False)
                Inif.UseUniCode = True
                Inif.DoNotRetryWhenRead = True

                Inif.WertSchreiben("test", "test", "test")
                Inif.WertSchreiben("test", "test", "")
                Inif.SchlüsselLöschen("test", "test")

                Inif.SektionLöschen("test")

                Inif = Nothing

            End If

            '--- Rückgabe
            Err.Clear()
            Return iniFile
        End Get
    End Property

    Public Shared ReadOnly Property MobileMappingPath() As String
        '--- Returnwert: Path of mobilemapping.ini
        '--- Parameter: " leer " !!!!!!

        Get
            On Error Resume Next


            Dim INIPath As String
            Dim iniFile As String

            iniFile = ""
            INIPath = SettingsDirectoryPath

            If (INIPath Is Nothing = False) And (INIPath = "") = False Then
                If Right(INIPath, 1) <> "\" Then INIPath &= "\"
            End If

            '--- Standard-ini-Datei ---
            iniFile = INIPath & "mobilemapping.ini"
            If System.IO.File.Exists(iniFile) = False Then
                Dim Inif As INIDatei = New INIDatei(iniFile, False, False)
                Inif.UseUniCode = True
                Inif.DoNotRetryWhenRead = True

                Inif.WertSchreiben("Mobile2Logon", "test", "test")
                Inif.WertSchreiben("Mobile2Logon", "test", "")
                Inif.SchlüsselLöschen("Mobile2Logon", "test")

                Inif.WertSchreiben("Logon2Mobile", "test", "test")
                Inif.WertSchreiben("Logon2Mobile", "test", "")
                Inif.SchlüsselLöschen("Logon2Mobile", "test")
                Inif = Nothing

            End If

            '--- Rückgabe
            Err.Clear()
            Return iniFile
        End Get
    End Property

    Public Shared ReadOnly Property UserRoleINIPath() As String
        Get
            On Error Resume Next

            Dim INIPath As String
            Dim iniFile As String = ""

            INIPath = SettingsDirectoryPath
            If (INIPath Is Nothing = False) And (INIPath = "") = False Then
                If Right(INIPath, 1) <> "\" Then INIPath &= "\"
            End If

            '--- default ini-File ---
            iniFile = INIPath & "userroles.ini"
            If System.IO.File.Exists(iniFile) = False Then

                Dim Inif As INIDatei = New INIDatei(iniFile, False, False)
                Inif.UseUniCode = True
                Inif.DoNotRetryWhenRead = True

                Inif.WertSchreiben("test", "test", "test")
                Inif.WertSchreiben("test", "test", "")
                Inif.SchlüsselLöschen("test", "test")

                Inif.WertSchreiben("userole", "guest", "guest")
                Inif.WertSchreiben("userole", "admin", "admin")
                Inif.WertSchreiben("userole", "user", "user")

                Inif.SektionLöschen("test")

                Inif = Nothing

            End If

            Err.Clear()
            Return iniFile
        End Get
    End Property

End Class
End Namespace
