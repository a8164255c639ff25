Imports Microsoft.Win32
Imports System.Globalization
Imports System.IO
Imports System.Security.Principal
Imports System.Threading

''' <summary>
''' Miscellaneous functions of the library (registry, numbers, folders, hashes, logging, licence
''' state). PlainHelperThreadSafe wraps many of them one to one.
''' </summary>
<Serializable()>
Public Module PlainHelper

    Private ReadOnly RandomLock As New Object
    Private ReadOnly RandomSource As New Random
    Private DotNetLicenseKeyCache As String = ""

#Region "Registry"

    ''' <summary>
    ''' Splits "HKLM\Software\...\ValueName" (or HKCU, HKEY_LOCAL_MACHINE, HKEY_CURRENT_USER) into the
    ''' hive, the key path and the value name (the last segment). False when the hive is unknown.
    ''' </summary>
    Private Function SplitRegistryPath(ByVal Hive As String, ByRef BaseHive As RegistryHive, ByRef KeyPath As String, ByRef ValueName As String) As Boolean
        Dim Parts() As String = Split(Trim(Hive), "\")

        Select Case UCase(Parts(0))
            Case "HKLM", "HKEY_LOCAL_MACHINE"
                BaseHive = RegistryHive.LocalMachine
            Case "HKCU", "HKEY_CURRENT_USER"
                BaseHive = RegistryHive.CurrentUser
            Case Else
                Return False
        End Select
        If Parts.Length < 2 Then Return False

        ValueName = Parts(Parts.Length - 1)
        KeyPath = Join(Parts.Skip(1).Take(Parts.Length - 2).ToArray, "\")
        Return True
    End Function

    ''' <summary>
    ''' Opens the hive; Force32Bit takes the 32 bit view (Wow6432Node on 64 bit Windows).
    ''' </summary>
    Private Function OpenHive(ByVal BaseHive As RegistryHive, ByVal Force32Bit As Boolean) As RegistryKey
        Return RegistryKey.OpenBaseKey(BaseHive, If(Force32Bit, RegistryView.Registry32, RegistryView.Default))
    End Function

    ''' <summary>
    ''' Reads or writes a registry value given as "HKLM\Software\...\ValueName". Reading gives "" when
    ''' the key or value is missing; a DWORD is given in decimal. Writing creates the key.
    ''' </summary>
    ''' <param name="Hive">Hive, key path and value name, e.g. "HKLM\Software\Selravio\Forms\FormsPath"</param>
    ''' <param name="Force32Bit">Use the 32 bit registry view</param>
    ''' <param name="ForceAsDword">Write the value as REG_DWORD instead of REG_SZ</param>
    Public Property RegistryRW_STR(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False, Optional ByVal ForceAsDword As Boolean = False) As String
        Get
            Dim BaseHive As RegistryHive, KeyPath As String = "", ValueName As String = ""
            Dim Result As String = ""

            Try
                If SplitRegistryPath(Hive, BaseHive, KeyPath, ValueName) Then
                    Using Key As RegistryKey = OpenHive(BaseHive, Force32Bit).OpenSubKey(KeyPath, False)
                        If Key IsNot Nothing Then
                            Dim Value As Object = Key.GetValue(ValueName)
                            If Value IsNot Nothing Then Result = CStr(Value)
                        End If
                    End Using
                End If
            Catch ex As Exception
                ' A value that cannot be read counts as missing.
                Result = ""
            End Try
            Return Result
        End Get
        Set(ByVal value As String)
            ' No error trap: a failed write reaches the caller.
            Dim BaseHive As RegistryHive, KeyPath As String = "", ValueName As String = ""

            If value Is Nothing Then value = ""
            If SplitRegistryPath(Hive, BaseHive, KeyPath, ValueName) Then
                Using Key As RegistryKey = OpenHive(BaseHive, Force32Bit).CreateSubKey(KeyPath)
                    If ForceAsDword Then
                        ' Val also takes hex written as "&H1F".
                        Key.SetValue(ValueName, CInt(Val(value)), RegistryValueKind.DWord)
                    Else
                        Key.SetValue(ValueName, value, RegistryValueKind.String)
                    End If
                End Using
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the data of every value under a key given as "HKLM\Software\...\Key" (all segments
    ''' name the key), as strings; an empty array when the key is missing.
    ''' </summary>
    Public Function RegistrEnumValues(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False) As String()
        Dim BaseHive As RegistryHive, KeyPath As String = "", ValueName As String = ""
        Dim Result As New List(Of String)

        Try
            If SplitRegistryPath(Hive & "\", BaseHive, KeyPath, ValueName) Then
                Using Key As RegistryKey = OpenHive(BaseHive, Force32Bit).OpenSubKey(KeyPath, False)
                    If Key IsNot Nothing Then
                        For Each Name As String In Key.GetValueNames
                            Result.Add(CStr(Key.GetValue(Name)))
                        Next
                    End If
                End Using
            End If
        Catch ex As Exception
            Result.Clear()
        End Try
        Return Result.ToArray
    End Function

#End Region

#Region "Numbers, strings, time"

    ''' <summary>
    ''' Converts a string to a double regardless of the regional settings: "." or "," is the decimal
    ''' mark, "-" or "+" the sign, and a number in brackets such as "(12,5)" is negative.
    ''' </summary>
    ''' <param name="Trouble">Set to True when the string holds anything else (a thousands separator,
    ''' an exponent, letters); the number read up to that character is returned.</param>
    Public Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double
        Dim Number As String = ""
        Dim Negative As Boolean = False
        Dim HasDecimalMark As Boolean = False
        Dim Text As String = Trim(InputString)

        Trouble = False
        If Text.StartsWith("(") And Text.EndsWith(")") Then
            Negative = True
            Text = Trim(Text.Substring(1, Text.Length - 2))
        End If
        If Text.StartsWith("-") Or Text.StartsWith("+") Then
            Negative = Negative Xor Text.StartsWith("-")
            Text = Text.Substring(1)
        End If

        For Each C As Char In Text
            If IsNumberChar(C) Then
                Number &= C
            ElseIf (C = "."c Or C = ","c) And Not HasDecimalMark Then
                HasDecimalMark = True
                Number &= "."
            Else
                Trouble = True
                Exit For
            End If
        Next

        Dim Result As Double = 0
        If Number <> "" And Number <> "." Then
            Result = Double.Parse(Number, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture)
        End If
        Return If(Negative, -Result, Result)
    End Function

    ''' <summary>
    ''' Converts a double to a string with "." as decimal mark, whatever the regional settings.
    ''' </summary>
    ''' <param name="AfterCommaDigits">Digits after the decimal mark; 0 gives the shortest exact
    ''' form, which may use an exponent ("1E-05").</param>
    Public Function Double2Str(ByVal InputVal As Double, Optional ByVal AfterCommaDigits As Integer = 2) As String
        If AfterCommaDigits <= 0 Then
            Return InputVal.ToString("R", CultureInfo.InvariantCulture)
        End If
        Return InputVal.ToString("F" & CStr(AfterCommaDigits), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' True for the characters 0 to 9.
    ''' </summary>
    Public ReadOnly Property IsNumberChar(ByVal ToCheck As Char) As Boolean
        Get
            Return ToCheck >= "0"c And ToCheck <= "9"c
        End Get
    End Property

    ''' <summary>
    ''' A new unique id (a GUID with dashes), usable in file names.
    ''' </summary>
    Public ReadOnly Property GUIDstr() As String
        Get
            Return Guid.NewGuid.ToString
        End Get
    End Property

    ''' <summary>
    ''' Whole seconds since midnight of the current day.
    ''' </summary>
    Public ReadOnly Property SecondsFromMidnight() As Long
        Get
            Return CLng(Math.Floor(Now.TimeOfDay.TotalSeconds))
        End Get
    End Property

    ''' <summary>
    ''' Minutes since midnight of the current day.
    ''' </summary>
    Public ReadOnly Property MinuteOfDay() As Integer
        Get
            Dim Current As Date = Now
            Return Current.Hour * 60 + Current.Minute
        End Get
    End Property

    ''' <summary>
    ''' A random integer from 0 to toVal, both included.
    ''' </summary>
    Public ReadOnly Property RandomNumberFromTo(ByVal toVal As Integer) As Integer
        Get
            ' Random is not safe for concurrent callers.
            SyncLock RandomLock
                Return RandomSource.Next(0, toVal + 1)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Number of logical processors, rounded up to the next power of 2.
    ''' </summary>
    Public ReadOnly Property CoreCount() As Integer
        Get
            Dim Count As Integer = 1
            Do While Count < Environment.ProcessorCount
                Count *= 2
            Loop
            Return Count
        End Get
    End Property

    ''' <summary>
    ''' MD5 of the string as 32 lower-case hex digits without "-" (UTF-16 bytes, as archivehelper
    ''' hashes). Hashed here, with no shared state: archivehelper.MD5HashAsHEX keeps one-entry caches
    ''' that concurrent callers overwrite.
    ''' </summary>
    Public Function GenerateMD5_HEX(ByVal strSource As String) As String
        If strSource Is Nothing Then Return ""
        Return String.Concat(MD_5Hash(Text.Encoding.Unicode.GetBytes(strSource)).Select(Function(b) b.ToString("x2")))
    End Function

    ''' <summary>
    ''' MD5 of the string as lower-case hex, the same as GenerateMD5_HEX.
    ''' </summary>
    Public Function GetMd5Hash(ByVal input As String) As String
        Return GenerateMD5_HEX(input)
    End Function

#End Region

#Region "Folders and process"

    ''' <summary>
    ''' Adds the directory separator when the folder does not end in one.
    ''' </summary>
    Private Function WithSeparator(ByVal Folder As String) As String
        If Folder <> "" And Not Folder.EndsWith(Path.DirectorySeparatorChar) And Not Folder.EndsWith("\") Then
            Folder &= Path.DirectorySeparatorChar
        End If
        Return Folder
    End Function

    ''' <summary>
    ''' The temporary folder, ending in a separator.
    ''' </summary>
    Public ReadOnly Property TempFolder() As String
        Get
            Return WithSeparator(Path.GetTempPath)
        End Get
    End Property

    ''' <summary>
    ''' The application data folder shared by all users (ProgramData), ending in a separator.
    ''' </summary>
    Public ReadOnly Property ApplicationDataFolder() As String
        Get
            Return WithSeparator(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))
        End Get
    End Property

    ''' <summary>
    ''' The folder this library is installed in, ending in a separator.
    ''' </summary>
    Public Function GetInstallPath() As String
        Return WithSeparator(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location))
    End Function

    ''' <summary>
    ''' True when running with the Administrator role.
    ''' </summary>
    Public ReadOnly Property IsElevated() As Boolean
        Get
            Try
                Return New WindowsPrincipal(WindowsIdentity.GetCurrent).IsInRole(WindowsBuiltInRole.Administrator)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

#End Region

#Region "Logging"

    ''' <summary>
    ''' Writes a message to the event log AModule (created with a source of the same name when
    ''' missing). Failures are ignored.
    ''' </summary>
    Public Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
        Try
            If Not EventLog.SourceExists(AModule) Then
                EventLog.CreateEventSource(AModule, AModule)
            End If
            EventLog.WriteEntry(AModule, Value, EType, EventID)
        Catch ex As Exception
            ' Logging must never break the caller.
        End Try
    End Sub

    ''' <summary>
    ''' WriteEventLog on a background thread, so the caller does not wait for the event log.
    ''' </summary>
    Public Sub WriteEventLogThreaded(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
        Dim Writer As New Thread(Sub() WriteEventLog(Value, AModule, EType, EventID))
        Writer.IsBackground = True
        Writer.Start()
    End Sub

    ''' <summary>
    ''' Writes an error or notice of the library to the event log.
    ''' </summary>
    Public Sub Logge2EventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
        WriteEventLog(Value, AModule, EType, EventID)
    End Sub

    ''' <summary>
    ''' Writes a line to the log files (PlainHelperThreadSafe.Logge) when event logging is switched on
    ''' (HKLM\Software\Selravio\Forms\EventLogging = 1).
    ''' </summary>
    Public Sub DotNetLogging(ByVal was As String, Optional ByVal LogPath As String = "")
        If PDFCache.EventLogging Then
            PlainHelperThreadSafe.Logge(was, LogPath)
        End If
    End Sub

#End Region

#Region "Licence state"

    ''' <summary>
    ''' The licence key LicKey found valid in this process ("" until then).
    ''' </summary>
    Public Property DotNetLicenseKey() As String
        Get
            Return DotNetLicenseKeyCache
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            DotNetLicenseKeyCache = value
        End Set
    End Property

    ''' <summary>
    ''' The highest licensed user count found by a licence check of this process (0 until then),
    ''' kept in ThreadCache.HighestLicenseNumber.
    ''' </summary>
    Public Property LicensedHighestCountCache() As Integer
        Get
            Return ThreadCache.HighestLicenseNumber
        End Get
        Set(ByVal value As Integer)
            ThreadCache.HighestLicenseNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The highest licensed user count known to this process: what a licence check stored in
    ''' LicensedHighestCountCache, else 0.
    ''' </summary>
    Public ReadOnly Property LicensedHighestCount() As Integer
        Get
            Return Math.Max(LicensedHighestCountCache, 0)
        End Get
    End Property

    ''' <summary>
    ''' Users licensed for a bit of the old licence component's user mask. Neither the registry nor
    ''' LicKey keeps counts per bit, so none is known here: 0.
    ''' </summary>
    Public ReadOnly Property LicensedBitMaskUser(ByVal BitPos As Integer) As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' True when the old licence component must not be called: as in LicKey, for programs whose
    ''' name contains "zugferd".
    ''' </summary>
    Public Function DoNotCallOldLicense() As Boolean
        Return InStr(LCase(LicKey.Calling_exe), "zugferd") > 0
    End Function

    ''' <summary>
    ''' True when a Gemalto token's drive is attached (a disk drive whose model names Gemalto, as
    ''' WMI reports it). False where WMI is missing.
    ''' </summary>
    Public Function HasGemaltoDrive() As Boolean
        Try
            Using Searcher As New System.Management.ManagementObjectSearcher("SELECT Model FROM Win32_DiskDrive")
                For Each Drive As System.Management.ManagementBaseObject In Searcher.Get
                    If InStr(LCase(CStr(Drive("Model"))), "gemalto") > 0 Then Return True
                Next
            End Using
        Catch ex As Exception
            ' No WMI, no token.
        End Try
        Return False
    End Function

#End Region

End Module
