Imports Microsoft.Xades
Imports System.Xml
Public Class DrareVia
    ''' <summary>
    ''' Each cached setting below uses a blank string to mean "not loaded yet". Its getter then asks
    ''' GetRegistryVal, and for the three ID fields it falls back to a random number. Whatever it
    ''' finds is stored back in the field.
    ''' </summary>
    Private _signatureValueID As String = ""
    Private _signatureID As String = ""
    Private _CertHash As String = ""
    Private _TSAURL As String = ""
    Private _SignerRole As String = ""
    Private _City As String = ""
    Private _StateOrProvince As String = ""
    Private _PostalCode As String = ""
    Private _CountryName As String = ""

    Private _commitmentTypeIdentifierURI As String = ""

    Private _commitmentTypeIndicatorQualifier As String = ""


    Private _commitmentTypeIndicationID As String = ""

    Private _SignatureTimeStampID As String = ""
    Private _Error As String = ""
    ''' <summary>
    ''' Holds the raw text of the setting. NOCanonicalization turns it into a Boolean on every read
    ''' instead of caching the Boolean.
    ''' </summary>
    Private _NOCanonicalization As String = ""
    Private _SaveToFileName As String = ""
    ''' <summary>
    ''' Created fresh inside ReturnXMLSignature for each signing run and set to Nothing again before
    ''' that method returns, so it refers to an object only while a call is in progress.
    ''' </summary>
    Private xmlObj As EasyXMLSignatures = Nothing

    ''' <summary>
    ''' When non-empty, ReturnXMLSignature saves the signed document to this path and prefers that
    ''' file's bytes over the in-memory result.
    ''' </summary>
    Public Property SaveToFileName() As String
        Get
            Return _SaveToFileName
        End Get
        Set(ByVal value As String)
            _SaveToFileName = value
        End Set
    End Property

    ''' <summary>
    ''' ReturnXMLSignature appends its messages here, each ending in a CRLF. The class never resets
    ''' this text, so a caller that signs several files must clear it between calls to tell the
    ''' results apart.
    ''' </summary>
    Public Property SignError() As String
        Get
            Return Trim(_Error)
        End Get
        Set(ByVal value As String)

            _Error = value
        End Set
    End Property

    Public Property SignatureTimeStampID() As String
        Get
            ' The lookup order is explicit value, then registry setting, then a random number from
            ' 999999 to 9999999. Because the result is stored, later reads return the same ID.
            If Trim(_SignatureTimeStampID) = "" Then _SignatureTimeStampID = Me.GetRegistryVal("SignatureTimeStampID")
            If Trim(_SignatureTimeStampID) = "" Then _SignatureTimeStampID = GetRandomNumber(999999, 9999999)
            Return _SignatureTimeStampID
        End Get
        Set(ByVal value As String)
            _SignatureTimeStampID = value
        End Set
    End Property
    Public ReadOnly Property NOCanonicalization() As Boolean
        Get
            Err.Clear()
            NOCanonicalization = False
            If Trim(_NOCanonicalization) = "" Then _NOCanonicalization = Me.GetRegistryVal("NOCanonicalization")
            ' Matching is case-insensitive after trimming, so "1", "TRUE" or "Wahr" switch
            ' canonicalization off. Any other text, including an empty setting, leaves the result
            ' False.
            If Trim(LCase(_NOCanonicalization)) = "1" Then NOCanonicalization = True
            If Trim(LCase(_NOCanonicalization)) = "true" Then NOCanonicalization = True
            If Trim(LCase(_NOCanonicalization)) = "wahr" Then NOCanonicalization = True
        End Get
    End Property
    ''' <summary>
    ''' An explicit value wins; otherwise the registry is read. An empty registry result is not
    ''' remembered, so every read while the field is blank queries the registry again, and the same
    ''' holds for the address and role settings below.
    ''' </summary>
    Public Property commitmentTypeIdentifierURI() As String
        Get
            If Trim(_commitmentTypeIdentifierURI) = "" Then _commitmentTypeIdentifierURI = Me.GetRegistryVal("commitmentTypeIdentifierURI")
            Return _commitmentTypeIdentifierURI
        End Get
        Set(ByVal value As String)
            _commitmentTypeIdentifierURI = value
        End Set
    End Property
    Public Property commitmentTypeIndicatorQualifier() As String
        Get
            If Trim(_commitmentTypeIndicatorQualifier) = "" Then _commitmentTypeIndicatorQualifier = Me.GetRegistryVal("commitmentTypeIndicatorQualifier")
            Return _commitmentTypeIndicatorQualifier
        End Get
        Set(ByVal value As String)
            _commitmentTypeIndicatorQualifier = value
        End Set
    End Property
    Public Property commitmentTypeIndicationID() As String
        Get
            If Trim(_commitmentTypeIndicationID) = "" Then _commitmentTypeIndicationID = Me.GetRegistryVal("commitmentTypeIndicationID")
            Return _commitmentTypeIndicationID
        End Get
        Set(ByVal value As String)
            _commitmentTypeIndicationID = value
        End Set
    End Property
    Public Property SignerRole() As String
        Get
            If Trim(_SignerRole) = "" Then _SignerRole = Me.GetRegistryVal("SignerRole")
            Return _SignerRole
        End Get
        Set(ByVal value As String)
            _SignerRole = value
        End Set
    End Property
    Public Property CountryName() As String
        Get
            If Trim(_CountryName) = "" Then _CountryName = Me.GetRegistryVal("CountryName")
            Return _CountryName
        End Get
        Set(ByVal value As String)
            _CountryName = value
        End Set
    End Property
    Public Property City() As String
        Get
            If Trim(_City) = "" Then _City = Me.GetRegistryVal("City")
            Return _City
        End Get
        Set(ByVal value As String)
            _City = value
        End Set
    End Property
    Public Property StateOrProvince() As String
        Get
            If Trim(_StateOrProvince) = "" Then _StateOrProvince = Me.GetRegistryVal("StateOrProvince")
            Return _StateOrProvince
        End Get
        Set(ByVal value As String)
            _StateOrProvince = value
        End Set
    End Property
    Public Property PostalCode() As String
        Get
            If Trim(_PostalCode) = "" Then _PostalCode = Me.GetRegistryVal("PostalCode")
            Return _PostalCode
        End Get
        Set(ByVal value As String)
            _PostalCode = value
        End Set
    End Property
    Public Property TSAURL() As String
        Get
            Dim ret As String = ""
            ' The registry setting is looked up only while the field is blank, so a URL set
            ' earlier through the setter is kept.
            If Trim(_TSAURL) = "" Then _TSAURL = Me.GetRegistryVal("TSAURL")
            ret = _TSAURL
            ' Any text without "http" counts as no time-stamp authority, which also turns the
            ' "none" placeholder written by GetRegistryValInSubTree into an empty result.
            ' ReturnXMLSignature then skips time-stamping and sets signingTime instead.
            If InStr(LCase(ret), "http") = 0 Then ret = ""
            Return ret
        End Get
        Set(ByVal value As String)
            ' A trimmed value is accepted only when it contains an http or https scheme followed
            ' by forward or back slashes. Any other value, including an empty string, is ignored
            ' and the previous URL stays in place.
            value = Trim(value)
            If InStr(LCase(value), "http:\\") > 0 Or InStr(LCase(value), "https:\\") > 0 Or InStr(LCase(value), "http://") > 0 Or InStr(LCase(value), "https://") > 0 Then
                _TSAURL = value
            End If
        End Set
    End Property
    Public Property CertHash() As String
        Get
            ' The lookup fills _CertHash from the CertificateHash setting; the CertHash setting
            ' counts only where that is empty.
            If Trim(_CertHash) = "" Then
                Dim RegCertHash As String = Me.GetRegistryVal("CertHash")
                If Trim(_CertHash) = "" Then _CertHash = RegCertHash
            End If
            Return _CertHash
        End Get
        Set(ByVal value As String)
            ' All spaces are removed, not just the outer ones, so a thumbprint pasted as "ab 12
            ' cd" is stored as "ab12cd". GetRegistryVal later also lower-cases it.
            _CertHash = Trim(Replace(value, " ", ""))
        End Set
    End Property

    Public Property signatureValueID() As String
        Get
            ' Like SignatureTimeStampID, this falls back to a random number from 999999 to 9999999
            ' (six or seven digits) and keeps it, so the ID stays stable for the lifetime of the
            ' object.
            If Trim(_signatureValueID) = "" Then _signatureValueID = Me.GetRegistryVal("signatureValueID")
            If Trim(_signatureValueID) = "" Then _signatureValueID = GetRandomNumber(999999, 9999999)
            Return _signatureValueID
        End Get
        Set(ByVal value As String)
            _signatureValueID = Trim(value)
        End Set
    End Property

    Public Property signatureID() As String
        Get
            If Trim(_signatureID) = "" Then _signatureID = Me.GetRegistryVal("signatureID")
            If Trim(_signatureID) = "" Then _signatureID = GetRandomNumber(999999, 9999999)
            Return _signatureID
        End Get
        Set(ByVal value As String)
            _signatureID = Trim(value)
        End Set
    End Property


    ''' <summary>
    ''' Reports the bitness of the running process: IntPtr.Size is 8 in a 64-bit process and 4 in a
    ''' 32-bit one. GetRegistryValInSubTree uses it to pick the machine-wide key path.
    ''' </summary>
    Private Function WindowsRunningMode() As Integer
        On Error Resume Next
        If IntPtr.Size = 8 Then
            Return 64
        End If
        Return 32

    End Function


    ''' <summary>
    ''' As the Default property it can also be read as obj("Name"). Resolution has two levels: first
    ''' the subkey named after the normalized certificate hash, then the base key, so
    ''' per-certificate settings override shared ones.
    ''' </summary>
    Default Public ReadOnly Property GetRegistryVal(ByVal ValueName As String) As String
        Get
            On Error Resume Next
            Err.Clear()
            Dim RegKeyVal As String = ""
            ' Normalizing here changes the shared _CertHash field, so after any setting is read,
            ' CertHash returns the lower-case, space-free form; for example, "AB CD" becomes
            ' "abcd".
            _CertHash = LCase(Replace(_CertHash, " ", ""))
            ' With no hash set, the base key's CertificateHash value supplies one. This is how the
            ' CertHash getter obtains its default.
            If _CertHash = "" Then _CertHash = GetRegistryValInSubTree("CertificateHash", "")
            If _CertHash <> "" Then
                _CertHash = Replace(Trim(LCase(_CertHash)), " ", "")
                ' The hash is used as a subkey name. For example, hash "abcd" and ValueName "City"
                ' read City under XMLSig\abcd in the machine and user hives.
                RegKeyVal = GetRegistryValInSubTree(ValueName, _CertHash)
            End If
            ' An empty value or the literal "none" in the certificate subkey means "not set for
            ' this certificate", so the base key is consulted. A base value of "none" is returned
            ' unchanged.
            If RegKeyVal = "" Or LCase(Trim(RegKeyVal)) = "none" Then
                RegKeyVal = GetRegistryValInSubTree(ValueName, "")
            End If
            Err.Clear()
            Return RegKeyVal
        End Get
    End Property

    ''' <summary>
    ''' Reads one value from the XMLSig key or one of its subkeys, looking in the local machine hive
    ''' first and the current user hive second. Missing keys are created and missing value names are
    ''' written back as placeholders, so later runs find an entry to edit. Under Resume Next, any
    ''' failed open, create or write (for example without rights on the machine hive) is skipped and
    ''' the result simply stays empty.
    ''' </summary>
    Private ReadOnly Property GetRegistryValInSubTree(ByVal ValueName As String, Optional ByVal SubTree As String = "") As String
        Get
            ''**************************************************
            ' procedure:  GetRegVal
            '
            ' Purpose: Returns the ValueData for a given ValueName
            '          stored in the registry in the KEY_WRITE location.
            ' ''** Uses Registry *************************************
            On Error Resume Next
            Dim RegKeyVal As String = ""
            Dim StdCKeyValueList As String = ""
            Dim LocMKeyValueList As String = ""
            Dim useStdCForRead As Boolean = False
            Dim useLocMForRead As Boolean = False
            Dim RegKey As Microsoft.Win32.RegistryKey = Nothing
            Dim RegKeyLM As Microsoft.Win32.RegistryKey = Nothing
            LocMKeyValueList = ""
            StdCKeyValueList = ""
            useStdCForRead = False
            useLocMForRead = False
            ' Trimming happens only after the emptiness test, so a SubTree of only blanks becomes
            ' "" and is then handled as no subtree by the checks below.
            If SubTree <> "" Then SubTree = Trim(SubTree)
            If SubTree <> "" Then
                RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\XMLSig\" & SubTree, False)
            Else
                RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\XMLSig", False)
            End If
            ' Nothing if key doesn't exist.
            If RegKey Is Nothing Then
                If SubTree <> "" Then
                    ' Creating the key and reopening it read-only leaves an entry for the user's
                    ' values. If the parent key is missing, OpenSubKey returns Nothing, the
                    ' chained call fails under Resume Next, and RegKey stays Nothing.
                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\XMLSig", True).CreateSubKey(SubTree)
                    RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\XMLSig\" & SubTree, False)
                Else
                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio", True).CreateSubKey("XMLSig")
                    RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\XMLSig", False)
                End If
            End If
            ' A 32-bit process on 64-bit Windows is redirected to Wow6432Node, and a 64-bit
            ' process names that path explicitly, so both kinds of process address the same 32-bit
            ' view of the machine key.
            If Me.WindowsRunningMode = 32 Then
                If SubTree <> "" Then
                    RegKeyLM = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\XMLSig\" & SubTree, False)
                Else
                    RegKeyLM = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\XMLSig", False)
                End If
                ' The creation attempts here need write access to the machine hive. Without it
                ' they fail silently and RegKeyLM stays Nothing, which the check below handles.
                If RegKeyLM Is Nothing Then
                    If SubTree <> "" Then
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\XMLSig", True).CreateSubKey(SubTree)
                        RegKeyLM = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\XMLSig\" & SubTree, False)
                    Else
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio", True).CreateSubKey("XMLSig")
                        RegKeyLM = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\XMLSig", False)
                    End If
                End If
            Else
                If SubTree <> "" Then
                    RegKeyLM = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\XMLSig\" & SubTree, False)
                Else
                    RegKeyLM = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\XMLSig", False)
                End If
                If RegKeyLM Is Nothing Then
                    If SubTree <> "" Then
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\XMLSig", True).CreateSubKey(SubTree)
                        RegKeyLM = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\XMLSig\" & SubTree, False)

                    Else
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", True).CreateSubKey("XMLSig")
                        RegKeyLM = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\XMLSig", False)
                    End If
                End If
            End If
            ' With no machine key, the machine placeholder flag is never set, so only the user
            ' hive can be read or written from here on.
            If RegKeyLM Is Nothing Then
                ' write empty values in HKEY_CURRENT_USER if there are no values in the local machine regisrty available
                ' task is to avoid that the user's account is able to create empty registry values in the local machine part of the RegHive
            Else
                Err.Clear()
                ' Value names are joined with commas and lower-cased so that presence can be
                ' tested with one InStr. The test is a case-insensitive substring search over that
                ' list.
                LocMKeyValueList = LCase(Trim(Join(RegKeyLM.GetValueNames, ",")))
                Err.Clear()
                If InStr(LocMKeyValueList, LCase(Trim(ValueName))) > 0 Then
                    ' A value found in the machine hive wins. The user hive below is read only
                    ' when this yields an empty string.
                    RegKeyVal = Trim(CStr(RegKeyLM.GetValue(ValueName)))
                Else
                    ' The flag records that the name is absent from the machine key, so a
                    ' placeholder is written there later.
                    useLocMForRead = True
                End If
            End If
            ' Nothing if key doesn't exist.
            If Trim(RegKeyVal) = "" Then
                If RegKey Is Nothing Then
                Else
                    Err.Clear()
                    StdCKeyValueList = LCase(Trim(Join(RegKey.GetValueNames, ",")))
                    Err.Clear()
                    If InStr(StdCKeyValueList, LCase(Trim(ValueName))) > 0 Then
                        RegKeyVal = Trim(CStr(RegKey.GetValue(ValueName)))
                    Else
                        useStdCForRead = True
                    End If
                End If
            End If
            ' Placeholders are written only when no hive yielded a value. A hive whose key holds
            ' the name with blank data gets no new write, because its flag stays False.
            If Trim(RegKeyVal) = "" Then
                ''**Some passed values must be "forced" into the registry
                If useStdCForRead = True Then
                    ''**This updates a value manually 
                    Select Case LCase(ValueName)
                        ' The time-stamp URL gets "none" rather than an empty string. The TSAURL
                        ' getter treats any text without "http" as no URL, and GetRegistryVal
                        ' treats "none" in a certificate subkey as unset.
                        Case "tsaurl"
                            If SubTree <> "" Then
                                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\XMLSig\" & SubTree, True).SetValue(ValueName, "none")
                            Else
                                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\XMLSig", True).SetValue(ValueName, "none")
                            End If
                        Case Else
                            If SubTree <> "" Then
                                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\XMLSig\" & SubTree, True).SetValue(ValueName, "")
                            Else
                                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\XMLSig", True).SetValue(ValueName, "")
                            End If
                    End Select
                End If
                ' Writes to the machine hive follow the same bitness split as the reads above.
                ' Without write rights on that hive, Resume Next skips them.
                If useLocMForRead = True Then
                    If Me.WindowsRunningMode = 32 Then
                        Select Case LCase(ValueName)
                            Case "tsaurl"
                                If SubTree <> "" Then
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\XMLSig\" & SubTree, True).SetValue(ValueName, "none")
                                Else
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\XMLSig", True).SetValue(ValueName, "none")
                                End If
                            Case Else
                                If SubTree <> "" Then
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\XMLSig\" & SubTree, True).SetValue(ValueName, "")
                                Else
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\XMLSig", True).SetValue(ValueName, "")
                                End If
                        End Select
                    Else
                        Select Case LCase(ValueName)
                            Case "tsaurl"
                                If SubTree <> "" Then
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\XMLSig\" & SubTree, True).SetValue(ValueName, "none")
                                Else
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\XMLSig", True).SetValue(ValueName, "none")
                                End If
                            Case Else
                                If SubTree <> "" Then
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\XMLSig\" & SubTree, True).SetValue(ValueName, "")
                                Else
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\XMLSig", True).SetValue(ValueName, "")
                                End If
                        End Select
                    End If

                End If
            End If
            ' The handles are closed here on every path, because the only Return in this getter
            ' comes after these lines.
            If Not RegKey Is Nothing Then RegKey.Close()
            If Not RegKeyLM Is Nothing Then RegKeyLM.Close()
            Err.Clear()
            Return RegKeyVal
        End Get

    End Property

    ''' <summary>
    ''' Returns a whole number from Low to High inclusive as text, since Random.Next excludes its
    ''' upper bound and High + 1 is passed. The callers' range of 999999 to 9999999 thus yields
    ''' 999999 or any seven-digit number up to 9999999.
    ''' </summary>
    Private Function GetRandomNumber(Optional ByVal Low As Integer = 1, Optional ByVal High As Integer = 100) As String
        On Error Resume Next
        ' Initialize variables.
        Dim lngStartValue As Long
        Dim objRandom As Random

        ' Reducing the tick count modulo Integer.MaxValue keeps the seed within Integer range, so
        ' CInt cannot overflow.
        lngStartValue = Now.Ticks Mod Integer.MaxValue
        objRandom = New Random(CInt(lngStartValue))
        Return CStr(objRandom.Next(Low, High + 1))


    End Function

    ''' <summary>
    ''' Reads each address part through its property, so explicit values override registry ones, and
    ''' caches the results in the fields. Nothing is added when all four parts are empty, and any
    ''' error is cleared before returning.
    ''' </summary>
    Private Sub AddSignatureProductionPlace(ByRef tObj As EasyXMLSignatures)
        On Error Resume Next
        _City = Me.City
        _CountryName = Me.CountryName
        _PostalCode = Me.PostalCode
        _StateOrProvince = Me.StateOrProvince
        ' State and country each stand in for the other when empty. For example, country "X" with
        ' no state sends "X" for both, and if both are empty they stay empty.
        If _StateOrProvince = "" Then _StateOrProvince = _CountryName
        If _CountryName = "" Then _CountryName = _StateOrProvince
        If _City <> "" Or _CountryName <> "" Or _PostalCode <> "" Or _StateOrProvince <> "" Then
            If Not tObj Is Nothing Then
                tObj.AddSignatureProductionPlace(_City, _StateOrProvince, _PostalCode, _CountryName)
            End If
        End If
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Works like AddSignatureProductionPlace: the three commitment settings come from their
    ''' properties, and the indication is added only if at least one of them is non-empty.
    ''' </summary>
    Private Sub AddCommitmentTypeIndication(ByRef tObj As EasyXMLSignatures)
        ' How to add a signer's commitment? according to the Profile of XAdES-T10/C14/E14
        On Error Resume Next
        _commitmentTypeIdentifierURI = Me.commitmentTypeIdentifierURI
        _commitmentTypeIndicatorQualifier = Me.commitmentTypeIndicatorQualifier
        _commitmentTypeIndicationID = Me.commitmentTypeIndicationID
        If _commitmentTypeIdentifierURI <> "" Or _commitmentTypeIndicatorQualifier <> "" Or _commitmentTypeIndicationID <> "" Then
            If Not tObj Is Nothing Then
                tObj.AddCommitmentTypeIndication(_commitmentTypeIdentifierURI, _commitmentTypeIndicatorQualifier, _commitmentTypeIndicationID)
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Signs the XML file at XMLPath with the certificate named by CertHash and returns the signed
    ''' document's bytes. On any failure it returns an empty array and appends the reason to
    ''' SignError. On success, XMLData receives the time-stamp element if a time-stamp authority is
    ''' configured, otherwise the signature element. Checks run in order: path and hash non-empty,
    ''' ".xml" somewhere in the path in any case, file exists, signing object created, certificate
    ''' found.
    ''' </summary>
    Public Function ReturnXMLSignature(ByVal XMLPath As String, Optional ByRef XMLData As XmlElement = Nothing) As Byte()
        On Error Resume Next
        Dim ByteAll() As Byte = {}
        Dim SignData As XmlElement = Nothing
        Dim TSData As XmlElement = Nothing
        ' The digest comes from the HashName setting. Spaces and hyphens are removed and case is
        ' folded, so "SHA-256" becomes "sha256" and selects code 1. Empty or unrecognized names
        ' leave actHash at 0, the same as "sha1".
        Dim hash As String = Me.GetRegistryVal("HashName")
        Dim actHash As Integer = 0
        Dim pSecPW As New Security.SecureString()
        Dim pNormalPW As String = ""
        Dim CShiftPW As Char
        If Trim(hash) = "" Then hash = "sha1"
        hash = Trim(LCase(Replace(hash, " ", "")))
        hash = Trim(LCase(Replace(hash, "-", "")))
        Select Case hash
            Case "sha1"
                'default
            Case "sha256"
                actHash = 1
            Case "sha512"
                actHash = 2
            Case "sha384"
                actHash = 3
            ' "sha2" and "sha5" are accepted as short forms that map to the same codes as sha256
            ' and sha512.
            Case "sha2"
                actHash = 1
            Case "sha5"
                actHash = 2
        End Select

        ' Assigning the empty array up front means that an error skipped by Resume Next still
        ' leaves a defined, empty return value.
        ReturnXMLSignature = ByteAll

        '*********************************************************************************************************

        If XMLPath <> "" And CertHash <> "" Then
            If InStr(LCase(XMLPath), ".xml") > 0 Then
                'check if files or folders exist if not quit!
                If IO.File.Exists(XMLPath) Then
                    If Err.Number = 0 Then
                        xmlObj = New EasyXMLSignatures
                        If xmlObj Is Nothing Then
                            _Error &= "could not create xml object" & vbCrLf
                        ElseIf Err.Number = 0 Then
                            '*********************************************************************************************************
                            If Trim(Replace(Me.signatureValueID, " ", "")) <> "" Then xmlObj.signatureValueID = signatureValueID
                            ' The IDs are copied only when non-blank. The getters supply a random
                            ' fallback, so both are normally set.
                            If Trim(Replace(Me.signatureID, " ", "")) <> "" Then xmlObj.signatureID = signatureID
                            Me.AddSignatureProductionPlace(xmlObj)
                            Me.AddCommitmentTypeIndication(xmlObj)
                            If Me.SignerRole <> "" Then
                            End If
                            ' A local signing time is set only when no time-stamp authority is
                            ' configured. With one, signingTime is left unset and a time stamp is
                            ' requested after signing.
                            If Me.TSAURL = "" Then xmlObj.signingTime = Now

                            'If the user specifies the signer token password within the settings, the signature process will not require the signer token password interactively by the operator.
                            If xmlObj.FindCertificate(CertHash, Nothing) Then
                                ' The PIN is read from a setting named "pin_" plus the lower-case,
                                ' space-free hash, for example "pin_abcd", so each certificate can
                                ' have its own stored PIN.
                                pNormalPW = Me.GetRegistryVal("pin_" & LCase(Replace(CertHash, " ", "")))
                                If Trim(pNormalPW) <> "" Then
                                    For Each CShiftPW In pNormalPW
                                        pSecPW.AppendChar(CShiftPW)
                                    Next
                                    xmlObj.TokenPassword = pSecPW
                                End If

                                ' Err is cleared right before signing so that the check after it
                                ' reflects only the ComputeXMLSignature call.
                                Err.Clear()
                                If Me.NOCanonicalization = True Then
                                    SignData = xmlObj.ComputeXMLSignature(XMLPath, actHash, False)
                                Else
                                    SignData = xmlObj.ComputeXMLSignature(XMLPath, actHash, True)
                                End If
                                ' Failure is detected either by a Nothing result or by an error
                                ' that Resume Next skipped past.
                                If SignData Is Nothing Or Err.Number <> 0 Then
                                    _Error &= "Signing of " & XMLPath & " failed" & vbCrLf
                                ElseIf Me.TSAURL <> "" Then
                                    Err.Clear()
                                    ' The time stamp uses the same digest code as the signature.
                                    ' If time-stamping fails, the method returns the empty array
                                    ' even though signing succeeded, and nothing is saved.
                                    TSData = xmlObj.RequestTimeStamp(Me.TSAURL, Me.SignatureTimeStampID, actHash)
                                    If TSData Is Nothing Or Err.Number <> 0 Then
                                        _Error &= "Timestamping via " & Me.TSAURL & " failed" & vbCrLf
                                    Else
                                        XMLData = TSData
                                        If _SaveToFileName <> "" Then
                                            xmlObj.SaveSignedDocument(_SaveToFileName)
                                            If Err.Number <> 0 Then _Error &= "Saving of " & _SaveToFileName & " failed" & vbCrLf
                                        End If
                                        ' The in-memory signed data is the default result. A saved
                                        ' file that exists and is non-empty replaces it, so the
                                        ' returned bytes match what was written to disk.
                                        ByteAll = xmlObj.GetSignedXMLData
                                        If _SaveToFileName <> "" Then
                                            If IO.File.Exists(_SaveToFileName) Then
                                                Dim nfo As New IO.FileInfo(_SaveToFileName)
                                                If nfo.Length > 0 Then ByteAll = IO.File.ReadAllBytes(_SaveToFileName)
                                            End If
                                        End If
                                    End If
                                Else
                                    XMLData = SignData
                                    If _SaveToFileName <> "" Then
                                        xmlObj.SaveSignedDocument(_SaveToFileName)
                                        If Err.Number <> 0 Then _Error &= "Saving of " & _SaveToFileName & " failed" & vbCrLf
                                    End If
                                    ByteAll = xmlObj.GetSignedXMLData
                                    If _SaveToFileName <> "" Then
                                        If IO.File.Exists(_SaveToFileName) Then
                                            Dim nfo As New IO.FileInfo(_SaveToFileName)
                                            If nfo.Length > 0 Then ByteAll = IO.File.ReadAllBytes(_SaveToFileName)
                                        End If
                                    End If
                                End If
                            Else
                                _Error &= "could not find certificate: " & CertHash & vbCrLf
                            End If
                        Else
                            _Error &= "error: " & Err.Description & vbCrLf
                        End If

                        ' Releasing xmlObj here means each call starts with a fresh signing
                        ' object.
                        xmlObj = Nothing
                    Else
                        _Error &= "error: " & Err.Description & vbCrLf
                    End If
                Else
                    _Error &= "xml: " & XMLPath & " does not exist" & vbCrLf
                End If
            Else
                _Error &= "missing .xml in filename" & vbCrLf
            End If
        Else
            _Error &= "certhash or path are empty" & vbCrLf
        End If

        ' ByteAll stays empty unless one of the two successful signing branches filled it.
        ReturnXMLSignature = ByteAll
        ' Clearing Err means an error skipped inside this method is not left behind in the global
        ' Err object for the caller.
        Err.Clear()

    End Function
End Class
