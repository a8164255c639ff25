Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' Bundles licence checks, certificate lookup and filtering, CMS encryption, decryption and
''' signing, and password generation. The licence members cascade from the cached License flag
''' through a licence key object, helper checks and late-bound COM objects, and use 1001 as the
''' fully licensed count. They guard against re-entry because LicensedHighestCount,
''' LicensedHighestCount_64 and IsLicensed call one another. Certificate selection flows
''' AllChoosenCerts → AllCerts → FilterCerts, which reads the public CertFilter, IssuerFilter and
''' ForceTimeExpriration fields. Many members use On Error Resume Next, so failures come back as
''' empty or zero results, with some outcomes left in shared fields such as LastCertCollection.
''' </summary>
<Serializable()>
Module Crypto
    ''' <summary>
    ''' Digest choices for signing. The values are the HashType codes CMS_Signature switches on,
    ''' where 1 to 5 select SHA-1, SHA-256, SHA-384, RIPEMD-160 and SHA-512 by their OIDs and any
    ''' other value falls back to SHA-1. CMS_Signature takes a plain Integer, so these values must
    ''' stay in step with its Select Case.
    ''' </summary>
    Public Enum HashTypes
        SHA1 = 1
        SHA256 = 2
        SHA384 = 3
        RIPEMD160 = 4
        SHA512 = 5
    End Enum

    ''' <summary>
    ''' Late-bound COM licensing object, supplied through LicModule or created by Load_LicDLL. Every
    ''' member used on it (info, HighestLicenseCount, AnaCalled) is resolved at run time, so a
    ''' missing member or a Nothing value only shows up as an error that the surrounding On Error
    ''' Resume Next swallows.
    ''' </summary>
    Private LicDLL As Object
#Region "DLL imports"
    ''' <summary>
    ''' Win32 certificate-property query. CertificateHasProperty calls it with a null buffer, so the
    ''' call only reports whether the property exists (and its size through pcbData) without copying
    ''' any data.
    ''' </summary>
    <DllImport("crypt32.dll", SetLastError:=True)>
    Private Function CertGetCertificateContextProperty(
        ByVal pCertContext As IntPtr,
         ByVal dwPropId As Integer,
           ByVal pvData As IntPtr,
            ByRef pcbData As Integer) As Boolean
    End Function
#End Region
    ''' <summary>
    ''' Character groups for Generate. Generate copies each string with ToCharArray and shuffles
    ''' those copies, so these strings themselves are never reordered.
    ''' </summary>
    Private PASSWORD_CHARS_LCASE As String = "abcdefgijkmnopqrstwxyz"
    Private PASSWORD_CHARS_UCASE As String = "ABCDEFGHJKLMNPQRSTWXYZ"
    Private PASSWORD_CHARS_NUMERIC As String = "1234567890"
    Private PASSWORD_CHARS_SPECIAL As String = "*$-+?_&=!%{}/"
    ''' <summary>
    ''' Numeric text read by LicensedHighestCount: a non-empty value that converts to a positive
    ''' integer larger than the COM result replaces that result. The empty default skips the step.
    ''' </summary>
    Private Cache_Key As String = ""
    ' Flag to detect duplicate calls
    Private LicensedHighestCountLock As String = ""
    ''' <summary>
    ''' 0 until getWindowsRunningMode first runs, then 32 or 64 for the rest of the process.
    ''' </summary>
    Private RunningModeCache As Integer = 0
    ''' <summary>
    ''' Cached temp path. TempFolder fills it only once the path ends with "\".
    ''' </summary>
    Private TempFolderBackup As String = ""
    ''' <summary>
    ''' Together with uclast, a single-entry cache for GetUniqueContainerName: the last fingerprint
    ''' that produced a non-empty container name. Only one pair is kept, so alternating fingerprints
    ''' query the COM provider each time.
    ''' </summary>
    Private FingerPrintUC As String = ""
    Private uclast As String = ""
    ''' <summary>
    ''' Set by CMS_Signature when ComputeSignature fails, and only written while it is blank.
    ''' </summary>
    Private LastError As String = ""
    ''' <summary>
    ''' Licence key object consulted by IsLicensed through IsEvalVersion. It must stay declared
    ''' before License, because module fields initialise in declaration order and License's
    ''' initialiser calls IsLicensed, which reads LK.
    ''' </summary>
    Private LK As New LicKey("LICENSE_KEY_PLACEHOLDER")
    ''' <summary>
    ''' Cached licence result. The initialiser runs IsLicensed while License is still False, and
    ''' IsLicensed only ever moves it from False to True, so once licensed the module stays licensed
    ''' for the process.
    ''' </summary>
    Private License As Boolean = IsLicensed
    ''' <summary>
    ''' Re-entry guard for LicensedHighestCount. It is needed because IsLicensed calls
    ''' LicensedHighestCount, which calls IsLicensed again, and on 64-bit LicensedHighestCount and
    ''' LicensedHighestCount_64 call each other. A nested call sees True and returns 0 instead of
    ''' recursing.
    ''' </summary>
    Private LicensedHighestCount_Lock As Boolean = False
    ''' <summary>
    ''' Same guard for LicensedHighestCount_64. Once the helper reports that old licensing is off,
    ''' this flag is set and never cleared, so every later call returns 0.
    ''' </summary>
    Private LicensedHighestCount_64_lock As Boolean = False
    ''' <summary>
    ''' Substring filter that FilterCerts applies to each certificate's issuer name. Spaces are
    ''' ignored on both sides and the match is case-insensitive; empty disables it.
    ''' </summary>
    Public CertFilter As String = ""
    ''' <summary>
    ''' Hex filter that FilterCerts applies to the Authority Key Identifier extension bytes.
    ''' FilterCerts rewrites this field to lowercase with spaces removed, and certificates without
    ''' that extension are dropped while it is set.
    ''' </summary>
    Public IssuerFilter As String = ""
    ''' <summary>
    ''' When True, FilterCerts keeps only certificates whose start date is on or before today and
    ''' whose end date is at least two calendar days after today.
    ''' </summary>
    Public ForceTimeExpriration As Boolean = False
    ''' <summary>
    ''' Reset by the collection overload of EncryptFileWithCerts and set True when any recipient
    ''' certificate had a private key.
    ''' </summary>
    Public Had_Private_key_While_Encrypting As Boolean = False
    ''' <summary>
    ''' Recipients of the last successful EncryptWithCerts. It is cleared to Nothing at the start of
    ''' each call, so it stays Nothing after a failure.
    ''' </summary>
    Public LastEnvelopeRecipients As CmsRecipientCollection = Nothing
    ''' <summary>
    ''' Certificates of the last CMS operation. EncryptWithCerts stores its recipient collection
    ''' here; DecryptBytesWithCerts stores the envelope's embedded certificates plus matched store
    ''' certificates and then decrypts with this collection.
    ''' </summary>
    Public LastCertCollection As X509Certificate2Collection = Nothing

    ''' <summary>
    ''' Returns True when the certificate context carries property propId. Any exception, for
    ''' example from a Nothing certificate, is swallowed and leaves the result False.
    ''' </summary>
    Private Function CertificateHasProperty(ByVal x509 As X509Certificate, ByVal propId As Integer) As Boolean
        Dim cb As Integer
        On Error Resume Next
        cb = 0
        Err.Clear()
        CertificateHasProperty = CertGetCertificateContextProperty(x509.Handle, propId, IntPtr.Zero, cb)
    End Function

    ''' <summary>
    ''' Finds a certificate that has a private key, by serial number or thumbprint, across up to
    ''' four passes: CurrentUser/My, LocalMachine/My, CurrentUser/My, LocalMachine/My. Each pass
    ''' first tries FindBySerialNumber. Only when that finds nothing does it scan the time-valid
    ''' certificates, comparing serial numbers in passes 1–2 and thumbprints in passes 3–4,
    ''' case-insensitively. The first match with a private key ends the search; otherwise the result
    ''' is Nothing.
    ''' </summary>
    Public ReadOnly Property CertificateWithPrivateKey(ByVal SerialNumber As String) As X509Certificate2
        Get
            On Error Resume Next
            Dim attempt As Integer
            Dim oStDirect As X509Store
            Dim GotIT As Boolean
            Dim oC As X509Certificate2
            Dim foundCert As X509Certificate2
            Dim bData() As Byte
            foundCert = Nothing
            oC = Nothing
            GotIT = False
            ' Normalises pasted identifiers by stripping spaces, line breaks, NUL, double quotes
            ' and every non-ASCII character, so " 01 A2" followed by CR LF becomes "01A2".
            If SerialNumber Is Nothing Then SerialNumber = ""
            SerialNumber = Replace(SerialNumber, " ", "")
            SerialNumber = Replace(SerialNumber, vbLf, "")
            SerialNumber = Replace(SerialNumber, vbCr, "")
            SerialNumber = Replace(SerialNumber, vbNullChar, "")
            SerialNumber = Replace(SerialNumber, ChrW(34), "")
            SerialNumber = System.Text.RegularExpressions.Regex.Replace(SerialNumber, "[^\u0000-\u007F]", String.Empty)
            bData = Text.Encoding.Unicode.GetBytes(SerialNumber)
            If bData(1) <> 0 And bData(3) = 0 Then
                SerialNumber = Right(SerialNumber, Len(SerialNumber) - 1)
                bData = Text.Encoding.Unicode.GetBytes(SerialNumber)
            End If
            ' A serial that is empty after cleaning skips the search and returns Nothing.
            If SerialNumber <> "" Then
                attempt = 1
                Do
                    If GotIT = False Then
                        ' Odd passes use the current user's store and even passes the machine
                        ' store; the pass number also decides serial versus thumbprint matching
                        ' below.
                        If attempt = 1 Or attempt = 3 Then
                            oStDirect = New X509Store("My", StoreLocation.CurrentUser)
                        Else
                            oStDirect = New X509Store("My", StoreLocation.LocalMachine)
                        End If
                        oStDirect.Open(OpenFlags.OpenExistingOnly)
                        Dim certs As X509Certificate2Collection = oStDirect.Certificates
                        Dim fcertScoll As X509Certificate2Collection
                        Dim fcertCoSerialNumbers As X509Certificate2Collection
                        ' Fallback candidates are limited to certificates whose validity period
                        ' covers now (validOnly False, so no chain check), while the serial search
                        ' on the next line covers every certificate in the store.
                        fcertScoll = certs.Find(X509FindType.FindByTimeValid, Date.Now, False)
                        fcertCoSerialNumbers = certs.Find(X509FindType.FindBySerialNumber, SerialNumber, False)
                        ' A serial hit without a private key does not fall back to the manual scan
                        ' in the same pass; the loop simply moves to the next pass.
                        If fcertCoSerialNumbers.Count > 0 Then
                            For Each foundCert In fcertCoSerialNumbers
                                If foundCert.HasPrivateKey Then
                                    oC = foundCert
                                    GotIT = True
                                    Exit For
                                End If
                            Next
                        Else
                            If fcertScoll.Count > 0 Then
                                Dim SerialNumberFoundCert As String
                                For Each foundCert In fcertScoll
                                    SerialNumberFoundCert = ""
                                    ' Passes 3 and 4 compare the input against thumbprints
                                    ' instead, so the same argument can carry either identifier.
                                    If attempt < 3 Then
                                        SerialNumberFoundCert = Trim(LCase(Replace(foundCert.SerialNumber, " ", "")))
                                    Else
                                        SerialNumberFoundCert = Trim(LCase(Replace(foundCert.Thumbprint, " ", "")))
                                    End If
                                    ' Both sides are lowercased and stripped of spaces, so "0A1B"
                                    ' matches a stored "0a1b".
                                    If SerialNumberFoundCert = Trim(LCase(Replace(SerialNumber, " ", ""))) Then
                                        If foundCert.HasPrivateKey Then
                                            oC = foundCert
                                            GotIT = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        fcertCoSerialNumbers = Nothing
                        fcertScoll = Nothing
                        certs = Nothing
                        oStDirect.Close()
                        oStDirect = Nothing
                    End If
                    ' Stops at the first pass that found a private-key certificate, so CurrentUser
                    ' wins over LocalMachine for the same identifier.
                    If GotIT Then
                        Exit Do
                    End If
                    attempt = attempt + 1
                Loop Until attempt > 4
            End If
            ' oC stays Nothing unless some pass set GotIT, so callers must check for Nothing.
            CertificateWithPrivateKey = oC
        End Get
    End Property

    ''' <summary>
    ''' Cascading licence check that caches any True in License. Sources are tried in order: the
    ''' cached flag, LK.IsEvalVersion, LicKey.IsAnythingLicensed, a positive LicensedHighestCount or
    ''' the helper's drive check, then PlainHelper.LicensedHighestCount. The first that succeeds
    ''' sets License, so later calls return at once.
    ''' </summary>
    Private ReadOnly Property IsLicensed As Boolean
        Get
            On Error Resume Next
            If License Then
                IsLicensed = True
            End If
            If Not License Then
                License = LK.IsEvalVersion
                IsLicensed = License
            End If
            If Not License Then
                License = LicKey.IsAnythingLicensed
                IsLicensed = License
            End If
            If Not License Then
                ' LicensedHighestCount calls back into IsLicensed; its boolean guard makes that
                ' nested call return 0, so this line cannot recurse endlessly.
                If LicensedHighestCount > 0 Or PlainHelper.HasGemaltoDrive() Then
                    License = True
                    IsLicensed = True
                End If
            End If
            If Not License Then
                If PlainHelper.LicensedHighestCount > 0 Then
                    License = True
                    IsLicensed = True
                End If
            End If
            Return License
        End Get
    End Property

    ''' <summary>
    ''' Accepts an externally created licensing object only if its late-bound info member is
    ''' positive and reading it raised no error; otherwise LicDLL keeps its previous value. Under
    ''' Resume Next a failing info call still enters the If block, which is why Err.Number is
    ''' checked inside it.
    ''' </summary>
    Public WriteOnly Property LicModule As Object
        Set(ByVal value As Object)
            On Error Resume Next
            If value.info > 0 Then
                If Err.Number = 0 Then
                    LicDLL = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' MD5 of the text's UTF-16 little-endian bytes (UnicodeEncoding defaults), so "A" hashes the
    ''' two bytes 41 00, not one byte. Returns 24-character Base64 by default, or 32 uppercase hex
    ''' digits when AsBase64 is False.
    ''' </summary>
    Public Function GenerateMD5Hash(ByVal SourceText As String, Optional ByVal AsBase64 As Boolean = True) As String
        On Error Resume Next
        Dim b As Byte
        Dim hashBytes() As Byte
        Dim sourceBytes() As Byte
        Dim hexResult As String = ""
        Dim md5Provider As MD5CryptoServiceProvider
        Dim ue As New UnicodeEncoding()
        sourceBytes = ue.GetBytes(SourceText)
        md5Provider = New MD5CryptoServiceProvider()
        hashBytes = md5Provider.ComputeHash(sourceBytes)
        Err.Clear()
        If AsBase64 Then
            GenerateMD5Hash = Convert.ToBase64String(hashBytes)
            Exit Function
        End If
        If hashBytes.Length > 0 Then
            For Each b In hashBytes
                ' Right("00" & Hex(b), 2) zero-pads each byte, so 10 becomes "0A" and the output
                ' keeps exactly two digits per byte.
                hexResult &= UCase(Right("00" & Hex(b), 2))
            Next
        End If
        GenerateMD5Hash = hexResult
    End Function

    ''' <summary>
    ''' Returns the system temp path with a trailing backslash added when missing. The value is
    ''' cached only after it ends with "\"; an empty temp path is returned as-is and looked up again
    ''' on the next call.
    ''' </summary>
    Private ReadOnly Property TempFolder As String
        Get
            Dim tmpFi As String
            Dim result As Boolean
            result = TempFolderBackup <> ""
            If result Then
                Return TempFolderBackup
            Else
                tmpFi = Path.GetTempPath
                result = tmpFi <> ""
                If result Then
                    result = Right(tmpFi, 1) <> "\"
                    If result Then tmpFi &= "\"
                End If
                result = Right(tmpFi, 1) = "\"
                If result Then TempFolderBackup = tmpFi
                Return tmpFi
            End If
        End Get
    End Property

    ''' <summary>
    ''' Makes LicDLL usable and reports success. Nothing happens unless the helper allows the old
    ''' licensing path and the process is 32-bit. In that case an existing object is reused if its
    ''' info is positive; otherwise the COM licensing object is created, with a second creation
    ''' attempt if the first still does not report a positive info. Every other case returns False,
    ''' including 64-bit processes.
    ''' </summary>
    Private Function Load_LicDLL() As Boolean
        On Error Resume Next
        Dim result As Boolean
        result = False
        Err.Clear()
        If Not PlainHelper.DoNotCallOldLicense() Then
            If getWindowsRunningMode() = 32 Then
                ' If LicDLL is Nothing, reading info raises; Resume Next continues inside the If,
                ' and the Err.Number check there turns that into result False so that creation is
                ' attempted.
                If LicDLL.info > 0 Then
                    If Err.Number = 0 Then
                        result = True
                    Else
                        result = False
                    End If
                End If
                If result = False Then
                    Err.Clear()
                    ' CreateObject failures, such as a missing registration, are swallowed; the
                    ' info check below then fails and leads to the second attempt.
                    LicDLL = CreateObject("SelravioLic.Licensing")
                    If LicDLL.info > 0 Then
                        If Err.Number = 0 Then
                            result = True
                        End If
                    End If
                End If
                If result = False Then
                    Err.Clear()
                    LicDLL = CreateObject("SelravioLic.Licensing")
                    If LicDLL.info > 0 Then
                        If Err.Number = 0 Then
                            result = True
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
        Load_LicDLL = result
    End Function

    ''' <summary>
    ''' Licence count for one bit position. Returns 0 when the helper disables old licensing and
    ''' 1001 when TimeLicensed. Otherwise it asks the COM cache object for the bit and its highest
    ''' count, preferring that count when it exceeds 999. If the result is still 0, it asks the COM
    ''' licensing object's BitUser and returns 1001 when LicensedHighestCount exceeds 999. As a last
    ''' step, the helper's drive check yields 1. Example: cache bit 0 with highest count 1500
    ''' returns 1500.
    ''' </summary>
    Public ReadOnly Property LicensedBitMaskUser(ByVal BitPos As Integer) As Integer
        Get
            On Error Resume Next
            Dim res As Integer
            Dim highest As Integer = 0
            res = 0
            Dim cacheHighest As Integer = 0
            Dim result As Integer
            If PlainHelper.DoNotCallOldLicense() Then
                result = 0
                result = 0
                highest = 0
            Else
                If TimeLicensed Then
                    result = 1001
                Else
                    result = 0
                    Err.Clear()
                    Dim occk As Object
                    ' A missing COM registration makes CreateObject raise; Err.Number then stays
                    ' set, and this path ends with result 0.
                    occk = CreateObject("SelravioCertInstaller.icache")
                    If Err.Number = 0 Then
                        If occk Is Nothing Then
                            If Err.Number <> 0 Then
                                result = 0
                            End If
                        Else
                            ' A failing late-bound read is swallowed and leaves that value
                            ' unchanged, so a cache that answers the bit but not the count leaves
                            ' cacheHighest at 0.
                            result = CInt(occk.LicensedBitMaskUser(BitPos))
                            cacheHighest = CInt(occk.LicensedHighestCount)
                        End If
                    Else
                        result = 0
                    End If
                    ' A cache count above 999 overrides the bit value; for example, bit 3 with
                    ' highest count 1200 gives 1200.
                    If cacheHighest > 999 Then
                        result = cacheHighest
                    End If
                    occk = Nothing
                    ' The licensing object is asked only when the cache gave 0, which includes the
                    ' case where the cache object could not be created.
                    If result = 0 Then
                        Err.Clear()
                        occk = CreateObject("SelravioLic.Licensing")
                        result = CInt(occk.BitUser(BitPos))
                        occk = Nothing
                        highest = LicensedHighestCount
                        If Err.Number = 0 And highest > 999 Then
                            result = 1001
                        End If
                    End If
                    If result = 0 Then
                        If PlainHelper.HasGemaltoDrive() Then
                            result = 1
                        End If
                    End If
                End If
            End If
            Err.Clear()
            Return result
        End Get
    End Property

    ''' <summary>
    ''' True when IsLicensed; otherwise True only while the local clock's year is before a fixed
    ''' cutoff year, so the answer depends on the system date.
    ''' </summary>
    Public ReadOnly Property TimeLicensed() As Boolean
        Get
            On Error Resume Next
            Dim curDate As Date
            curDate = Now()
            Dim result As Boolean = IsLicensed
            If Not result Then
                If curDate.Year < 2025 Then
                    result = True
                End If
            End If
            Err.Clear()
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Highest licence count among bit positions 0, 1, 9 and 3 of LicensedBitMaskUser, or 1001 when
    ''' TimeLicensed. Example: positions returning 0, 5, 1001 and 0 give 1001.
    ''' </summary>
    Public ReadOnly Property CrypterLicenses As Integer
        Get
            On Error Resume Next
            If TimeLicensed Then
                CrypterLicenses = 1001
            Else
                Dim cL1 As Integer
                Dim cL2 As Integer
                Dim cL3 As Integer
                Dim cL4 As Integer
                cL1 = LicensedBitMaskUser(0)
                cL2 = LicensedBitMaskUser(1)
                cL3 = LicensedBitMaskUser(9)
                cL4 = LicensedBitMaskUser(3)
                If cL2 > cL1 Then cL1 = cL2
                If cL3 > cL1 Then cL1 = cL3
                If cL4 > cL1 Then cL1 = cL4
                CrypterLicenses = cL1
            End If
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Licence count with a 64-bit path. Returns 1001 when IsLicensed or TimeLicensed. Otherwise a
    ''' 32-bit process delegates to LicensedHighestCount, and a 64-bit process asks the COM cache
    ''' object, falling back to LicensedHighestCount when that yields less than 1. When this
    ''' property is called from LicensedHighestCount on 64-bit, that fallback hits
    ''' LicensedHighestCount's guard and returns 0 instead of recursing.
    ''' </summary>
    Public ReadOnly Property LicensedHighestCount_64() As Integer
        Get
            On Error Resume Next
            Dim result As Integer = 0
            Dim lRes As Boolean
            lRes = PlainHelper.DoNotCallOldLicense()
            If lRes Then
                LicensedHighestCount_64_lock = True
            End If
            If LicensedHighestCount_64_lock = False Then
                LicensedHighestCount_64_lock = True
                If IsLicensed Then result = 1001
                If result = 0 Then
                    If TimeLicensed Then
                        result = 1001
                    End If
                End If
                If result < 1 Then
                    If getWindowsRunningMode() = 32 Then
                        result = LicensedHighestCount
                    Else
                        Dim occk As Object
                        occk = CreateObject("SelravioCertInstaller.icache")
                        ' A late-bound failure here is swallowed and leaves result at 0, which
                        ' triggers the fallback on the next lines.
                        result = occk.LicensedHighestCount
                        If result < 1 Then
                            result = LicensedHighestCount
                        End If
                        occk = Nothing
                    End If
                End If
                LicensedHighestCount_64_lock = False
            End If
            Err.Clear()
            LicensedHighestCount_64 = result
        End Get
    End Property

    ''' <summary>
    ''' Bitness of the current process taken from IntPtr.Size (8 bytes → 64), not the bitness of
    ''' Windows, so a 32-bit process on 64-bit Windows gets 32. The value is cached in
    ''' RunningModeCache after the first call.
    ''' </summary>
    Public Function getWindowsRunningMode() As Integer
        On Error Resume Next
        If RunningModeCache = 32 Or RunningModeCache = 64 Then
            Err.Clear()
            getWindowsRunningMode = RunningModeCache
        Else
            If IntPtr.Size = 8 Then
                Err.Clear()
                RunningModeCache = 64
                getWindowsRunningMode = 64
            Else
                Err.Clear()
                RunningModeCache = 32
                getWindowsRunningMode = 32
            End If
            Exit Function
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Main licence count. Returns 1001 when IsLicensed or TimeLicensed. Otherwise, unless the
    ''' string guard is held, a 64-bit process defers to LicensedHighestCount_64 and a 32-bit
    ''' process reads HighestLicenseCount from LicDLL (0 on any error), possibly raised by
    ''' Cache_Key. A result that is still negative falls back to PlainHelper bit masks. Once the
    ''' helper disables old licensing, the boolean guard stays set and every call returns 0.
    ''' </summary>
    Public ReadOnly Property LicensedHighestCount() As Integer
        Get
            On Error Resume Next
            ' -1 marks a result not yet determined. The bit-mask fallbacks further down run only
            ' while it stays negative, so a 0 from a failed COM query does not trigger them.
            Dim result As Integer = -1
            Dim PreVal As Integer = 0
            Dim lRes As Boolean
            lRes = PlainHelper.DoNotCallOldLicense()
            If lRes Then
                LicensedHighestCount_Lock = True
            End If
            If LicensedHighestCount_Lock = False Then
                LicensedHighestCount_Lock = True
                If IsLicensed Then result = 1001
                If result < 1 Then
                    If TimeLicensed Then
                        result = 1001
                    End If
                End If
                If result > 0 Then
                    PreVal = result
                Else
                    If TimeLicensed Then
                        PreVal = 1001
                    Else
                        If LicensedHighestCountLock <> "true" Then
                            LicensedHighestCountLock = "true"
                            ' On 64-bit, Load_LicDLL would return False, so the count comes from
                            ' LicensedHighestCount_64 instead.
                            If getWindowsRunningMode() = 64 Then
                                Err.Clear()
                                result = LicensedHighestCount_64
                            Else
                                Err.Clear()
                                ' Discards an existing LicDLL that reports info below 1 or fails
                                ' to answer, so that Load_LicDLL creates a fresh object.
                                If LicDLL.info < 1 Then
                                    LicDLL = Nothing
                                ElseIf Err.Number <> 0 Then
                                    LicDLL = Nothing
                                    Err.Clear()
                                End If
                                Err.Clear()
                                If Load_LicDLL() Then
                                    ' AnaCalled is reset before HighestLicenseCount is read; an
                                    ' error in that read leaves result 0.
                                    LicDLL.AnaCalled = False
                                    Err.Clear()
                                    result = LicDLL.HighestLicenseCount
                                    If Err.Number <> 0 Then
                                        result = 0
                                        Err.Clear()
                                    End If
                                Else
                                    result = 0
                                End If
                                If Err.Number <> 0 Then
                                    result = 0
                                End If
                                Err.Clear()
                                ' Cache_Key may raise the count: with Cache_Key "250" and a COM
                                ' result of 100, the result becomes 250. A non-numeric key makes
                                ' CInt raise, and the Err.Number check inside keeps the COM
                                ' result.
                                If Cache_Key <> "" Then
                                    If CInt(Cache_Key) > 0 Then
                                        If CInt(Cache_Key) > result Then
                                            If Err.Number = 0 Then
                                                result = CInt(Cache_Key)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            Err.Clear()
                            LicensedHighestCountLock = ""
                        End If
                        ' Helper bit masks are tried in the order 3, 0, 1, 9, stopping at the
                        ' first non-negative value.
                        If result < 0 Then result = PlainHelper.LicensedBitMaskUser(3)
                        If result < 0 Then result = PlainHelper.LicensedBitMaskUser(0)
                        If result < 0 Then result = PlainHelper.LicensedBitMaskUser(1)
                        If result < 0 Then result = PlainHelper.LicensedBitMaskUser(9)
                        PreVal = result
                    End If
                End If
                LicensedHighestCount_Lock = False
            End If
            Err.Clear()
            LicensedHighestCount = PreVal
        End Get
    End Property

    ''' <summary>
    ''' TripleDES-encrypts UTF-8 text and returns Base64. The key is the first 24 characters of the
    ''' given key padded with a built-in key string (blank keys use the built-in string alone),
    ''' taken as UTF-8 bytes, with a fixed 8-byte IV. The provider's default CBC mode and PKCS7
    ''' padding apply, and Decrypt must derive the key and IV the same way. Example: key "abc"
    ''' becomes "abc" followed by the first 21 characters of the built-in string. Any exception
    ''' returns "".
    ''' </summary>
    Public Function Encrypt(ByVal strText As String, Optional ByVal strEncrKey As String = "") As String
        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H90, &HAB, &HCD, &HEF, &H12, &H34, &H56, &H78}
        If Trim(strEncrKey) = "" Then
            strEncrKey = "ENCRYPTION_KEY_PLACEHOLDER_0123456789"
        Else
            strEncrKey = Left(strEncrKey & "ENCRYPTION_KEY_PLACEHOLDER_0123456789", Len("ENCRYPTION_KEY_PLACEHOLDER_0123456789"))
        End If
        Try
            ' 24 characters give 24 key bytes only when they are ASCII. Multi-byte UTF-8
            ' characters produce a key length TripleDES rejects, the provider throws, and the
            ' function returns "".
            byKey = Text.Encoding.UTF8.GetBytes(Left(strEncrKey, 24))
            Dim des As New TripleDESCryptoServiceProvider
            Dim inputByteArray As Byte() = Text.Encoding.UTF8.GetBytes(strText)
            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(byKey, IV), _
                                        CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            ' FlushFinalBlock writes the final padded block before the stream is read; without it
            ' the last block would be missing from the output.
            Encrypt = Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            Encrypt = ""
        End Try
    End Function

    ''' <summary>
    ''' Reverses Encrypt: Base64-decodes the input, TripleDES-decrypts it with the same key
    ''' derivation and IV, and reads the bytes as UTF-8. Invalid Base64, a wrong key or bad padding
    ''' raise inside the Try and return "". strText must not be Nothing, because its Length is read
    ''' before the Try.
    ''' </summary>
    Public Function Decrypt(ByVal strText As String, Optional ByVal sDecrKey As String = "") As String
        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H90, &HAB, &HCD, &HEF, &H12, &H34, &H56, &H78}
        Dim inputByteArray(strText.Length) As Byte
        If Trim(sDecrKey) = "" Then
            sDecrKey = "ENCRYPTION_KEY_PLACEHOLDER_0123456789"
        Else
            sDecrKey = Left(sDecrKey & "ENCRYPTION_KEY_PLACEHOLDER_0123456789", Len("ENCRYPTION_KEY_PLACEHOLDER_0123456789"))
        End If
        Try
            byKey = Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 24))
            Dim des As New TripleDESCryptoServiceProvider
            ' This replaces the array sized above; invalid Base64 throws and returns "".
            inputByteArray = Convert.FromBase64String(strText)
            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(byKey, IV), _
                                        CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Decrypt = System.Text.Encoding.UTF8.GetString(ms.ToArray)
        Catch ex As Exception
            Decrypt = ""
        End Try
    End Function

    ''' <summary>
    ''' Decrypts an enveloped CMS message with the certificates that AllCerts("10") returns:
    ''' encryption-capable certificates from the current user's personal store after FilterCerts.
    ''' The content is decoded with the current ANSI code page. If it starts and ends with "|" or
    ''' "\", those two characters are removed, which undoes the wrapping added by EncryptWithCerts.
    ''' On a decode or decrypt error, DecryptionError receives the error text and "" is returned.
    ''' </summary>
    Public Function DecryptWithCerts(ByVal EncryptedData() As Byte, Optional ByRef DecryptionError As String = "") As String
        On Error Resume Next
        Dim res() As Byte
        ReDim res(-1)
        Dim bres() As Byte
        ReDim bres(-1)
        Dim sRes As String
        sRes = ""
        Dim EnvelopedCms As New EnvelopedCms()
        EnvelopedCms.Decode(EncryptedData)
        ' Err is not cleared between Decode and Decrypt, so a failure in either call reaches the
        ' check on the next line.
        EnvelopedCms.Decrypt(AllCerts("10"))
        If Err.Number <> 0 Then DecryptionError = Err.Description : Return ""
        res = EnvelopedCms.ContentInfo.Content
        ' Decoding uses the current culture's ANSI code page, the counterpart of Str2ByteArray's
        ' Asc conversion in EncryptWithCerts, so non-ASCII text round-trips only when both sides
        ' share a code page.
        sRes = System.Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetString(res)
        ' Example: content "|hello|" (7 bytes) becomes "hello"; content whose ends differ, such as
        ' "|hello", is returned unchanged.
        If (res(0) = 124 And res(res.Length - 1) = 124) Or (res(0) = 92 And res(res.Length - 1) = 92) Then
            Err.Clear()
            ' An upper bound of Length-3 gives Length-2 elements, exactly the bytes between the
            ' two markers.
            ReDim Preserve bres(res.Length - 3)
            Err.Clear()
            Array.Copy(res, 1, bres, 0, res.Length - 2)
            sRes = System.Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetString(bres)
            DecryptWithCerts = sRes
        Else
            Err.Clear()
            DecryptWithCerts = sRes
        End If
    End Function

    ''' <summary>
    ''' Decrypts an enveloped CMS message and returns the raw content bytes, filling RecipientList
    ''' with the subjects of matched recipient certificates. It starts from the certificates
    ''' embedded in the envelope and, for each recipient, adds the first current-user personal
    ''' certificate whose serial number matches. It then decrypts with that collection. The result
    ''' must pass two checks against the encoded input, and "|" or "\" wrappers are stripped as in
    ''' DecryptWithCerts. Every failure returns an empty array with DecryptionError set.
    ''' </summary>
    Public Function DecryptBytesWithCerts(ByRef EncryptedData() As Byte, Optional ByRef DecryptionError As String = "", Optional ByRef RecipientList() As String = Nothing) As Byte()
        On Error Resume Next
        Dim res() As Byte
        ReDim res(-1)
        Dim STR_Data_Encoded() As Byte
        ReDim STR_Data_Encoded(-1)
        Dim tmpError As String
        tmpError = ""
        Dim EnvelopedCms As New EnvelopedCms()
        Dim rres(-1) As Byte
        Dim tmpRecipients(-1) As String
        Dim EnvRes As String
        EnvRes = ""
        Dim X509 As X509Certificate2
        Dim RecipientInfo As RecipientInfo
        Dim pvtstore As X509Store = Nothing
        Dim addStore As X509Store = Nothing
        LastCertCollection = Nothing
        ' Outputs are reset first, so a failed call leaves an empty RecipientList, and
        ' LastCertCollection stays Nothing if decoding fails.
        ReDim Preserve RecipientList(-1)
        ReDim Preserve tmpRecipients(-1)
        ReDim Preserve rres(-1)
        DecryptionError = ""
        Err.Clear()
        EnvelopedCms.Decode(EncryptedData)
        If Err.Number = 0 Then
            LastCertCollection = EnvelopedCms.Certificates
            ' Starting from the envelope's own certificates means certificates the sender embedded
            ' are tried alongside the local ones.
            If LastCertCollection Is Nothing Then LastCertCollection = New X509Certificate2Collection
            Err.Clear()
            pvtstore = New X509Store("My", StoreLocation.CurrentUser)
            pvtstore.Open(OpenFlags.OpenExistingOnly)
            addStore = New X509Store("AddressBook", StoreLocation.CurrentUser)
            addStore.Open(OpenFlags.OpenExistingOnly)
            For Each RecipientInfo In EnvelopedCms.RecipientInfos
                If Not RecipientInfo Is Nothing Then
                    EnvRes = ""
                    ' Value is read late-bound. For an issuer-and-serial recipient it yields the
                    ' serial number; for other identifier kinds the access raises, EnvRes stays
                    ' "", and that recipient is skipped.
                    EnvRes = RecipientInfo.RecipientIdentifier.Value.serialnumber
                    If Not EnvRes Is Nothing Then
                        If EnvRes <> "" Then
                            ' Serials of one character or fewer are skipped.
                            If EnvRes.Length > 1 Then
                                X509 = Nothing
                                Dim AddrFoundPVTNumbers As X509Certificate2Collection
                                Dim AddrFoundPVTFinger As X509Certificate2Collection
                                Dim collection As X509Certificate2Collection = pvtstore.Certificates
                                AddrFoundPVTFinger = collection.Find(X509FindType.FindBySerialNumber, EnvRes, False)
                                Dim tmpcrarray As X509Certificate2Collection
                                tmpcrarray = pvtstore.Certificates
                                AddrFoundPVTNumbers = tmpcrarray.Find(X509FindType.FindBySerialNumber, EnvRes, False)
                                Err.Clear()
                                If Not AddrFoundPVTFinger(0) Is Nothing Then
                                    If Err.Number = 0 Then
                                        X509 = AddrFoundPVTFinger(0)
                                    End If
                                End If
                                If X509 Is Nothing Then
                                    Err.Clear()
                                    If Not AddrFoundPVTNumbers(0) Is Nothing Then
                                        If Err.Number = 0 Then
                                            X509 = AddrFoundPVTFinger(0)
                                        End If
                                    End If
                                End If
                                If Not X509 Is Nothing Then
                                    ' ReDim Preserve to the old Length adds exactly one slot,
                                    ' which the next line fills.
                                    ReDim Preserve tmpRecipients(tmpRecipients.Length)
                                    tmpRecipients(tmpRecipients.Length - 1) = X509.Subject
                                    LastCertCollection.Add(X509)
                                End If
                            End If
                        End If
                    End If
                End If
            Next RecipientInfo
            pvtstore.Close()
            addStore.Close()

            Err.Clear()
            If Err.Number <> 0 Then
                If tmpError = "" Then tmpError = Err.Description
                If tmpError <> "" Then DecryptionError = tmpError
                GC.Collect()
                Return rres
            End If
            ' Decrypts using the collection built above; any error returns an empty result with
            ' the error text in DecryptionError.
            EnvelopedCms.Decrypt(LastCertCollection)
            If Err.Number <> 0 Then
                If tmpError = "" Then tmpError = Err.Description
                If tmpError <> "" Then DecryptionError = tmpError
                GC.Collect()
                Return rres
            End If
            res = EnvelopedCms.ContentInfo.Content
            If Err.Number <> 0 Then
                If tmpError = "" Then tmpError = Err.Description
                If tmpError <> "" Then DecryptionError = tmpError
                GC.Collect()
                Return rres
            End If
            Dim eStr As String
            ' Both buffers are read as ASCII text for these checks: the decrypted text must be
            ' shorter than the encoded input and must not appear verbatim inside it. Example: a
            ' 1,000-byte result from a 1,000-byte message is rejected as a size error, and a
            ' result found as plain text inside the message is rejected as a validity error.
            EnvRes = System.Text.Encoding.ASCII.GetString(res)
            eStr = System.Text.Encoding.ASCII.GetString(EncryptedData)
            If EnvRes.Length > eStr.Length Or EnvRes.Length = eStr.Length Then
                If tmpError = "" Then tmpError = "Size of result is not correct"
                If tmpError <> "" Then DecryptionError = tmpError
                GC.Collect()
                Return rres
            ElseIf InStr(eStr, EnvRes) > 0 Then
                If tmpError = "" Then tmpError = "Validity of result is not correct"
                If tmpError <> "" Then DecryptionError = tmpError
                GC.Collect()
                Return rres
            Else
                ' RecipientList is filled only on success, after both checks have passed.
                RecipientList = tmpRecipients
                If (res(0) = 124 And res(res.Length - 1) = 124) Or (res(0) = 92 And res(res.Length - 1) = 92) Then
                    ReDim Preserve STR_Data_Encoded(res.Length - 3)
                    Err.Clear()
                    Array.Copy(res, 1, STR_Data_Encoded, 0, res.Length - 2)
                    Return STR_Data_Encoded
                Else
                    Err.Clear()
                    Return res
                End If
            End If
        Else
            If tmpError = "" Then tmpError = Err.Description
            If tmpError <> "" Then DecryptionError = tmpError
            GC.Collect()
            Return rres
        End If
    End Function

    ''' <summary>
    ''' Chooses recipient certificates with AllChoosenCerts and passes them to the collection
    ''' overload. BitMask is used as the store mask, only encryption-capable and valid certificates
    ''' are considered, the optional .cer folders are included, and a selection dialog may appear
    ''' when several certificates match. A blank or missing file gives an empty array.
    ''' </summary>
    Public Function EncryptFileWithCerts(ByVal File2BeEncrypted As String, _
                                              Optional ByVal BitMask As String = "", _
                                              Optional ByVal StorePath As String = "", _
                                              Optional ByVal AlwaysStorePath As String = "", _
                                              Optional ByRef RecipientList() As String = Nothing, _
                                              Optional ByRef EncError As String = "") As Byte()
        On Error Resume Next
        Dim CertCol As X509Certificate2Collection
        Dim rRes() As Byte
        ReDim rRes(-1)
        ReDim Preserve RecipientList(-1)
        If Trim(File2BeEncrypted) <> "" Then
            If File.Exists(File2BeEncrypted) Then
                ' Arguments: signature mode off, encryption-capable only, no issuer, CN or OU
                ' filters, no hardware-token restriction, valid certificates only.
                CertCol = AllChoosenCerts(BitMask, False, True, StorePath, AlwaysStorePath, "", "", "", False, True)
                rRes = EncryptFileWithCerts(File2BeEncrypted, CertCol, RecipientList, EncError)
            End If
        End If
        Err.Clear()
        EncryptFileWithCerts = rRes
    End Function

    ''' <summary>
    ''' Encrypts a file's bytes for every certificate in CertCollection as a 3DES enveloped CMS
    ''' message of PKCS#7 data and returns its DER encoding. RecipientList receives each recipient's
    ''' subject, and Had_Private_key_While_Encrypting records whether any recipient had a private
    ''' key. Unlike EncryptWithCerts, the content is not wrapped in "|", so DecryptBytesWithCerts
    ''' returns the file unchanged unless its first and last bytes are both "|" or both "\", in
    ''' which case those bytes are stripped. Errors leave an empty array.
    ''' </summary>
    Public Function EncryptFileWithCerts(ByVal File2BeEncrypted As String, _
                                  ByVal CertCollection As X509Certificate2Collection, _
                                  Optional ByRef RecipientList() As String = Nothing, _
                                  Optional ByRef EncError As String = "") As Byte()
        On Error Resume Next
        Dim oRecipient As New CmsRecipientCollection
        Dim STR_Data_Encoded() As Byte
        ReDim STR_Data_Encoded(-1)
        Dim X509 As X509Certificate2
        Dim RecipientInfo As CmsRecipient
        Dim found_Priv_Cert As Boolean
        Dim Res() As Byte
        ReDim Res(-1)
        Dim ci As Oid
        ci = New Oid("1.2.840.113549.1.7.1")
        Dim oid As Oid
        oid = New Oid("1.2.840.113549.3.7", "3des")
        Dim algo As AlgorithmIdentifier
        algo = New AlgorithmIdentifier(oid)
        found_Priv_Cert = False
        Dim tmparray(-1) As String
        Dim tmpError As String
        tmpError = ""
        ReDim Preserve RecipientList(-1)
        ReDim Preserve tmparray(-1)
        Had_Private_key_While_Encrypting = False
        If CertCollection.Count > 0 And File.Exists(File2BeEncrypted) Then
            For Each X509 In CertCollection
                RecipientInfo = Nothing
                If Not X509 Is Nothing Then
                    ReDim Preserve tmparray(tmparray.Length)
                    tmparray(tmparray.Length - 1) = X509.Subject
                    If found_Priv_Cert = False Then
                        ' Only the first private-key certificate sets the flag; every certificate
                        ' is still added as a recipient.
                        If X509.HasPrivateKey() Then
                            found_Priv_Cert = True
                            Had_Private_key_While_Encrypting = True
                        End If
                    End If
                    ' CmsRecipient defaults to issuer-and-serial identifiers, which is what
                    ' DecryptBytesWithCerts reads back from each recipient.
                    RecipientInfo = New CmsRecipient(X509)
                    oRecipient.Add(RecipientInfo)
                End If
                RecipientInfo = Nothing
            Next
            If oRecipient.Count > 0 Then
                Dim env As New EnvelopedCms()
                Err.Clear()
                ' If ReadAllBytes yields no bytes, the file is read again through a FileStream; an
                ' empty file ends with an empty buffer and no encryption.
                STR_Data_Encoded = System.IO.File.ReadAllBytes(File2BeEncrypted)
                If STR_Data_Encoded.Length = 0 Then
                    Using stream As New IO.FileStream(File2BeEncrypted, IO.FileMode.Open, IO.FileAccess.Read)
                        Dim resultAsLong As Long
                        Err.Clear()
                        ' For an empty stream the upper bound is -1, which gives an empty array;
                        ' the read result then decides whether the buffer is kept.
                        ReDim Preserve STR_Data_Encoded(CInt(stream.Length) - 1)
                        If Err.Number = 0 Then
                            resultAsLong = stream.Read(STR_Data_Encoded, 0, STR_Data_Encoded.Length)
                            If Err.Number = 0 Then
                                If resultAsLong > 0 Then
                                    Err.Clear()
                                Else
                                    ReDim Preserve STR_Data_Encoded(-1)
                                End If
                            Else
                                ReDim Preserve STR_Data_Encoded(-1)
                            End If
                        Else
                            ReDim Preserve STR_Data_Encoded(-1)
                        End If
                    End Using
                End If
                If STR_Data_Encoded.Length > 0 Then
                    ' ci is the PKCS#7 data content type, and the AlgorithmIdentifier built from
                    ' the 3des OID selects Triple-DES content encryption.
                    Dim contentToEncrypt As New ContentInfo(ci, STR_Data_Encoded)
                    env = New EnvelopedCms(contentToEncrypt, algo)
                    env.Encrypt(oRecipient)
                    Res = env.Encode()
                    env = Nothing
                    RecipientList = tmparray
                Else
                    ' EncError is set only when it is blank and an error was recorded, so a
                    ' message the caller passed in is kept.
                    If Err.Number <> 0 Then
                        tmpError = Err.Description
                        If EncError Is Nothing Then EncError = ""
                        If Trim(EncError) = "" Then
                            If Trim(tmpError) <> "" Then
                                EncError = Trim(tmpError)
                            End If
                        End If
                    End If
                End If
            End If
            X509 = Nothing
        End If
        CertCollection = Nothing
        Err.Clear()
        EncryptFileWithCerts = Res
    End Function

    ''' <summary>
    ''' Encrypts a string for every certificate in CertCollection as a 3DES enveloped CMS message
    ''' and returns its DER encoding. The text is wrapped as "|text|" and converted to one byte per
    ''' character with Str2ByteArray; DecryptWithCerts and DecryptBytesWithCerts strip the markers
    ''' again. LastEnvelopeRecipients and LastCertCollection are cleared first and set only after
    ''' successful encoding, and errors give an empty array.
    ''' </summary>
    Public Function EncryptWithCerts(ByVal String2BeEncrypted As String, _
                                  ByVal CertCollection As X509Certificate2Collection) As Byte()
        On Error Resume Next
        Dim oRecipient As New CmsRecipientCollection
        Dim STR_Data_Encoded() As Byte
        ReDim STR_Data_Encoded(-1)
        Dim X509 As X509Certificate2
        Dim RecipientInfo As CmsRecipient
        Dim Res() As Byte
        ReDim Res(-1)
        Dim oid As Oid
        oid = New Oid("1.2.840.113549.3.7", "3des")
        Dim algo As AlgorithmIdentifier
        algo = New AlgorithmIdentifier(oid)
        LastCertCollection = Nothing
        LastEnvelopeRecipients = Nothing
        If CertCollection.Count > 0 Then
            For Each X509 In CertCollection
                RecipientInfo = Nothing
                RecipientInfo = New CmsRecipient(X509)
                oRecipient.Add(RecipientInfo)
                RecipientInfo = Nothing
            Next
            If oRecipient.Count > 0 Then
                Dim env As New EnvelopedCms()
                ' Only one marker is stripped on each side when decrypting, so a text that itself
                ' reads "|x|" comes back as "|x|".
                STR_Data_Encoded = Str2ByteArray("|" & String2BeEncrypted & "|")
                Dim contentToEncrypt As New ContentInfo(STR_Data_Encoded)
                env = New EnvelopedCms(contentToEncrypt, algo)
                env.Encrypt(oRecipient)
                Res = env.Encode()
                LastEnvelopeRecipients = oRecipient
                LastCertCollection = CertCollection
                env = Nothing
            End If
            X509 = Nothing
        End If
        CertCollection = Nothing
        Err.Clear()
        EncryptWithCerts = Res
    End Function

    ''' <summary>
    ''' Decodes bytes as ASCII, so any byte above 127 becomes "?". That is enough for CMS_Signer,
    ''' which uses the text only to find ASCII PEM markers.
    ''' </summary>
    Public Function ByteArrayToTextString(ByRef Barr() As Byte) As String
        On Error Resume Next
        Dim encoding As New System.Text.ASCIIEncoding()
        ByteArrayToTextString = encoding.GetString(Barr)
    End Function

    ''' <summary>
    ''' Converts each character to one byte through Asc, its code in the current ANSI code page; for
    ''' example "|ab|" gives 124, 97, 98, 124. A code that does not fit a byte makes CByte overflow,
    ''' and the swallowed error leaves that byte 0. An empty string gives an empty array.
    ''' </summary>
    Public Function Str2ByteArray(ByVal str As String) As Byte()
        On Error Resume Next
        Dim bytes() As Byte
        ReDim bytes(str.Length - 1)
        For i1 As Integer = 0 To str.Length - 1
            bytes(i1) = CByte(Asc(Mid(str, i1 + 1, 1)))
        Next
        Err.Clear()
        Str2ByteArray = bytes
    End Function

    ''' <summary>
    ''' Narrows a collection to certificates from a given issuer. Without an issuer name, or when no
    ''' certificate is currently time-valid (chain-validated as well when ValidOnly is True), the
    ''' input comes back unchanged. Otherwise FindByIssuerName with validOnly True runs over the
    ''' whole input, and its result is returned whenever its size differs from the input's. Example:
    ''' 5 certificates of which 2 match return those 2, none matching return an empty collection,
    ''' and all 5 matching return the original.
    ''' </summary>
    Public Function Filter_Certficates(ByVal CertCol As X509Certificate2Collection, _
                                    Optional ByVal IssuerNameOnly As String = "", _
                                    Optional ByVal ValidOnly As Boolean = True, _
                                    Optional ByVal DoNotReturnEmpty As Boolean = False) As X509Certificate2Collection
        On Error Resume Next
        Dim tmpC1 As X509Certificate2Collection
        tmpC1 = CertCol
        Dim tmpC As X509Certificate2Collection
        tmpC = CertCol
        Dim tmC2 As X509Certificate2Collection
        tmC2 = CertCol.Find(X509FindType.FindByTimeValid, Date.Now, ValidOnly)
        Filter_Certficates = tmpC
        If Not tmC2 Is Nothing Then
            If Not IssuerNameOnly Is Nothing And tmC2.Count > 0 Then
                If IssuerNameOnly <> "" Then
                    tmpC1 = tmC2
                    ' The issuer search runs over the whole input, not over the time-valid subset.
                    tmC2 = CertCol.Find(X509FindType.FindByIssuerName, IssuerNameOnly, True)
                    If DoNotReturnEmpty = True Then
                        If tmC2 Is Nothing Then tmC2 = tmpC1
                    End If
                    If tmC2.Count <> tmpC.Count Then tmpC = tmC2
                End If
            End If
        End If
        Filter_Certficates = tmpC
        Err.Clear()
        Filter_Certficates = tmpC
    End Function

    ''' <summary>
    ''' Builds the certificate list a user works with. .cer files in AlwaysStorePath are always
    ''' added after selection. Otherwise AllCerts supplies store and StorePath certificates,
    ''' optionally narrowed to hardware tokens, an issuer name, an issuer CN substring and a subject
    ''' OU substring. When more than one remains, the platform selection dialog lets the user pick
    ''' one (signature mode) or several. FilterCerts then runs on the final collection, including
    ''' the AlwaysStorePath files.
    ''' </summary>
    Public ReadOnly Property AllChoosenCerts(Optional ByVal StoreMask As String = "01", Optional ByVal IsSignatureEnabledOnly As Boolean = False, _
                                    Optional ByVal OnlyEncryptionCapable As Boolean = False, _
                                    Optional ByVal StorePath As String = "", _
                                    Optional ByVal AlwaysStorePath As String = "", _
                                    Optional ByVal IssuerNameOnly As String = "", _
                                    Optional ByVal Issuer_CN_contains As String = "", _
                                    Optional ByVal OU_contains As String = "", _
                                    Optional ByVal HardWareTokenOnly As Boolean = False, _
                                    Optional ByVal ValidOnly As Boolean = True) As X509Certificate2Collection
        Get
            On Error Resume Next
            Dim afiles(-1) As String
            If AlwaysStorePath Is Nothing Then AlwaysStorePath = ""
            AlwaysStorePath = Trim(AlwaysStorePath)
            If AlwaysStorePath <> "" Then
                If Not Directory.Exists(AlwaysStorePath) Then
                    AlwaysStorePath = ""
                Else
                    Dim dirS As DirectoryInfo
                    dirS = New DirectoryInfo(AlwaysStorePath)
                    Dim files() As FileInfo
                    ' Only files with the .cer extension directly in that folder are read.
                    files = dirS.GetFiles("*.cer")
                    If files.Length < 1 Then
                        AlwaysStorePath = ""
                    Else
                        Dim MyFile As FileInfo
                        For Each MyFile In files
                            ReDim Preserve afiles(afiles.Length)
                            afiles(afiles.Length - 1) = MyFile.FullName
                        Next
                    End If
                End If
            End If
            ' Encryption mode wins over signature mode, and a "sign" mask and signature mode imply
            ' each other.
            If OnlyEncryptionCapable = True Then IsSignatureEnabledOnly = False
            Dim certCol As New X509Certificate2Collection()
            If StoreMask = "sign" Then IsSignatureEnabledOnly = True
            If IsSignatureEnabledOnly Then StoreMask = "sign"
            ' With more than one always-include file and a mask ending in "00", the stores are
            ' skipped entirely and only the files are returned; a mask of "0" also pads to "00".
            If afiles.Length > 1 And Right("00" & StoreMask, 2) = "00" Then
            Else
                Dim ncertCol As X509Certificate2Collection
                ncertCol = AllCerts(StoreMask, IsSignatureEnabledOnly, OnlyEncryptionCapable, StorePath)
                ' The hardware-token filter runs before the issuer, CN and OU filters, and each
                ' later filter runs only while certificates remain.
                If HardWareTokenOnly = True Then ncertCol = UseHardWareTokenOnly(ncertCol)
                If IssuerNameOnly <> "" And Not IssuerNameOnly Is Nothing And ncertCol.Count > 0 Then
                    ncertCol = Filter_Certficates(ncertCol, IssuerNameOnly, ValidOnly, False)
                End If
                If Issuer_CN_contains <> "" And Not Issuer_CN_contains Is Nothing And ncertCol.Count > 0 Then
                    ncertCol = IssuerCertificatesWithStringInCN(ncertCol, Issuer_CN_contains)
                End If
                If OU_contains <> "" And Not OU_contains Is Nothing And ncertCol.Count > 0 Then
                    ncertCol = CertificatesWithStringInOU(ncertCol, OU_contains)
                End If
                ' A single remaining certificate, or none, is used without showing the dialog.
                If ncertCol.Count > 1 Then
                    If IsSignatureEnabledOnly = True Then
                        ' SingleSelection is used in signature mode, where one signer is needed;
                        ' encryption allows several recipients.
                        certCol = X509Certificate2UI.SelectFromCollection(ncertCol, "Certificate Select", _
                                   "Select a certificate from the following list to get information on that certificate", X509SelectionFlag.SingleSelection)
                    Else
                        certCol = X509Certificate2UI.SelectFromCollection(ncertCol, "Certificate Select", _
                                   "Select a certificate from the following list to get information on that certificate", X509SelectionFlag.MultiSelection)
                    End If
                Else
                    certCol = ncertCol
                End If
            End If
            If afiles.Length > 0 Then
                Dim actschertcol As X509Certificate2
                Dim certfile As String
                For Each certfile In afiles
                    If File.Exists(certfile) Then
                        actschertcol = Nothing
                        ' A file that is not a readable certificate makes the constructor raise;
                        ' the swallowed error leaves actschertcol Nothing, and the file is
                        ' skipped.
                        actschertcol = New X509Certificate2(certfile)
                        If Not actschertcol Is Nothing Then
                            ' The collection is created if the dialog returned Nothing, and
                            ' Contains stops the same certificate from being added twice.
                            If certCol Is Nothing Then certCol = New X509Certificate2Collection
                            If Not certCol.Contains(actschertcol) Then certCol.Add(actschertcol)
                        End If
                        actschertcol = Nothing
                    End If
                Next
            End If
            Err.Clear()
            FilterCerts(certCol)
            AllChoosenCerts = certCol
        End Get
    End Property

    ''' <summary>
    ''' Checks revocation only. It builds a chain with the requested revocation scope and online or
    ''' offline mode, and returns False only when some chain status reports Revoked. Untrusted,
    ''' expired or unknown-revocation statuses, a Nothing certificate or any error leave the result
    ''' True.
    ''' </summary>
    Public Function isCertificateCRL_valid(ByVal cert As X509Certificate2, _
                                    Optional ByVal DoOnline As Boolean = False, _
                                    Optional ByVal EntireChain As Boolean = False) As Boolean
        On Error Resume Next
        Dim res As Boolean = True
        Err.Clear()
        If Not cert Is Nothing Then
            If cert.SerialNumber <> "" Then
                If Err.Number = 0 Then
                    Dim x509ch As X509Chain
                    x509ch = New X509Chain
                    If EntireChain Then
                        x509ch.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain
                    Else
                        x509ch.ChainPolicy.RevocationFlag = X509RevocationFlag.EndCertificateOnly
                    End If
                    If DoOnline Then
                        x509ch.ChainPolicy.RevocationMode = X509RevocationMode.Online
                    Else
                        x509ch.ChainPolicy.RevocationMode = X509RevocationMode.Offline
                    End If
                    ' Build's Boolean result is not consulted; only the Revoked flag in
                    ' ChainStatus changes the answer.
                    x509ch.Build(cert)
                    Dim chainS As X509ChainStatus
                    For Each chainS In x509ch.ChainStatus
                        If chainS.Status = X509ChainStatusFlags.Revoked Then
                            res = False
                        End If
                    Next
                End If
            End If
        End If
        Err.Clear()
        isCertificateCRL_valid = res
    End Function

    ''' <summary>
    ''' Uppercase hex of each byte with no separators; for example {10, 255} gives "0AFF".
    ''' </summary>
    Private Function Bytes_To_HEX(ByVal bytes_Input() As Byte) As String
        On Error Resume Next
        Dim hexoutput = New System.Text.StringBuilder(bytes_Input.Length * 2)
        For Each b As Byte In bytes_Input
            hexoutput.Append(Right("00" & Hex(b), 2))
        Next
        Err.Clear()
        Bytes_To_HEX = hexoutput.ToString
    End Function

    ''' <summary>
    ''' Builds an RSA provider for the certificate's key provider type and name with the NoPrompt
    ''' flag, which asks the provider not to show UI. Certificates without a private key are
    ''' ignored, and a non-RSA private key raises on the cast, which is swallowed.
    ''' </summary>
    Private Sub DisableDialog(ByRef cert As X509Certificate2)
        On Error Resume Next
        Err.Clear()
        If Not cert Is Nothing Then
            If Err.Number = 0 Then
                If cert.HasPrivateKey Then
                    Dim rsaCsp As System.Security.Cryptography.RSACryptoServiceProvider
                    Dim cspparams As CspParameters
                    cspparams = New CspParameters()
                    rsaCsp = New RSACryptoServiceProvider
                    rsaCsp = cert.PrivateKey
                    cspparams = New CspParameters(rsaCsp.CspKeyContainerInfo.ProviderType, _
                                                    rsaCsp.CspKeyContainerInfo.ProviderName)
                    cspparams.Flags = CspProviderFlags.NoPrompt
                    rsaCsp = New RSACryptoServiceProvider(cspparams)
                End If
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Keeps certificates whose issuer has a CN value containing CN_Filter, case-insensitively. The
    ''' issuer DN is split on commas and each part trimmed; parts beginning with "cn" have their
    ''' value compared. Example: issuer "CN=Example Root CA, O=Org" matches filter "root". Nothing
    ''' or empty inputs return an empty collection, not the input.
    ''' </summary>
    Private Function IssuerCertificatesWithStringInCN(ByVal CertCol As X509Certificate2Collection, _
                                    ByVal CN_Filter As String) As X509Certificate2Collection
        On Error Resume Next
        Dim res As New X509Certificate2Collection
        If Not CertCol Is Nothing And Not CN_Filter Is Nothing Then
            If CertCol.Count > 0 And CN_Filter <> "" Then
                If Err.Number = 0 Then
                    Dim x5 As X509Certificate2
                    Dim strings As String
                    Dim arrays() As String
                    Dim current As String
                    For Each x5 In CertCol
                        Err.Clear()
                        strings = x5.Issuer
                        arrays = Split(strings, ",")
                        If Not arrays Is Nothing And arrays.Length > 0 Then
                            If Err.Number = 0 Then
                                For Each current In arrays
                                    Dim s As String
                                    current = Trim(current)
                                    If Not current Is Nothing And current <> "" Then
                                        If InStr(current, "=") > 0 Then
                                            If Left(LCase(current), 2) = "cn" Then
                                                ' Only the text between the first and second "=" is
                                                ' used, so a CN value that contains "=" is cut at
                                                ' that character.
                                                s = Split(current, "=")(1)
                                                s = Trim(s)
                                                If Not s Is Nothing And s <> "" Then
                                                    If InStr(LCase(s), LCase(CN_Filter)) > 0 Then
                                                        res.Add(x5)
                                                        ' Exit For stops after the first matching CN, so
                                                        ' each certificate is added at most once.
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Err.Clear()
        IssuerCertificatesWithStringInCN = res
    End Function

    ''' <summary>
    ''' Same approach over the subject DN for OU parts; for example, subject "CN=User, OU=Sales
    ''' Dept, O=Org" matches filter "sales". A certificate is added at most once, and empty or
    ''' Nothing input returns an empty collection.
    ''' </summary>
    Private Function CertificatesWithStringInOU(ByVal CertCol As X509Certificate2Collection, _
                                ByVal OU_Filter As String) As X509Certificate2Collection
        On Error Resume Next
        Dim res As New X509Certificate2Collection
        If Not CertCol Is Nothing And Not OU_Filter Is Nothing Then
            If CertCol.Count > 0 And OU_Filter <> "" Then
                If Err.Number = 0 Then
                    Dim x5 As X509Certificate2
                    Dim strings As String
                    Dim arrays() As String
                    Dim current As String
                    For Each x5 In CertCol
                        Err.Clear()
                        strings = x5.Subject
                        arrays = Split(strings, ",")
                        If Not arrays Is Nothing And arrays.Length > 0 Then
                            If Err.Number = 0 Then
                                For Each current In arrays
                                    Dim s As String
                                    current = Trim(current)
                                    If Not current Is Nothing And current <> "" Then
                                        If InStr(current, "=") > 0 Then
                                            If Left(LCase(current), 2) = "ou" Then
                                                s = Split(current, "=")(1)
                                                s = Trim(s)
                                                If Not s Is Nothing And s <> "" Then
                                                    If InStr(LCase(s), LCase(OU_Filter)) > 0 Then
                                                        res.Add(x5)
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Err.Clear()
        CertificatesWithStringInOU = res
    End Function

    ''' <summary>
    ''' Keeps only certificates with a private key whose RSA key container reports a hardware
    ''' device, or, failing that, which carry either of two certificate-context properties checked
    ''' with CertificateHasProperty. Certificates without a private key are always dropped, and
    ''' DisableDialog runs first for each candidate.
    ''' </summary>
    Private Function UseHardWareTokenOnly(ByVal CertCol As X509Certificate2Collection) As X509Certificate2Collection
        On Error Resume Next
        Dim res As New X509Certificate2Collection
        Err.Clear()
        If Not CertCol Is Nothing Then
            If CertCol.Count > 0 Then
                If Err.Number = 0 Then
                    Dim x5 As X509Certificate2
                    For Each x5 In CertCol
                        If x5.HasPrivateKey Then
                            DisableDialog(x5)
                            Dim rsaCsp As System.Security.Cryptography.RSACryptoServiceProvider
                            Dim cspparams As CspParameters
                            cspparams = New CspParameters()
                            rsaCsp = New RSACryptoServiceProvider
                            ' If the private key is not RSA, the cast raises and rsaCsp keeps the
                            ' freshly created software provider, whose container is not a hardware
                            ' device, so only the property checks can keep that certificate.
                            rsaCsp = x5.PrivateKey
                            cspparams = New CspParameters(rsaCsp.CspKeyContainerInfo.ProviderType, _
                                             rsaCsp.CspKeyContainerInfo.ProviderName)
                            If rsaCsp.CspKeyContainerInfo.HardwareDevice Then
                                res.Add(x5)
                            Else
                                Dim m_isEnhanced, m_isRSA As Boolean
                                m_isEnhanced = CertificateHasProperty(x5, 91)
                                m_isRSA = CertificateHasProperty(x5, 90)
                                If m_isEnhanced Or m_isRSA Then
                                    res.Add(x5)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Err.Clear()
        UseHardWareTokenOnly = res
    End Function

    ''' <summary>
    ''' Applies three optional filters in sequence, each replacing CertCol (ByRef) with a new
    ''' collection: IssuerFilter against the Authority Key Identifier hex, CertFilter against the
    ''' issuer name, and ForceTimeExpriration against the validity dates. A filter that is empty or
    ''' switched off, or an empty collection, leaves CertCol as it is.
    ''' </summary>
    Private Sub FilterCerts(ByRef CertCol As X509Certificate2Collection)
        On Error Resume Next
        If CertFilter Is Nothing Then CertFilter = ""
        ' The public IssuerFilter field itself is normalised to lowercase without spaces, so
        ' callers see the changed value afterwards.
        IssuerFilter = Replace(IssuerFilter, " ", "")
        IssuerFilter = Trim(IssuerFilter)
        IssuerFilter = LCase(IssuerFilter)
        Err.Clear()
        ' Under Resume Next a failing condition, for example with a Nothing CertCol, still enters
        ' the If block, which is why Err.Number is checked inside before anything is replaced.
        If IssuerFilter <> "" And CertCol.Count > 0 Then
            If Err.Number = 0 Then
                Dim x509CertsColl As New X509Certificate2Collection
                Dim x509cert2 As X509Certificate2
                For Each x509cert2 In CertCol
                    If Not x509cert2 Is Nothing Then
                        Dim extension As X509Extension
                        For Each extension In x509cert2.Extensions
                            ' Only the first Authority Key Identifier extension is examined, since
                            ' every branch below exits the extension loop. The hex covers the
                            ' whole raw extension including its encoding header, so the filter is
                            ' matched as a substring: filter "a1b2" matches any raw hex containing
                            ' "a1b2". Certificates without the extension are dropped.
                            If extension.Oid.FriendlyName = "Authority Key Identifier" Or extension.Oid.Value = "2.5.29.35" Then
                                Err.Clear()
                                Dim AKER() As Byte
                                AKER = extension.RawData
                                Err.Clear()
                                If AKER.Length > 2 Then
                                    If Err.Number = 0 Then
                                        Dim xAuthorityKeyIdentifier As String
                                        xAuthorityKeyIdentifier = LCase(Trim(Replace(Bytes_To_HEX(AKER), " ", "")))
                                        If xAuthorityKeyIdentifier Is Nothing Then xAuthorityKeyIdentifier = ""
                                        If xAuthorityKeyIdentifier <> "" Then
                                            If InStr(xAuthorityKeyIdentifier, IssuerFilter) > 0 Then
                                                x509CertsColl.Add(x509cert2)
                                                Exit For
                                            Else
                                                Exit For
                                            End If
                                        Else
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                ' Replaces the caller's collection, so certificates removed here are no longer
                ' seen by the later filters.
                CertCol = x509CertsColl
            End If
        End If
        Err.Clear()
        If CertFilter <> "" And CertCol.Count > 0 Then
            If Err.Number = 0 Then
                Dim x509CertsColl As New X509Certificate2Collection
                Dim x509cert2 As X509Certificate2
                For Each x509cert2 In CertCol
                    If Not x509cert2 Is Nothing Then
                        Dim IssuerName As String
                        IssuerName = ""
                        IssuerName = LCase(Trim(x509cert2.IssuerName.Name))
                        ' Example: issuer "CN=Test CA, O=Org" and CertFilter "test ca" match once
                        ' both lose their spaces, since "cn=testca,o=org" contains "testca".
                        If InStr(Replace(IssuerName, " ", ""), LCase(Replace(CertFilter, " ", ""))) > 0 Then
                            x509CertsColl.Add(x509cert2)
                        End If
                    End If
                Next
                CertCol = x509CertsColl
            End If
        End If
        Err.Clear()
        If ForceTimeExpriration = True And CertCol.Count > 0 Then
            If Err.Number = 0 Then
                Dim x509CertsColl As New X509Certificate2Collection
                Dim x509cert2 As X509Certificate2
                For Each x509cert2 In CertCol
                    If Not x509cert2 Is Nothing Then
                        Dim until24 As Long
                        Dim from As Long
                        Dim vDate As Date
                        Dim dDate As Date
                        vDate = Today
                        dDate = Today
                        vDate = x509cert2.NotAfter
                        dDate = x509cert2.NotBefore
                        ' DateDiff counts calendar-day boundaries. Example with today the 10th: an
                        ' end date on the 12th gives 1 and is kept, while the 11th gives 0 and is
                        ' dropped; a start date of today gives 1 and is kept, while tomorrow gives
                        ' 0 and is dropped.
                        until24 = DateDiff(DateInterval.Day, Today, vDate) - 1
                        from = DateDiff(DateInterval.Day, dDate, Today) + 1
                        If from > 0 And until24 > 0 Then
                            x509CertsColl.Add(x509cert2)
                        End If
                    End If
                Next
                CertCol = x509CertsColl
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects candidate certificates. .cer files from StorePath come first, then time-valid
    ''' certificates from the current user's My store when the mask's first character is "1", and
    ''' from AddressBook when the second is "1". Encryption mode keeps certificates
    ''' CertisEncryptionEnabled accepts. Signature mode ("sign" or IsSignatureEnabledOnly) keeps
    ''' private-key certificates CertisSignatureEnabled accepts and forces the mask to "10". Folder
    ''' certificates bypass these key-usage checks. Duplicates are skipped, and FilterCerts runs on
    ''' the result.
    ''' </summary>
    Public ReadOnly Property AllCerts(Optional ByVal StoreMask As String = "01", _
                                     Optional ByVal IsSignatureEnabledOnly As Boolean = False, _
                                     Optional ByVal OnlyEncryptionCapable As Boolean = False, _
                                     Optional ByVal StorePath As String = "") As X509Certificate2Collection
        Get
            On Error Resume Next
            Dim certCOLL As New X509Certificate2Collection()
            Dim cnt As Integer = 0
            Dim x509 As X509Certificate2
            Dim CertList(-1) As String
            ReDim Preserve CertList(-1)
            If OnlyEncryptionCapable = True Then IsSignatureEnabledOnly = False
            If StoreMask = "sign" Then
                IsSignatureEnabledOnly = True
                OnlyEncryptionCapable = False
                StoreMask = "10"
            End If

            If StorePath Is Nothing Then StorePath = ""
            StorePath = Trim(StorePath)
            If StorePath <> "" Then
                If Not Directory.Exists(StorePath) Then
                    StorePath = ""
                Else
                    Dim dirS As DirectoryInfo
                    dirS = New DirectoryInfo(StorePath)
                    Dim files() As FileInfo
                    files = dirS.GetFiles("*.cer")
                    If files.Length < 1 Then
                        StorePath = ""
                    Else
                        Dim MyFile As FileInfo
                        For Each MyFile In files
                            ReDim Preserve CertList(CertList.Length)
                            CertList(CertList.Length - 1) = MyFile.FullName
                        Next
                    End If
                End If
            End If
            If CertList.Length > 0 Then
                Dim actschertcol As X509Certificate2
                Dim certfile As String
                For Each certfile In CertList
                    If File.Exists(certfile) Then
                        actschertcol = Nothing
                        actschertcol = New X509Certificate2(certfile)
                        If Not actschertcol Is Nothing Then
                            ' Contains compares certificates by issuer and serial number, so a
                            ' certificate found both in the folder and in a store is added once.
                            If certCOLL.Contains(actschertcol) = False Then
                                certCOLL.Add(actschertcol)
                            End If
                        End If
                        actschertcol = Nothing
                    End If
                Next
                FilterCerts(certCOLL)
            End If
            ' "1" becomes "01". Without folder certificates, a numeric zero such as "00" also
            ' becomes "01", so the AddressBook is searched by default. The mask is then
            ' left-padded to two characters.
            If StoreMask = "1" Then StoreMask = "01"
            If CertList.Length < 1 Then
                If Trim(CStr(CLng(StoreMask))) = 0 Then
                    StoreMask = "01"
                End If
            End If
            StoreMask = Right("00" & StoreMask, 2)
            If IsSignatureEnabledOnly Then
                StoreMask = "10"
                OnlyEncryptionCapable = False
            End If
            If Left(StoreMask, 1) = "1" Then
                Dim pvtstore As X509Store
                pvtstore = New X509Store("My", StoreLocation.CurrentUser)
                pvtstore.Open(OpenFlags.OpenExistingOnly)
                Dim certs As X509Certificate2Collection = pvtstore.Certificates
                Dim oRecipientCertCollection As X509Certificate2Collection
                ' validOnly False here, so only the validity period is checked, not the chain.
                oRecipientCertCollection = certs.Find(X509FindType.FindByTimeValid, Date.Now, False)
                If oRecipientCertCollection.Count > 0 Then
                    For Each x509 In oRecipientCertCollection
                        If IsSignatureEnabledOnly = False Then
                            If CertisEncryptionEnabled(x509) Then
                                If Not certCOLL.Contains(x509) Then certCOLL.Add(x509)
                            End If
                        Else
                            ' Signature mode also requires a private key, because only a
                            ' certificate with its key can produce a signature.
                            If x509.HasPrivateKey Then
                                If CertisSignatureEnabled(x509) Then
                                    If Not certCOLL.Contains(x509) Then certCOLL.Add(x509)
                                End If
                            End If
                        End If
                    Next
                End If
                pvtstore.Close()
            End If
            If Right(StoreMask, 1) = "1" Then
                Dim addStore As X509Store
                addStore = New X509Store("AddressBook", StoreLocation.CurrentUser)
                addStore.Open(OpenFlags.OpenExistingOnly)
                Dim cert2s As X509Certificate2Collection = addStore.Certificates
                Dim oRecipientCertCollection2 As X509Certificate2Collection
                oRecipientCertCollection2 = cert2s.Find(X509FindType.FindByTimeValid, Date.Now, False)
                If oRecipientCertCollection2.Count > 0 Then
                    For Each x509 In oRecipientCertCollection2
                        If IsSignatureEnabledOnly = False Then
                            If CertisEncryptionEnabled(x509) Then
                                If Not certCOLL.Contains(x509) Then certCOLL.Add(x509)
                            End If
                        Else
                            If x509.HasPrivateKey Then
                                If CertisSignatureEnabled(x509) Then
                                    If Not certCOLL.Contains(x509) Then certCOLL.Add(x509)
                                End If
                            End If
                        End If
                    Next
                End If
                addStore.Close()
            End If
            FilterCerts(certCOLL)

            AllCerts = certCOLL
        End Get
    End Property

    ''' <summary>
    ''' Exports the DER encoding of a certificate found by serial number, or else by thumbprint, in
    ''' the current user's and then the machine's My store. Each lookup is chain-validated and used
    ''' only when it yields exactly one certificate, so a serial with two matches in CurrentUser and
    ''' one in LocalMachine uses the machine copy. Returns an empty array when no unique certificate
    ''' is found.
    ''' </summary>
    Public ReadOnly Property CertBA(ByVal SerialNumber As String, ByVal finger As String) As Byte()
        Get
            On Error Resume Next
            Dim STR_Data_Encoded() As Byte
            ReDim STR_Data_Encoded(-1)
            Dim cc As New X509Certificate2Collection
            Dim pvtstore2 As X509Store
            Dim pvtstore As X509Store
            Dim AddrFoundPVTNumbers As New X509Certificate2Collection
            Dim AddrFoundPVTFinger As New X509Certificate2Collection
            pvtstore = New X509Store("My", StoreLocation.CurrentUser)
            pvtstore2 = New X509Store("My", StoreLocation.LocalMachine)
            pvtstore.Open(OpenFlags.OpenExistingOnly)
            pvtstore2.Open(OpenFlags.OpenExistingOnly)
            Dim cols As X509Certificate2Collection = pvtstore.Certificates
            Dim cols2 As X509Certificate2Collection = pvtstore2.Certificates
            If Replace(Trim(SerialNumber), " ", "") <> "" Then
                ' validOnly True, so an expired or untrusted certificate is not found by this
                ' lookup.
                AddrFoundPVTFinger = cols.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)
                AddrFoundPVTNumbers = cols2.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)
                If AddrFoundPVTFinger.Count = 1 Then
                    cc = AddrFoundPVTFinger
                ElseIf AddrFoundPVTNumbers.Count = 1 Then
                    cc = AddrFoundPVTNumbers
                End If
            End If
            If Replace(Trim(finger), " ", "") <> "" And cc.Count < 1 Then
                AddrFoundPVTFinger = cols.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)
                AddrFoundPVTNumbers = cols2.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)
                If AddrFoundPVTFinger.Count = 1 Then
                    cc = AddrFoundPVTFinger
                ElseIf AddrFoundPVTNumbers.Count = 1 Then
                    cc = AddrFoundPVTNumbers
                End If
            End If
            If cc.Count = 1 Then
                Dim actschertcol As X509Certificate2
                actschertcol = cc.Item(0)
                ' X509ContentType.Cert exports only the public certificate, never the private key.
                STR_Data_Encoded = actschertcol.Export(X509ContentType.Cert)
            End If
            pvtstore.Close()
            pvtstore2.Close()
            Err.Clear()
            CertBA = STR_Data_Encoded
        End Get
    End Property

    ''' <summary>
    ''' Returns the certificate for a serial number or thumbprint from the current user's and the
    ''' machine's My stores. Inputs are cleaned as in CertificateWithPrivateKey. Find runs
    ''' chain-validated first and then without validation, accepting only a single match in one
    ''' store. Without such a match the stores are scanned in order (user serial, machine serial,
    ''' user thumbprint, machine thumbprint) with a case-insensitive comparison, taking the first
    ''' hit even among duplicates. Returns Nothing when nothing matches.
    ''' </summary>
    Public ReadOnly Property CertObj(ByVal SerialNumber As String, ByVal finger As String) As X509Certificate2
        Get
            On Error Resume Next
            Dim cc As New X509Certificate2Collection
            Dim tmpcert2 As X509Certificate2 = Nothing
            Dim pvtstore2 As X509Store
            Dim pvtstore As X509Store
            Dim StrData As Byte()
            Dim StrData2 As Byte()
            Dim AddrFoundPVTNumbers As New X509Certificate2Collection
            Dim AddrFoundPVTFinger As New X509Certificate2Collection
            pvtstore = New X509Store("My", StoreLocation.CurrentUser)
            pvtstore2 = New X509Store("My", StoreLocation.LocalMachine)
            ' MaxAllowed opens each store with the highest access the caller has, rather than
            ' read-only.
            pvtstore.Open(OpenFlags.MaxAllowed Or OpenFlags.OpenExistingOnly)
            pvtstore2.Open(OpenFlags.MaxAllowed Or OpenFlags.OpenExistingOnly)
            Dim cols As X509Certificate2Collection = pvtstore.Certificates
            Dim cols2 As X509Certificate2Collection = pvtstore2.Certificates
            SerialNumber = Replace(SerialNumber, " ", "")
            SerialNumber = Replace(SerialNumber, vbLf, "")
            SerialNumber = Replace(SerialNumber, vbCr, "")
            SerialNumber = Replace(SerialNumber, vbNullChar, "")
            SerialNumber = Replace(SerialNumber, ChrW(34), "")
            SerialNumber = System.Text.RegularExpressions.Regex.Replace(SerialNumber, "[^\u0000-\u007F]", String.Empty)
            StrData = Text.Encoding.Unicode.GetBytes(SerialNumber)
            If StrData(1) <> 0 And StrData(3) = 0 Then
                SerialNumber = Right(SerialNumber, Len(SerialNumber) - 1)
                StrData = Text.Encoding.Unicode.GetBytes(SerialNumber)
            End If

            finger = Replace(finger, " ", "")
            finger = Replace(finger, vbLf, "")
            finger = Replace(finger, vbCr, "")
            finger = Replace(finger, vbNullChar, "")
            finger = Replace(finger, ChrW(34), "")
            finger = System.Text.RegularExpressions.Regex.Replace(finger, "[^\u0000-\u007F]", String.Empty)
            StrData2 = Text.Encoding.Unicode.GetBytes(finger)
            If StrData2(1) <> 0 And StrData2(3) = 0 Then
                finger = Right(finger, Len(finger) - 1)
                StrData2 = Text.Encoding.Unicode.GetBytes(finger)
            End If
            If Replace(Trim(SerialNumber), " ", "") <> "" Then
                AddrFoundPVTFinger = cols.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)
                If AddrFoundPVTFinger.Count < 1 Then
                    ' When no chain-valid certificate matches, the search is repeated without
                    ' validation, so expired or untrusted certificates can still be found.
                    AddrFoundPVTFinger = cols.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), False)
                End If
                AddrFoundPVTNumbers = cols2.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)
                If AddrFoundPVTNumbers.Count < 1 Then
                    AddrFoundPVTNumbers = cols2.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), False)
                End If

                If AddrFoundPVTFinger.Count = 1 Then
                    cc = AddrFoundPVTFinger
                ElseIf AddrFoundPVTNumbers.Count = 1 Then
                    cc = AddrFoundPVTNumbers
                End If
            End If
            If Replace(Trim(finger), " ", "") <> "" And cc.Count < 1 Then
                AddrFoundPVTFinger = cols.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)
                AddrFoundPVTNumbers = cols2.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)
                If AddrFoundPVTFinger.Count = 1 Then
                    cc = AddrFoundPVTFinger
                ElseIf AddrFoundPVTNumbers.Count = 1 Then
                    cc = AddrFoundPVTNumbers
                End If
            End If
            Dim actschertcol As X509Certificate2
            ' The manual scans also cover stores where Find returned several matches, because cc
            ' is only ever taken from a collection of exactly one.
            If cc.Count < 1 Then
                tmpcert2 = Nothing
                Dim serial As String
                Dim tmpserial As String
                For Each actschertcol In pvtstore.Certificates
                    ' Serials are compared in uppercase without spaces, so "0a 1b" matches "0A1B".
                    tmpserial = Trim(UCase(Replace(actschertcol.SerialNumber, " ", "")))
                    serial = Trim(UCase(Replace(SerialNumber, " ", "")))
                    If tmpserial = serial Then
                        tmpcert2 = actschertcol
                        Exit For
                    End If
                Next
                If tmpcert2 Is Nothing Then
                    For Each actschertcol In pvtstore2.Certificates
                        tmpserial = Trim(UCase(Replace(actschertcol.SerialNumber, " ", "")))
                        serial = Trim(UCase(Replace(SerialNumber, " ", "")))
                        If tmpserial = serial Then
                            tmpcert2 = actschertcol
                            Exit For
                        End If
                    Next
                End If

                If tmpcert2 Is Nothing Then
                    For Each actschertcol In pvtstore.Certificates
                        tmpserial = Trim(UCase(Replace(actschertcol.Thumbprint, " ", "")))
                        serial = Trim(UCase(Replace(finger, " ", "")))
                        If tmpserial = serial Then
                            tmpcert2 = actschertcol
                            Exit For
                        End If
                    Next
                End If
                If tmpcert2 Is Nothing Then
                    For Each actschertcol In pvtstore2.Certificates
                        tmpserial = Trim(UCase(Replace(actschertcol.Thumbprint, " ", "")))
                        serial = Trim(UCase(Replace(finger, " ", "")))
                        If tmpserial = serial Then
                            tmpcert2 = actschertcol
                            Exit For
                        End If
                    Next
                End If
            ElseIf cc.Count = 1 Then
                tmpcert2 = cc.Item(0)
            End If
            pvtstore.Close()
            pvtstore2.Close()
            Err.Clear()
            CertObj = tmpcert2
        End Get
    End Property

    ''' <summary>
    ''' Decides whether a certificate may sign, using the low 8 bits of its key-usage flags written
    ''' as an 8-digit binary string. It returns True when NonRepudiation, CrlSign, KeyCertSign,
    ''' KeyAgreement or DigitalSignature is set, when no bits are set, or when there is no key-usage
    ''' extension. Example: KeyEncipherment with DataEncipherment (48, "00110000") returns False.
    ''' </summary>
    Private Function CertisSignatureEnabled(ByVal x509 As X509Certificate2) As Boolean
        On Error Resume Next
        Dim certext As X509ExtensionCollection
        Dim S As String
        Dim ext As X509Extension
        certext = x509.Extensions
        S = ""
        Dim ext1 As X509KeyUsageExtension
        Dim flags As X509KeyUsageFlags
        Dim UsageOID As String
        Dim binstr As String
        Dim found_KEYUSAGE As Boolean
        UsageOID = ""
        binstr = ""
        found_KEYUSAGE = False
        CertisSignatureEnabled = False
        Err.Clear()
        For Each ext In certext
            S = Trim(LCase(ext.Oid.FriendlyName))
            UsageOID = ext.Oid.Value
            ' Matched by friendly name or by the key-usage OID, so the check still works if the
            ' friendly name differs.
            If S = "key usage" Or UsageOID = "2.5.29.15" Then
                found_KEYUSAGE = True
                ext1 = ext
                flags = ext1.KeyUsages
                Dim str As String = Convert.ToString(CInt(flags), 2)
                ' Right(..., 8) keeps only the low 8 bits, so DecipherOnly (32768) is ignored.
                ' Left(Right(binstr, n), 1) reads bit n-1; for example, n = 7 reads bit 6,
                ' NonRepudiation (64).
                binstr = Right("000000000000" & str, 8)
                ' DigitalSignature alone ends the loop. Other results keep scanning, and nothing
                ' sets the result back to False.
                If binstr = "10000000" Then
                    CertisSignatureEnabled = True
                    Exit For
                ElseIf Left(Right(binstr, 7), 1) = "1" Then
                    CertisSignatureEnabled = True
                ElseIf Replace(Replace(binstr, "0", ""), " ", "") = "" Then
                    CertisSignatureEnabled = True
                ElseIf Left(Right(binstr, 2), 1) = "1" Then
                    CertisSignatureEnabled = True
                ElseIf Left(Right(binstr, 3), 1) = "1" Then
                    CertisSignatureEnabled = True
                ElseIf Left(Right(binstr, 4), 1) = "1" Then
                    CertisSignatureEnabled = True
                ElseIf Left(Right(binstr, 8), 1) = "1" Then
                    CertisSignatureEnabled = True
                End If
            End If
        Next ext
        If found_KEYUSAGE = False Then CertisSignatureEnabled = True
        Err.Clear()
    End Function

    ''' <summary>
    ''' Decides whether a certificate may be an encryption recipient, using the same 8-digit
    ''' key-usage string. It starts True. DigitalSignature alone gives False; NonRepudiation gives
    ''' False unless DataEncipherment, KeyAgreement or KeyEncipherment is also set. Other
    ''' combinations and a missing key-usage extension leave True. Examples: 192 ("11000000")
    ''' returns False, while 224 ("11100000") returns True because bit 5 is KeyEncipherment.
    ''' </summary>
    Private Function CertisEncryptionEnabled(ByVal x509 As X509Certificate2) As Boolean
        On Error Resume Next
        Dim certext As X509ExtensionCollection
        Dim S As String
        Dim ext As X509Extension
        certext = x509.Extensions
        S = ""
        Dim ext1 As X509KeyUsageExtension
        Dim flags As X509KeyUsageFlags
        Dim UsageOID As String
        Dim binstr As String
        Dim found_KEYUSAGE As Boolean
        UsageOID = ""
        binstr = ""
        found_KEYUSAGE = False
        CertisEncryptionEnabled = True
        Err.Clear()
        For Each ext In certext
            S = Trim(LCase(ext.Oid.FriendlyName))
            UsageOID = ext.Oid.Value
            If S = "key usage" Or UsageOID = "2.5.29.15" Then
                found_KEYUSAGE = True
                ext1 = ext
                flags = ext1.KeyUsages
                Dim str As String = Convert.ToString(CInt(flags), 2)
                binstr = Right("000000000000" & str, 8)
                ' DigitalSignature alone marks a signing-only certificate and ends the loop with
                ' False.
                If binstr = "10000000" Then
                    CertisEncryptionEnabled = False
                    Exit For
                Else
                    If Left(Right(binstr, 7), 1) = "1" Then
                        CertisEncryptionEnabled = False
                    End If
                    If Replace(Replace(binstr, "0", ""), " ", "") = "" Then
                        CertisEncryptionEnabled = True
                    ElseIf Left(Right(binstr, 5), 1) = "1" Then
                        CertisEncryptionEnabled = True
                    ElseIf Left(Right(binstr, 4), 1) = "1" Then
                        CertisEncryptionEnabled = True
                    ElseIf Left(Right(binstr, 6), 1) = "1" Then
                        CertisEncryptionEnabled = True
                    End If
                End If
            End If
        Next ext
        If found_KEYUSAGE = False Then CertisEncryptionEnabled = True
        Err.Clear()
    End Function

    ' Returns a uniformly chosen value in [minValue, maxValue) from a cryptographic generator.
    Private Function NextSecureRandom(ByVal rng As RandomNumberGenerator, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        ' Draws four random bytes as an unsigned 32-bit number and maps it into the range with
        ' Mod. The range is computed in Long, so spans such as -5 to 5 (range 10) cannot overflow,
        ' and an empty range returns minValue. Example: a draw of 10 with minValue 0 and maxValue
        ' 3 gives 10 Mod 3 = 1.
        If maxValue <= minValue Then Return minValue
        Dim randomBytes(3) As Byte
        rng.GetBytes(randomBytes)
        Dim range As UInteger = CUInt(CLng(maxValue) - minValue)
        Return CInt(minValue + CLng(BitConverter.ToUInt32(randomBytes, 0) Mod range))
    End Function

    ' Generates a random password.
    ' Four possible character sets.
    Public Function Generate(ByVal PassLength As Integer) As String
        ' Produces a password of PassLength characters, at least 8, cycling through the four
        ' character groups so that each run of four characters takes one from every group. Within
        ' a group no character repeats until all of that group has been used. Used groups and
        ' characters are swapped to the end of their live range, so the entries still available
        ' stay in front.
        On Error Resume Next
        ' Make sure that input parameters are valid.
        Dim minLength As Integer = 8
        Dim maxLength As Integer = 8
        ' Shorter or negative lengths are raised to 8, so Generate(5) returns 8 characters.
        ' Because minLength and maxLength both equal PassLength, the length is fixed.
        If PassLength < 8 Then PassLength = 8
        minLength = PassLength
        maxLength = PassLength
        If minLength <= 0 Or maxLength <= 0 Or minLength > maxLength Then
            Generate = Nothing
        End If

        ' Create a local array containing supported password characters
        ' grouped by types. You can remove character groups from this
        ' array, but doing so will weaken the password strength.
        Dim charGroups As Char()() = New Char(3)() {PASSWORD_CHARS_LCASE.ToCharArray(), PASSWORD_CHARS_UCASE.ToCharArray(), PASSWORD_CHARS_NUMERIC.ToCharArray(), PASSWORD_CHARS_SPECIAL.ToCharArray()}

        ' Use this array to track the number of unused characters in each
        ' character group.
        Dim charsLeftInGroup As Integer() = New Integer(charGroups.Length - 1) {}

        ' Initially, all characters in each group are not used.
        For i As Integer = 0 To charsLeftInGroup.Length - 1
            charsLeftInGroup(i) = charGroups(i).Length
        Next i

        ' Use this array to track (iterate through) unused character groups.
        Dim leftGroupsOrder As Integer() = New Integer(charGroups.Length - 1) {}

        ' Initially, all character groups are not used.
        For i As Integer = 0 To leftGroupsOrder.Length - 1
            leftGroupsOrder(i) = i
        Next i

        ' All random choices come from a cryptographic random number generator.
        Dim rng As New RNGCryptoServiceProvider()

        ' This array will hold password characters.
        Dim _password As Char() = Nothing

        ' Allocate appropriate memory for the password.
        If minLength < maxLength Then
            _password = New Char(NextSecureRandom(rng, minLength - 1, maxLength)) {}
        Else
            _password = New Char(minLength - 1) {}
        End If

        ' Index of the next character to be added to password.
        Dim nextCharIdx As Integer

        ' Index of the next character group to be processed.
        Dim nextGroupIdx As Integer

        ' Index which will be used to track not processed character groups.
        Dim nextLeftGroupsOrderIdx As Integer

        ' Index of the last non-processed character in a group.
        Dim lastCharIdx As Integer

        ' Index of the last non-processed group.
        Dim lastLeftGroupsOrderIdx As Integer = leftGroupsOrder.Length - 1

        ' Generate password characters one at a time.
        Dim i2 As Integer = 0
        Do While i2 < _password.Length
            ' If only one character group remained unprocessed, process it;
            ' otherwise, pick a random character group from the unprocessed
            ' group list. To allow a special character to appear in the
            ' first position, increment the second parameter of the Next
            ' function call by one, i.e. lastLeftGroupsOrderIdx + 1.
            If lastLeftGroupsOrderIdx = 0 Then
                nextLeftGroupsOrderIdx = 0
            Else
                ' The upper bound is exclusive, so while more than one group remains, the group at
                ' slot lastLeftGroupsOrderIdx cannot be picked; in the initial order, that slot
                ' holds the special-character group.
                nextLeftGroupsOrderIdx = NextSecureRandom(rng, 0, lastLeftGroupsOrderIdx)
            End If

            ' Get the actual index of the character group, from which we will
            ' pick the next character.
            nextGroupIdx = leftGroupsOrder(nextLeftGroupsOrderIdx)

            ' Get the index of the last unprocessed characters in this group.
            lastCharIdx = charsLeftInGroup(nextGroupIdx) - 1

            ' If only one unprocessed character is left, pick it; otherwise,
            ' get a random character from the unused character list.
            If lastCharIdx = 0 Then
                nextCharIdx = 0
            Else
                ' The bound here is lastCharIdx + 1, so any still-unused character, including the
                ' one at the last slot, can be chosen.
                nextCharIdx = NextSecureRandom(rng, 0, lastCharIdx + 1)
            End If

            ' Add this character to the password.
            _password(i2) = charGroups(nextGroupIdx)(nextCharIdx)

            ' If we processed the last character in this group, start over.
            If lastCharIdx = 0 Then
                ' Once a group's last unused character is taken, its count is reset to the full
                ' length; the array has been permuted but still holds the same characters.
                charsLeftInGroup(nextGroupIdx) = charGroups(nextGroupIdx).Length
                ' There are more unprocessed characters left.
            Else
                ' Swap processed character with the last unprocessed character
                ' so that we don't pick it until we process all characters in
                ' this group.
                If lastCharIdx <> nextCharIdx Then
                    Dim temp As Char = charGroups(nextGroupIdx)(lastCharIdx)
                    charGroups(nextGroupIdx)(lastCharIdx) = charGroups(nextGroupIdx)(nextCharIdx)
                    charGroups(nextGroupIdx)(nextCharIdx) = temp
                End If
                ' Decrement the number of unprocessed characters in
                ' this group.
                charsLeftInGroup(nextGroupIdx) -= 1
            End If

            ' If we processed the last group, start all over.
            If lastLeftGroupsOrderIdx = 0 Then
                lastLeftGroupsOrderIdx = leftGroupsOrder.Length - 1
                ' There are more unprocessed groups left.
            Else
                ' Swap processed group with the last unprocessed group
                ' so that we don't pick it until we process all groups.
                If lastLeftGroupsOrderIdx <> nextLeftGroupsOrderIdx Then
                    ' Example: order {0,1,2,3} with last index 3 and pick index 1 swaps to
                    ' {0,3,2,1} and lowers the last index to 2, so group 1 waits until the run
                    ' restarts.
                    Dim temp As Integer = leftGroupsOrder(lastLeftGroupsOrderIdx)
                    leftGroupsOrder(lastLeftGroupsOrderIdx) = leftGroupsOrder(nextLeftGroupsOrderIdx)
                    leftGroupsOrder(nextLeftGroupsOrderIdx) = temp
                End If
                ' Decrement the number of unprocessed groups.
                lastLeftGroupsOrderIdx -= 1
            End If
            i2 += 1
        Loop

        ' Convert password characters into a string and return the result.
        Generate = New [String](_password)
    End Function

    ''' <summary>
    ''' Verifies a CMS signed message and returns its first signer, with the signed content in
    ''' OrgData. Data may be DER or PEM-style text containing "BEGIN PKCS7"; in that case the armour
    ''' lines and line breaks are removed and the rest is Base64-decoded. CheckSignature(True)
    ''' checks the signature values only, without validating the signer's certificate chain. Any
    ''' exception, including a bad signature, returns Nothing with an empty OrgData.
    ''' </summary>
    Public Function CMS_Signer(ByVal Data() As Byte, ByRef OrgData() As Byte) As SignerInfo
        Dim signedCms As New SignedCms
        Dim signature1 As SignerInfo = Nothing
        Dim signature2 As SignerInfo = Nothing
        Dim res() As Byte
        Dim cms_str As String
        Dim B64Data() As Byte
        ReDim res(-1)
        cms_str = ""
        Dim n1 As Long
        ReDim B64Data(-1)
        n1 = 0
        OrgData = res
        CMS_Signer = signature1
        Try
            cms_str = ByteArrayToTextString(Data)
            ' The PEM path is taken only when the text contains "BEGIN PKCS7" in any letter case;
            ' otherwise Data is decoded as DER.
            If InStr(LCase(cms_str), LCase("BEGIN PKCS7")) > 0 Then
                n1 = 1
                ' Trims up to 100 CR or LF characters from either end, one per iteration, before
                ' the armour lines are removed.
                Do
                    If Left(cms_str, 1) = vbLf Or Left(cms_str, 1) = vbCr Then
                        cms_str = Right(cms_str, Len(cms_str) - 1)
                    ElseIf Right(cms_str, 1) = vbLf Or Right(cms_str, 1) = vbCr Then
                        cms_str = Left(cms_str, Len(cms_str) - 1)
                    Else
                        Exit Do
                    End If
                    n1 = n1 + 1
                Loop Until n1 > 100
                ' Armour lines are removed together with a CR, LF or CRLF line break, whether the
                ' break follows or precedes the marker.
                cms_str = Replace(cms_str, "-----BEGIN PKCS7-----" & vbCrLf, "")
                cms_str = Replace(cms_str, "-----BEGIN PKCS7-----" & vbCr, "")
                cms_str = Replace(cms_str, "-----BEGIN PKCS7-----" & vbLf, "")
                cms_str = Replace(cms_str, "-----BEGIN PKCS7-----" & vbLf, "")
                cms_str = Replace(cms_str, "-----BEGIN PKCS7-----" & vbCr, "")
                cms_str = Replace(cms_str, vbCrLf & "-----BEGIN PKCS7-----", "")
                cms_str = Replace(cms_str, vbCr & "-----BEGIN PKCS7-----", "")
                cms_str = Replace(cms_str, vbLf & "-----BEGIN PKCS7-----", "")
                cms_str = Replace(cms_str, vbLf & "-----BEGIN PKCS7-----", "")
                cms_str = Replace(cms_str, vbCr & "-----BEGIN PKCS7-----", "")

                cms_str = Replace(cms_str, "-----END PKCS7-----" & vbCrLf, "")
                cms_str = Replace(cms_str, "-----END PKCS7-----" & vbCr, "")
                cms_str = Replace(cms_str, "-----END PKCS7-----" & vbLf, "")
                cms_str = Replace(cms_str, "-----END PKCS7-----" & vbLf, "")
                cms_str = Replace(cms_str, "-----END PKCS7-----" & vbCr, "")
                cms_str = Replace(cms_str, vbCrLf & "-----END PKCS7-----", "")
                cms_str = Replace(cms_str, vbCr & "-----END PKCS7-----", "")
                cms_str = Replace(cms_str, vbLf & "-----END PKCS7-----", "")
                cms_str = Replace(cms_str, vbLf & "-----END PKCS7-----", "")
                cms_str = Replace(cms_str, vbCr & "-----END PKCS7-----", "")

                n1 = 1
                Do
                    If Left(cms_str, 1) = vbLf Or Left(cms_str, 1) = vbCr Then
                        cms_str = Right(cms_str, Len(cms_str) - 1)
                    ElseIf Right(cms_str, 1) = vbLf Or Right(cms_str, 1) = vbCr Then
                        cms_str = Left(cms_str, Len(cms_str) - 1)
                    Else
                        Exit Do
                    End If
                    n1 = n1 + 1
                Loop Until n1 > 100
                cms_str = Replace(cms_str, vbLf, "")
                cms_str = Replace(cms_str, vbCr, "")
                B64Data = Convert.FromBase64String(cms_str)
                ' Decoded data of 10 bytes or fewer is ignored, and the original bytes are decoded
                ' as CMS instead.
                If B64Data.Length > 10 Then Data = B64Data
            End If
            signedCms.Decode(Data)
            signedCms.CheckSignature(True)

            ' Only the first SignerInfo is returned. OrgData is set inside the loop, so a message
            ' without signers leaves it empty.
            For Each signature2 In signedCms.SignerInfos
                OrgData = signedCms.ContentInfo.Content
                CMS_Signer = signature2
                Exit For
            Next signature2
        Catch ex As Exception
            OrgData = res
            CMS_Signer = signature1
        End Try
    End Function

    ''' <summary>
    ''' Signs text or a file and can return PEM-style output. A DataSTR longer than 300 characters
    ''' is always signed as text. A shorter one naming an existing file has the file's bytes signed,
    ''' with FileName and Comment defaulting to that path; otherwise the text itself is signed via
    ''' Str2ByteArray. With ExportAsUU, the DER result is Base64-encoded, framed by BEGIN/END PKCS7
    ''' lines, and returned as ASCII bytes.
    ''' </summary>
    Public ReadOnly Property CMS_Signature(ByVal DataSTR As String, _
                                           Optional ByVal SignerCertificateCollection As X509Certificate2Collection = Nothing, _
                                           Optional ByVal HashType As Integer = 1, _
                                           Optional ByVal Detached As Boolean = False, _
                                           Optional ByVal FileName As String = "", _
                                           Optional ByVal Comment As String = "", _
                                           Optional ByVal ExportAsUU As Boolean = False) As Byte()
        Get
            On Error Resume Next
            Dim res() As Byte
            ReDim res(-1)
            Dim res_str As String
            res_str = ""
            Dim res_uu() As Byte
            ReDim res_uu(-1)
            Dim uu_str As String
            uu_str = ""
            CMS_Signature = res
            ' Example: a 40-character path to an existing file signs that file, while a
            ' 301-character string is signed as text even if it names a file.
            If Len(DataSTR) > 300 Then
                res_uu = CMS_Signature(Str2ByteArray(DataSTR), SignerCertificateCollection, HashType, Detached, FileName, Comment)
            Else
                If File.Exists(DataSTR) Then
                    If Err.Number = 0 Then
                        res = System.IO.File.ReadAllBytes(DataSTR)
                        ' An empty or failed ReadAllBytes is retried through a FileStream. If the
                        ' file still yields no bytes, the byte overload receives empty data and
                        ' falls back to reading FileName itself.
                        If res.Length = 0 Or Err.Number <> 0 Then
                            Using stream As New IO.FileStream(DataSTR, IO.FileMode.Open, IO.FileAccess.Read)
                                Dim resultAsLong As Long
                                Err.Clear()
                                ReDim Preserve res(CInt(stream.Length) - 1)
                                If Err.Number = 0 Then
                                    resultAsLong = stream.Read(res, 0, res.Length)
                                    If Err.Number = 0 Then
                                        If resultAsLong > 0 Then
                                            Err.Clear()
                                        Else
                                            ReDim Preserve res(-1)
                                        End If
                                    Else
                                        ReDim Preserve res(-1)
                                    End If
                                Else
                                    ReDim Preserve res(-1)
                                End If
                            End Using
                        End If
                        If FileName = "" Then FileName = DataSTR
                        If Comment = "" Then Comment = FileName
                        res_uu = CMS_Signature(res, SignerCertificateCollection, HashType, Detached, FileName, Comment)
                    Else
                        res_uu = CMS_Signature(Str2ByteArray(DataSTR), SignerCertificateCollection, HashType, Detached, FileName, Comment)
                    End If
                Else
                    res_uu = CMS_Signature(Str2ByteArray(DataSTR), SignerCertificateCollection, HashType, Detached, FileName, Comment)
                End If
            End If
            ' Without ExportAsUU, uu_str stays empty, so the raw DER from the byte overload is
            ' returned unchanged.
            If ExportAsUU Then
                uu_str = Convert.ToBase64String(res_uu)
            Else
                uu_str = ""
            End If
            If Trim(uu_str) <> "" Then
                If Left(uu_str, 2) = vbCrLf Then uu_str = Right(uu_str, Len(uu_str) - 2)
                If Right(uu_str, 2) = vbCrLf Then uu_str = Left(uu_str, Len(uu_str) - 2)
                If Left(uu_str, 2) = vbCr Then uu_str = Right(uu_str, Len(uu_str) - 1)
                If Right(uu_str, 2) = vbCr Then uu_str = Left(uu_str, Len(uu_str) - 1)
                If Left(uu_str, 2) = vbLf Then uu_str = Right(uu_str, Len(uu_str) - 1)
                If Right(uu_str, 2) = vbLf Then uu_str = Left(uu_str, Len(uu_str) - 1)
            End If
            If Trim(uu_str) <> "" Then
                If InStr(uu_str, vbCrLf) > 0 Then
                    uu_str = "-----BEGIN PKCS7-----" & vbCrLf & uu_str & vbCrLf & "-----END PKCS7-----"
                ElseIf InStr(uu_str, vbCr) > 0 Then
                    uu_str = "-----BEGIN PKCS7-----" & vbCr & uu_str & vbCr & "-----END PKCS7-----"
                Else
                    ' Wraps the Base64 text at 65 characters per LF-terminated line. Example: 150
                    ' characters give lines of 65, 65 and 20, while exactly 130 give two lines of
                    ' 65, each followed by the END line after the last.
                    Do
                        If res_str = "" Then res_str = "-----BEGIN PKCS7-----" & vbLf
                        If Len(uu_str) > 65 Then
                            res_str = res_str & Left(uu_str, 65) & vbLf
                            uu_str = Right(uu_str, Len(uu_str) - 65)
                            If Len(uu_str) = 65 Then
                                res_str = res_str & uu_str & vbLf
                                uu_str = ""
                            End If
                        Else
                            res_str = res_str & uu_str & vbLf
                            uu_str = ""
                        End If
                        If uu_str = "" Then
                            res_str = res_str & "-----END PKCS7-----"
                            Exit Do
                        End If
                    Loop
                    uu_str = res_str
                    res_uu = Str2ByteArray(res_str)
                End If
            End If
            CMS_Signature = res_uu
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Resolves a key container name for a certificate fingerprint through a late-bound COM
    ''' provider, trying one ProgID and then a second if the first does not report a positive info.
    ''' A non-empty answer is cached with its fingerprint, and a repeated call with the same
    ''' fingerprint returns the cached name without creating the object. Returns Nothing when no
    ''' provider answers.
    ''' </summary>
    Public ReadOnly Property GetUniqueContainerName(ByVal FingerPrint As String) As String
        Get
            On Error Resume Next
            If uclast <> "" And FingerPrintUC <> "" Then
                If FingerPrint = FingerPrintUC Then
                    Return uclast
                End If
            End If
            Dim acert_provider As Object
            acert_provider = CreateObject("SelravioCertInstaller.aloPKCS7")
            Dim useLegacy As Boolean
            useLegacy = False
            Err.Clear()
            If acert_provider.info > 0 Then
                If Err.Number = 0 Then
                    useLegacy = True
                End If
            End If
            If useLegacy = False Then
                acert_provider = CreateObject("aloahacsp.PKCS7")
            End If
            Err.Clear()
            If acert_provider.info > 0 Then
                If Err.Number = 0 Then
                    useLegacy = True
                End If
            End If
            Err.Clear()
            If acert_provider.info > 0 Then
                If Err.Number = 0 Then
                    useLegacy = True
                End If
            End If
            If useLegacy = True Then
                Dim tmp As String
                tmp = acert_provider.GetUniqueContainerName(FingerPrint)
                If tmp <> "" Then
                    uclast = tmp
                    FingerPrintUC = FingerPrint
                End If
                GetUniqueContainerName = tmp
            End If
            acert_provider = Nothing
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Signs Data through a late-bound COM provider that works on files, used only when
    ''' UniqueContainerName contains that provider's container prefix and Data is not empty. Data is
    ''' written to a temp file named after FileName's leaf when it has an extension, or to a new
    ''' random temp file. The provider's create_P7x turns it into a signed file whose bytes are
    ''' returned. Both files are deleted afterwards, and an existing temp file with the same name is
    ''' deleted first. Returns Nothing when the provider or its output file is missing.
    ''' </summary>
    Public ReadOnly Property CMS_SelravioSignature(ByVal Data() As Byte, Optional ByVal UniqueContainerName As String = "", _
                      Optional ByVal HashType As Integer = 1, _
                      Optional ByVal Detached As Boolean = False, _
                      Optional ByVal FileName As String = "") As Byte()
        Get
            On Error Resume Next
            Dim acert_provider As Object
            acert_provider = CreateObject("SelravioCertInstaller.aloPKCS7")
            Dim useLegacy As Boolean
            useLegacy = False
            Dim orgFN As String
            Dim FN As String
            Dim dtch As Boolean
            Dim res() As Byte
            Dim tmpdir As String
            tmpdir = TempFolder
            FN = TempFolder
            ReDim res(-1)
            dtch = False
            orgFN = ""
            ' The container-name check is case-insensitive.
            If InStr(LCase(UniqueContainerName), "selravio_") > 0 And Data.Length > 0 Then
                Err.Clear()
                If acert_provider.info > 0 Then
                    If Err.Number = 0 Then
                        useLegacy = True
                    End If
                End If
                If useLegacy = False Then
                    acert_provider = CreateObject("aloahacsp.PKCS7")
                End If
                Err.Clear()
                If acert_provider.info > 0 Then
                    If Err.Number = 0 Then
                        useLegacy = True
                    End If
                End If
                Err.Clear()
                If acert_provider.info > 0 Then
                    If Err.Number = 0 Then
                        useLegacy = True
                    End If
                End If
                If useLegacy = True Then
                    ' Example: "C:\docs\report.pdf" becomes "report.pdf"; a leaf without a dot is
                    ' dropped, and a random temp file is used instead.
                    If InStr(FileName, "\") > 0 Then
                        FileName = Split(FileName, "\")(UBound(Split(FileName, "\")))
                    End If
                    If InStr(FileName, ".") = 0 Then
                        FileName = ""
                    End If
                    If Trim(FileName) <> "" Then
                        If tmpdir <> "" Then
                            If Right(tmpdir, 1) <> "\" Then
                                tmpdir = tmpdir & "\"
                            End If
                            FN = tmpdir & FileName
                        Else
                            FN = Path.GetTempFileName
                        End If
                    Else
                        FN = Path.GetTempFileName
                    End If
                    If System.IO.File.Exists(FN) Then
                        File.Delete(FN)
                    End If
                    File.WriteAllBytes(FN, Data)
                    If System.IO.File.Exists(FN) Then
                        dtch = Detached
                        ' create_P7x returns the path of the signed output file; dtch passes the
                        ' Detached choice through.
                        orgFN = acert_provider.create_P7x(FN, UniqueContainerName, dtch, True)
                        If orgFN <> "" Then
                            If System.IO.File.Exists(orgFN) Then
                                res = System.IO.File.ReadAllBytes(orgFN)
                                CMS_SelravioSignature = res
                                File.Delete(orgFN)
                            End If
                        End If
                        File.Delete(FN)
                    End If
                End If
            End If
            acert_provider = Nothing
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Builds key-provider parameters for the certificate's CSP, with the default key container,
    ''' key number 1 (the exchange key) and the PIN as a SecureString key password, and opens the
    ''' provider with them. Returns True when opening did not throw. The PIN argument is always
    ''' cleared, and because it is ByRef, the caller's variable is emptied too. A Nothing PIN or
    ''' certificate, or a non-RSA private key, raises inside the Try and returns False.
    ''' </summary>
    Friend Function Logon2Card(ByRef cert As X509Certificate2, ByRef PIN As String) As Boolean
        Logon2Card = False
        Dim rSA As RSACryptoServiceProvider
        Dim newID As CspParameters
        newID = New CspParameters
        rSA = New RSACryptoServiceProvider
        Dim key As System.Security.SecureString = Nothing
        Dim pick As Char
        Try
            If PIN.Length > 0 Then
                If cert.HasPrivateKey Then

                    rSA = cert.PrivateKey

                    newID = New CspParameters(rSA.CspKeyContainerInfo.ProviderType, _
                    rSA.CspKeyContainerInfo.ProviderName)

                    newID.KeyNumber = 1

                    newID.Flags = CspProviderFlags.UseDefaultKeyContainer

                    key = New System.Security.SecureString
                    For Each pick In PIN
                        key.AppendChar(pick)
                    Next pick
                    newID.KeyPassword = key
                    PIN = ""
                    rSA = New RSACryptoServiceProvider(newID)
                    Logon2Card = True
                End If
            End If
        Catch ex As Exception
            PIN = ""
        End Try
        PIN = ""
    End Function

    ''' <summary>
    ''' Creates a CMS signature over Data and returns its DER encoding, or an empty array on
    ''' failure. Empty Data is replaced by FileName's contents, read from a temporary copy if the
    ''' first read is empty. Without a usable signer collection, the signer comes from
    ''' AllChoosenCerts in signature mode, which shows a dialog when several qualify. For HashType
    ''' 2, a key in a container with the external provider's prefix is signed through the file-based
    ''' provider property above. Otherwise signing time, document name and description are added and
    ''' the signature is computed.
    ''' </summary>
    Public ReadOnly Property CMS_Signature(ByVal Data() As Byte, _
                                           Optional ByVal SignerCertificateCollection As X509Certificate2Collection = Nothing, _
                                           Optional ByVal HashType As Integer = 1, _
                                           Optional ByVal Detached As Boolean = False, _
                                           Optional ByVal FileName As String = "", _
                                           Optional ByVal Comment As String = "") As Byte()
        Get
            On Error Resume Next
            Dim content_Info As New ContentInfo(Data)
            Dim oid As Oid
            Dim ci As Oid
            Dim res() As Byte
            Dim RSAcspID As CspKeyContainerInfo
            Dim rSA As RSACryptoServiceProvider
            Dim signedCms As SignedCms = Nothing
            Dim signer As CmsSigner = Nothing
            Dim Data_Encoded() As Byte
            ReDim res(-1)
            Dim oid2PKC As Oid = Nothing
            ci = New Oid("1.2.840.113549.1.7.1")
            oid = New Oid("1.2.840.113549.1.7.2")
            Dim useAlohaSign As Boolean
            Dim containerN As String = ""
            rSA = Nothing
            RSAcspID = Nothing
            ReDim Data_Encoded(-1)
            useAlohaSign = False
            Dim outPutFile As String = ""
            ci = oid
            CMS_Signature = res
            Err.Clear()
            If Data.Length = 0 Or content_Info.Content.Length = 0 Then
                If Err.Number = 0 Then
                    If FileName <> "" Then
                        If File.Exists(FileName) Then
                            Data = System.IO.File.ReadAllBytes(FileName)
                            If Data.Length > 0 Then
                                content_Info = Nothing
                                content_Info = New ContentInfo(Data)
                            Else
                                ' When ReadAllBytes returns nothing, the file is copied to a
                                ' temporary file and read from there, and the copy is deleted
                                ' afterwards.
                                outPutFile = Path.GetTempFileName
                                If outPutFile <> "" Then
                                    File.Copy(FileName, outPutFile, True)
                                    If File.Exists(outPutFile) Then
                                        Err.Clear()
                                        Data = System.IO.File.ReadAllBytes(outPutFile)
                                        If Data.Length > 0 Then
                                            content_Info = Nothing
                                            content_Info = New ContentInfo(Data)
                                        End If
                                        File.Delete(outPutFile)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            If SignerCertificateCollection Is Nothing Then
                SignerCertificateCollection = AllChoosenCerts("10", True, False, "", "", "", "", "", False, True)
            End If
            Err.Clear()
            ' The first certificate's serial is probed. Under Resume Next, an error such as an
            ' empty collection still enters this block, where Err.Number triggers a fresh
            ' selection; an empty serial does the same through the Else branch.
            If SignerCertificateCollection(0).SerialNumber <> "" Then
                If Err.Number <> 0 Then
                    SignerCertificateCollection = AllChoosenCerts("10", True, False, "", "", "", "", "", False, True)
                End If
            Else
                SignerCertificateCollection = AllChoosenCerts("10", True, False, "", "", "", "", "", False, True)
            End If
            Err.Clear()
            ' IssuerAndSerialNumber identifies the signer inside the message; if that constructor
            ' fails, the default-identifier constructor is tried.
            signer = New CmsSigner(SubjectIdentifierType.IssuerAndSerialNumber, SignerCertificateCollection.Item(0))
            If signer Is Nothing Or Err.Number <> 0 Then
                Err.Clear()
                signer = New CmsSigner(SignerCertificateCollection.Item(0))
            End If
            Select Case HashType
                Case 1
                    oid2PKC = New Oid("1.3.14.3.2.26")
                    ' HashTypes 1 and 2 also write the hash name into the external provider's CSP
                    ' settings under HKCU, HKLM and the 32-bit view of HKLM. A missing key makes
                    ' OpenSubKey return Nothing; that, or a refused write, raises, and the error
                    ' is swallowed.
                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA1")
                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA1")
                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", True).SetValue("HashName", "SHA1")
                Case 2
                    oid2PKC = New Oid("2.16.840.1.101.3.4.2.1")
                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA256")
                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA256")
                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", True).SetValue("HashName", "SHA256")
                Case 3
                    oid2PKC = New Oid("2.16.840.1.101.3.4.2.2")
                Case 4
                    oid2PKC = New Oid("1.3.36.3.2.1")
                Case 5
                    oid2PKC = New Oid("2.16.840.1.101.3.4.2.3")
                Case Else
                    oid2PKC = New Oid("1.3.14.3.2.26")
            End Select
            useAlohaSign = False
            Err.Clear()
            ' The container name comes first from GetUniqueContainerName and otherwise from the
            ' key's CSP container. A name with the external provider's prefix routes signing to
            ' the file-based provider, and a result longer than one byte is used as the signature.
            If HashType = 2 Then
                If signer.Certificate.HasPrivateKey Then
                    If Trim(containerN) = "" Then
                        containerN = GetUniqueContainerName(signer.Certificate.Thumbprint)
                    End If
                    If Trim(containerN) = "" Then
                        rSA = signer.Certificate.PrivateKey
                        RSAcspID = rSA.CspKeyContainerInfo
                        containerN = RSAcspID.UniqueKeyContainerName
                    End If
                    If Trim(containerN) = "" Then
                        containerN = GetUniqueContainerName(signer.Certificate.Thumbprint)
                    End If
                    If Trim(containerN) = "" Then
                        rSA = signer.Certificate.PrivateKey
                        RSAcspID = rSA.CspKeyContainerInfo
                        containerN = RSAcspID.UniqueKeyContainerName
                    End If
                    If InStr(LCase(containerN), "selravio_") > 0 And Err.Number = 0 Then
                        If InStr(LCase(containerN), "selravio_") > 0 Then
                            Data_Encoded = CMS_SelravioSignature(Data, containerN, HashType, Detached, FileName)
                            If Data_Encoded.Length > 1 Then
                                useAlohaSign = True
                                res = Data_Encoded
                                CMS_Signature = res
                            End If
                        End If
                    End If
                End If
            End If
            If useAlohaSign = False Then
                signer.DigestAlgorithm = oid2PKC
                ' The signing time is the local clock at the moment of signing and becomes part of
                ' the signed attributes.
                signer.SignedAttributes.Add(New Pkcs9SigningTime(Date.Now))
                ' Only the leaf name goes into the document-name attribute, so "C:\docs\a.pdf" and
                ' "docs/a.pdf" both become "a.pdf".
                If FileName <> "" Then
                    If InStr(FileName, "\") > 0 Then
                        FileName = Split(FileName, "\")(UBound(Split(FileName, "\")))
                    End If
                    If InStr(FileName, "/") > 0 Then
                        FileName = Split(FileName, "/")(UBound(Split(FileName, "/")))
                    End If
                End If

                If FileName <> "" Then
                    signer.SignedAttributes.Add(New Pkcs9DocumentName(FileName))
                    If Comment = "" Then
                        signer.SignedAttributes.Add(New Pkcs9DocumentDescription(FileName))
                    End If
                End If
                If Trim(Comment) = "" Then
                    Comment = FileName
                End If
                If Comment <> "" Then
                    signer.SignedAttributes.Add(New Pkcs9DocumentDescription(Comment))
                End If
                If Err.Number = 0 Then

                    ' WholeChain asks for the signer's chain certificates to be embedded; if
                    ' ComputeSignature fails, the code retries with the end certificate only.
                    signer.IncludeOption = X509IncludeOption.WholeChain
                    Err.Clear()
                    signedCms = New SignedCms(content_Info, Detached)
                    signedCms.ComputeSignature(signer, True)
                    If Err.Number = 0 Then
                        res = signedCms.Encode()
                        CMS_Signature = res
                    Else
                        If Trim(LastError) = "" Then
                            LastError = Err.Description
                        End If

                        Err.Clear()
                        LastError = ""
                        signer.IncludeOption = X509IncludeOption.EndCertOnly
                        Err.Clear()
                        signedCms = New SignedCms(content_Info, Detached)
                        signedCms.ComputeSignature(signer, True)
                        If Err.Number = 0 Then
                            res = signedCms.Encode()
                            CMS_Signature = res
                        Else
                            If Trim(LastError) = "" Then
                                LastError = Err.Description
                            End If
                        End If
                    End If
                End If
            End If
            signer = Nothing
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Signs a precomputed hash with the certificate matching a thumbprint, through a late-bound
    ''' COM provider, and returns the signature bytes. The hash length in bytes picks the provider's
    ''' hash code (16→2, 20→1, 32→4, 36→3, 48→5, 64→6, anything else→1). A hash over 255 bytes
    ''' overflows CByte; the swallowed error leaves 0, so code 1 is used. An empty thumbprint
    ''' returns Nothing.
    ''' </summary>
    Public ReadOnly Property AloahasignHASH_BA(ByVal CertificateThumbPrint As String, _
                                 ByVal inputHASH() As Byte) As Byte()
        Get
            On Error Resume Next
            Dim result As Integer = -1
            Dim opcapi As Object
            Dim hashtype As Integer = 1
            Dim pintimeout As Integer = 0
            Dim Rc As Integer = 1
            Dim tmpHashAsInteger_bits As Byte = 0
            Dim containerName As String = ""
            Dim tmpOutpath() As Byte
            ReDim tmpOutpath(-1)

            ' The thumbprint is uppercased and stripped of spaces; the later comparison with the
            ' container name ignores case anyway.
            CertificateThumbPrint = Replace(UCase(CertificateThumbPrint), " ", "")
            If CertificateThumbPrint <> "" Then
                opcapi = CreateObject("SelravioCertinstaller.provider")
                tmpHashAsInteger_bits = CByte(inputHASH.Length)

                Select Case tmpHashAsInteger_bits
                    Case 16
                        hashtype = 2
                    Case 20
                        hashtype = 1
                    Case 32
                        hashtype = 4
                    Case 48
                        hashtype = 5
                    Case 64
                        hashtype = 6
                    Case 36
                        hashtype = 3
                    Case Else
                        hashtype = 1
                End Select
                pintimeout = 0
                Do
                    containerName = ""
                    ' findCertificate is tried with pintimeout values 0, 1 and 2 until it returns
                    ' a container name equal to the thumbprint, ignoring spaces and case.
                    result = opcapi.findCertificate(CertificateThumbPrint, 2, pintimeout, containerName, tmpOutpath)
                    If result > -1 Then
                        If containerName <> "" Then
                            If LCase(Trim(Replace(containerName, " ", ""))) = LCase(Trim(Replace(CertificateThumbPrint, " ", ""))) Then
                                Rc = pintimeout
                                Exit Do
                            End If
                        End If
                    End If
                    pintimeout = pintimeout + 1
                Loop Until pintimeout > 2

                Rc = CInt(opcapi)
                ' The provider's result is cast to a byte array; a failing call leaves the
                ' property Nothing.
                AloahasignHASH_BA = CType(opcapi.signHASH_BA(CertificateThumbPrint, Rc, inputHASH, 1, hashtype, 1), Byte())
                ' The provider connection is closed after each signature, so every call creates
                ' and connects a fresh object.
                opcapi.disconnect()
                opcapi = Nothing
            End If
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Returns the current user's personal certificate whose public key equals the default key of
    ''' the smart card seen by the platform's base smart-card provider, provided it has a private
    ''' key. Keys are compared through their public XML form. If opening the provider or reading a
    ''' certificate's public key throws, the search ends, a message goes to the debug output and
    ''' Nothing is returned.
    ''' </summary>
    Public Function GetDefaultCertificateStoredOnTheCard() As X509Certificate2
        Try
            Dim dscCSP As New CspParameters(1, "Microsoft Base Smart Card Crypto Provider")
            Dim rsaCP As New RSACryptoServiceProvider(dscCSP)
            Dim dscKey As String = rsaCP.ToXmlString(False)

            Dim StoreX5C As New X509Store(StoreName.My, StoreLocation.CurrentUser)

            StoreX5C.Open(OpenFlags.OpenExistingOnly)

            For Each cert As X509Certificate2 In StoreX5C.Certificates
                ' AndAlso means the private-key check runs only after a public-key match.
                If cert.PublicKey.Key.ToXmlString(False) = dscKey AndAlso cert.HasPrivateKey = True Then
                    Return cert
                End If
            Next
        Catch Exc As CryptographicException
            System.Diagnostics.Debug.WriteLine(Exc.ToString)
        Catch ExcGen As Exception
            System.Diagnostics.Debug.WriteLine("Error getting certificate.")
        End Try

        Return Nothing
    End Function

End Module
