Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Selravio Software Licence Key Class
''' </summary>
''' <remarks></remarks>
<Serializable()> Friend Class LicKey

    ''' <summary>
    ''' Serves two roles: it is the passphrase whose hash keys the cipher for the stored licence
    ''' list (RegistryLicenseCSV), and it is the value name under the Software key where
    ''' IsEvalVersion keeps the first-run day count.
    ''' </summary>
    Private Const GUID As String = "69087cc2-3689-4d5f-a7a0-c569010c2122"
    ''' <summary>
    ''' Length of the evaluation window, checked in IsEvalVersion as a difference below
    ''' AllowedEvalDays + 1, so day offsets 0 to 10 after first run still count. The same number is
    ''' reused as the retry count for registry reads and as the number of double-comma collapsing
    ''' passes in the RegistryLicenseCSV setter.
    ''' </summary>
    Private Const AllowedEvalDays As Integer = 10
    ''' <summary>
    ''' Last key passed to IsKeyBlacklisted and its answer. A later call with the same key (trimmed,
    ''' case-insensitive) returns the stored answer without rebuilding the list.
    ''' </summary>
    Private LastBlacklistQuery As String = ""
    Private LastBlacklistQueryResult As Boolean = False
    ''' <summary>
    ''' Same single-entry cache as the blacklist pair, used by IsKeyWhitelisted.
    ''' </summary>
    Private LastWhitelistQuery As String = ""
    Private LastWhitelistQueryResult As Boolean = False
    ''' <summary>
    ''' Gates nearly every getter: SerialNo, ProductID, ProductUsers, OptValue, IssueValue,
    ''' IssueDate, ExpDate, KeyCode, TodayDays and DecryptSerial all return zero, empty or BaseDate
    ''' while it is False. The constructor sets it only for the unlock string. LicensedUser sets it
    ''' for the span of its loop and then restores it, and LicenseValid and LicenseProduct can
    ''' switch it either way.
    ''' </summary>
    Private IsEnabled As Boolean = False
    ''' <summary>
    ''' Second ingredient of the key derivation in the constructor and the Salt setter, so changing
    ''' it changes SecretKey and every key code.
    ''' </summary>
    Private ProductClass As String = "Selravio"
    ''' <summary>
    ''' Field initialisers run before the constructor body, so every new instance calls
    ''' IsEvalVersion, which may write the first-run marker to the registry, before IsEnabled is
    ''' decided.
    ''' </summary>
    Private _isEvaluation As Boolean = IsEvalVersion

    ''' <summary>
    ''' Day zero for every day count in the class: the serial's IssueDate and OptVal fields,
    ''' TodayDays, the eval marker and the Days helpers are all whole days counted from here.
    ''' </summary>
    Public Const BaseDate As Date = #11/15/2014#

    ''' <summary>
    ''' License_Type compares these numerically (RetVal &lt; sdk), so the order none &lt; eval &lt;
    ''' desktop &lt; sdk &lt; unlimited is part of the logic.
    ''' </summary>
    <Serializable()> Public Enum LicenseType
        none = 0
        eval = 1
        desktop = 2
        sdk = 3
        unlimited = 4
    End Enum

    ''' <summary>
    ''' These enum values are not the product IDs stored inside a serial. ProductName2ProductID and
    ''' ProductID2ProductName translate between them (for example PDFViewer is 6 here but 17 in a
    ''' serial). ToString of a member also names the registry value that holds that product's key
    ''' list.
    ''' </summary>
    <Serializable()> Public Enum Products
        unknown = 0
        ZUGFeRD = 1
        ZUGFeRDsdk = 2
        HyperV = 3
        PDFCrypter = 4
        secureZIP = 5
        PDFViewer = 6
        Mail = 7
        Timestamper = 8
        SSLMapper = 9
        EnecSysMonitor = 10
        CMSSigner = 11
        TSA = 12
        SmartLogin = 13
    End Enum

    ''' <summary>
    ''' Shared by every instance. Encrypt and Decrypt assign Key and Mode on each call, so no call
    ''' depends on a key left behind by an earlier one.
    ''' </summary>
    Private Shared DES As New TripleDESCryptoServiceProvider
    ''' <summary>
    ''' Shared hasher used by MD5Hash. Its 16-byte output is a valid two-key TripleDES key.
    ''' </summary>
    Private Shared MD5 As New MD5CryptoServiceProvider
    Private IsElevatedCache As String = ""

    ''' <summary>
    ''' Decoded fields of the key most recently loaded through KeyCode or DecryptSerial. SerialNo,
    ''' ProductID, ProductUsers, OptValue, IssueDate and ExpDate read from it, so it must be loaded
    ''' with the right key before those getters mean anything.
    ''' </summary>
    Private Serial As SerialInf

    ''' <summary>
    ''' Passphrase for the Rijndael step in CryptSerial and DecryptSerial, always exactly 32
    ''' characters as produced by GenKey. It stays unset when the instance is constructed without
    ''' the unlock string, and until the Salt setter runs.
    ''' </summary>
    Private SecretKey As String
    Private SecretSalt As String
    ''' <summary>
    ''' Result of the last full LicenseValid check and the uppercased key it belongs to. A repeat
    ''' call for the same key returns the cached result.
    ''' </summary>
    Private LicenseValidCache As Boolean = False
    Private LicenseValidKey As String = ""
    ''' <summary>
    ''' Per-instance cache for LicenseBlocked, keyed by the normalised serial string it was given.
    ''' </summary>
    Private LicenseBlockedCache As Boolean = False
    Private LicenseBlockedKey As String = ""
    ''' <summary>
    ''' Tri-state cache for IsEvalVersion: empty means not computed yet, and the strings true and
    ''' false hold the answer for the rest of this instance's life.
    ''' </summary>
    Private IsEvalCache As String = ""
    ''' <summary>
    ''' Backing store for LastError. The setter keeps the first message written until it is cleared.
    ''' </summary>
    Private _LastError As String = ""

#Region "PublicProperties"

    ''' <summary>
    ''' returns true if the license key is whitelisted false if not
    ''' </summary>
    ''' <param name="Key2Check"></param>
    ''' <remarks></remarks>
    Default Public ReadOnly Property IsKeyWhitelisted(Key2Check As String) As Boolean
        Get
            ' Any failure below just continues, and RetVal stays False unless a lookup succeeded.
            On Error Resume Next
            Dim RetVal As Boolean
            Dim WhiteList As New Dictionary(Of String, String)

            RetVal = False
            If Key2Check Is Nothing Then Key2Check = ""
            If LastWhitelistQuery Is Nothing Then LastWhitelistQuery = ""

            ' Cache hit needs a non-empty stored key. An empty or Nothing key therefore always
            ' falls through to a fresh lookup, which can only answer False.
            If LastWhitelistQuery.Trim.ToLower = Key2Check.Trim.ToLower And LastWhitelistQuery.Trim <> "" Then
                RetVal = LastWhitelistQueryResult
            Else
                ' The dictionary is rebuilt on every cache miss. Entries are stored lowercased,
                ' matching the lowercase, trimmed lookup below.
                WhiteList.Add("VZL6BSWOEWFUHEJFSA6OSRXZVY".ToLower, "VZL6BSWOEWFUHEJFSA6OSRXZVY".ToLower)
                WhiteList.Add("74JVVOJXBKYU7DZEEH4ONYOCRY".ToLower, "74JVVOJXBKYU7DZEEH4ONYOCRY".ToLower)
                WhiteList.Add("IA5EWHNAWSJLOIU3FR5XNXV3AQ".ToLower, "IA5EWHNAWSJLOIU3FR5XNXV3AQ".ToLower)
                WhiteList.Add("BMLABRHASOAO7TFYF5CLLIWPCM".ToLower, "BMLABRHASOAO7TFYF5CLLIWPCM".ToLower)
                WhiteList.Add("4RK6RH7NVLK6YX63YFG3OJEMAI".ToLower, "4RK6RH7NVLK6YX63YFG3OJEMAI".ToLower)
                WhiteList.Add("CZMRBLQZGFRSG2OJ7AAZI6QTIA".ToLower, "CZMRBLQZGFRSG2OJ7AAZI6QTIA".ToLower)
                WhiteList.Add("33JKP3FIHXYJIXGKKGSCQJGSTY".ToLower, "33JKP3FIHXYJIXGKKGSCQJGSTY".ToLower)
                WhiteList.Add("JRO3HMT36NZNJYGL4SM4ISNSY4".ToLower, "JRO3HMT36NZNJYGL4SM4ISNSY4".ToLower)
                WhiteList.Add("6YAOPITXMNZHK42BB2P2THRSK4".ToLower, "6YAOPITXMNZHK42BB2P2THRSK4".ToLower)
                WhiteList.Add("CRKWQAIILTNZUBEM555JYH4I6E".ToLower, "CRKWQAIILTNZUBEM555JYH4I6E".ToLower)
                WhiteList.Add("T6SFQBTLM3G3L646FPKOVHYHYA".ToLower, "T6SFQBTLM3G3L646FPKOVHYHYA".ToLower)
                WhiteList.Add("N36S7M62A435RRJHZEJVOB4PRY".ToLower, "N36S7M62A435RRJHZEJVOB4PRY".ToLower)
                WhiteList.Add("ZPDYKFR64WCUHIN5TDZX675CLU".ToLower, "ZPDYKFR64WCUHIN5TDZX675CLU".ToLower)
                WhiteList.Add("NL42LUCANLWZVZCIZX2D5FVSJQ".ToLower, "NL42LUCANLWZVZCIZX2D5FVSJQ".ToLower)
                WhiteList.Add("NWKH2LQJOBEOQCADOKCOM7Q5IQ".ToLower, "NWKH2LQJOBEOQCADOKCOM7Q5IQ".ToLower)
                WhiteList.Add("G3F23NP6H4MPDV4GQWL77P5AOU".ToLower, "G3F23NP6H4MPDV4GQWL77P5AOU".ToLower)
                WhiteList.Add("QJO7YSXVYDZH3QSDTJWM4TITDQ".ToLower, "QJO7YSXVYDZH3QSDTJWM4TITDQ".ToLower)
                WhiteList.Add("NNEQ3NMDI47JXNVIIQJVT3SOUI".ToLower, "NNEQ3NMDI47JXNVIIQJVT3SOUI".ToLower)
                WhiteList.Add("BH5Z6ZULPQ2URSAXIGD42EPKIY".ToLower, "BH5Z6ZULPQ2URSAXIGD42EPKIY".ToLower)
                WhiteList.Add("ZDHW4ZDL3ZZUOLX55P4A4RO754".ToLower, "ZDHW4ZDL3ZZUOLX55P4A4RO754".ToLower)
                WhiteList.Add("A2T5MWNZPI243WUFLYZM2VAQQQ".ToLower, "A2T5MWNZPI243WUFLYZM2VAQQQ".ToLower)
                WhiteList.Add("CYWK7ACRSR3UDFQL5PQHIM7UCY".ToLower, "CYWK7ACRSR3UDFQL5PQHIM7UCY".ToLower)
                WhiteList.Add("WEVEW44F7WFEB6GIDUM6QOIBUY".ToLower, "WEVEW44F7WFEB6GIDUM6QOIBUY".ToLower)
                WhiteList.Add("EL4GGOO7EBP5I5MNKKNKPFDQG4".ToLower, "EL4GGOO7EBP5I5MNKKNKPFDQG4".ToLower)
                WhiteList.Add("2KDB6OMTXTP4XZASZ7NWWP7TMM".ToLower, "2KDB6OMTXTP4XZASZ7NWWP7TMM".ToLower)
                WhiteList.Add("E6ARL3GBTJQ5CDY3KOZZKE4K7U".ToLower, "E6ARL3GBTJQ5CDY3KOZZKE4K7U".ToLower)
                WhiteList.Add("WCYGUTMWYKO4Y3J3BZ4GRS7IYI".ToLower, "WCYGUTMWYKO4Y3J3BZ4GRS7IYI".ToLower)
                WhiteList.Add("XHAWZGUT6ZZX5DUHZK7JH2JLJA".ToLower, "XHAWZGUT6ZZX5DUHZK7JH2JLJA".ToLower)
                WhiteList.Add("CI7EKQKOTTHSWTSHINAMBQ2VIA".ToLower, "CI7EKQKOTTHSWTSHINAMBQ2VIA".ToLower)
                WhiteList.Add("2XA5ER5KXEZOCNUOF47KPMQWDU".ToLower, "2XA5ER5KXEZOCNUOF47KPMQWDU".ToLower)
                Err.Clear()

                If Not RetVal Then
                    ' Key and value are identical, so only key membership matters. Surrounding
                    ' spaces and letter case in Key2Check are ignored.
                    If WhiteList.ContainsKey(Key2Check.ToLower.Trim) Then RetVal = True
                End If

                ' The raw key is stored, but the cache test above trims and lowercases both sides,
                ' so spacing and case differences still hit the cache.
                LastWhitelistQuery = Key2Check
                LastWhitelistQueryResult = RetVal
            End If

            Err.Clear()
            Return RetVal
        End Get
    End Property

    ''' <summary>
    ''' returns true if the license key is blacklisted false if not
    ''' </summary>
    ''' <param name="Key2Check"></param>
    ''' <remarks></remarks>
    Public ReadOnly Property IsKeyBlacklisted(Key2Check As String) As Boolean
        Get
            On Error Resume Next
            ' Plain-text list scanned by substring below, as a second test after the exact
            ' dictionary lookup.
            Dim BlackListCsv As String = "SDYWE4KYCKHRQYO6TC3YRAFWFE"
            Dim BlackList As New Dictionary(Of String, String)
            Dim RetVal As Boolean = False

            ' A whitelisted key skips the whole blacklist check and reports False, even if it also
            ' appears in the blacklist, and the blacklist cache is left untouched.
            If Not Me.IsKeyWhitelisted(Key2Check) Then
                If Key2Check Is Nothing Then Key2Check = ""
                If LastBlacklistQuery Is Nothing Then LastBlacklistQuery = ""
                ' Same cache rule as the whitelist: trimmed, case-insensitive, and only for a
                ' non-empty stored key.
                If LastBlacklistQuery.Trim.ToLower = Key2Check.Trim.ToLower And LastBlacklistQuery.Trim <> "" Then
                    RetVal = LastBlacklistQueryResult
                Else
                    ' Entries are lowercased to match the lowercase, trimmed lookup below. Errors
                    ' raised while filling the list are cleared afterwards by On Error Resume Next
                    ' and Err.Clear.
                    BlackList.Add("SDYWE4KYCKHRQYO6TC3YRAFWFE".ToLower, "SDYWE4KYCKHRQYO6TC3YRAFWFE".ToLower)
                    BlackList.Add("LKFITRZXOSH4WRSYUR7JHWDMKE".ToLower, "LKFITRZXOSH4WRSYUR7JHWDMKE".ToLower)
                    BlackList.Add("F2EZG6XX6FPCIJVEJMH4F5QTNE".ToLower, "F2EZG6XX6FPCIJVEJMH4F5QTNE".ToLower)
                    BlackList.Add("IKAKLDAD7J4R5CHAGCGUEXVHKU".ToLower, "IKAKLDAD7J4R5CHAGCGUEXVHKU".ToLower)
                    BlackList.Add("OCE6OF6KSG4DV2UAQFAZYOB6NU".ToLower, "OCE6OF6KSG4DV2UAQFAZYOB6NU".ToLower)
                    BlackList.Add("DUWT6BZIKZDKPVGU6KWK7HOBVU".ToLower, "DUWT6BZIKZDKPVGU6KWK7HOBVU".ToLower)
                    BlackList.Add("FIKUEKAHZOEU5QFLKMVYTMB6KQ".ToLower, "FIKUEKAHZOEU5QFLKMVYTMB6KQ".ToLower)
                    BlackList.Add("R7UX5HVUCEWODJTIZMSG5P5UMM".ToLower, "R7UX5HVUCEWODJTIZMSG5P5UMM".ToLower)
                    BlackList.Add("GI47WDUESWU53SAWDQKSTFA7NM".ToLower, "GI47WDUESWU53SAWDQKSTFA7NM".ToLower)
                    BlackList.Add("UWANGNNIZ4EA65BLOSECZPVQBY".ToLower, "UWANGNNIZ4EA65BLOSECZPVQBY".ToLower)
                    BlackList.Add("EJQ74UYMNN6YTVXZFS4TAL6TTI".ToLower, "EJQ74UYMNN6YTVXZFS4TAL6TTI".ToLower)
                    BlackList.Add("7QQ6CGMKCR5P3NU3LPW3KX6WFU".ToLower, "7QQ6CGMKCR5P3NU3LPW3KX6WFU".ToLower)
                    BlackList.Add("D2UBJ3SSIYOX35BM5DVV4IMIAU".ToLower, "D2UBJ3SSIYOX35BM5DVV4IMIAU".ToLower)
                    BlackList.Add("VCZJIF5MHI5LDA33YTHCIM6HWA".ToLower, "VCZJIF5MHI5LDA33YTHCIM6HWA".ToLower)
                    BlackList.Add("YRH5F5V3WIZ4AF5EVPWMB5UXKI".ToLower, "YRH5F5V3WIZ4AF5EVPWMB5UXKI".ToLower)
                    BlackList.Add("5LLIGX2TDXGYN5RTIGGBQH4UMQ".ToLower, "5LLIGX2TDXGYN5RTIGGBQH4UMQ".ToLower)
                    BlackList.Add("4FYSVSTKURCW4OJCRSDLZTEQKA".ToLower, "4FYSVSTKURCW4OJCRSDLZTEQKA".ToLower)
                    BlackList.Add("MI4KZCE2RYEFJBL4YOBHF2NWOY".ToLower, "MI4KZCE2RYEFJBL4YOBHF2NWOY".ToLower)
                    BlackList.Add("5XS6JFSX6T76ELKTBZI5GCKSE4".ToLower, "5XS6JFSX6T76ELKTBZI5GCKSE4".ToLower)
                    BlackList.Add("KWRZHTZIGXCUTAG6UK7B7GBIWE".ToLower, "KWRZHTZIGXCUTAG6UK7B7GBIWE".ToLower)
                    BlackList.Add("4TJTBGWQCACNQIGHYZIXLI26IU".ToLower, "4TJTBGWQCACNQIGHYZIXLI26IU".ToLower)
                    BlackList.Add("ZQNRPX6M67MXHTGADWHPEXDZOI".ToLower, "ZQNRPX6M67MXHTGADWHPEXDZOI".ToLower)
                    BlackList.Add("T65OW3USEDCMQP7JEJ74VWLABU".ToLower, "T65OW3USEDCMQP7JEJ74VWLABU".ToLower)
                    BlackList.Add("M5G6CZYXRNYDRDJLRPVDIM6P6A".ToLower, "M5G6CZYXRNYDRDJLRPVDIM6P6A".ToLower)
                    BlackList.Add("HJ5GOUJORNR6POYPF4NLCP52MQ".ToLower, "HJ5GOUJORNR6POYPF4NLCP52MQ".ToLower)
                    BlackList.Add("MI4KZCE2RYEFJBL4YOBHF2NWOY".ToLower, "MI4KZCE2RYEFJBL4YOBHF2NWOY".ToLower)
                    BlackList.Add("EFMUJPYCPGT7A7PBYTGBPUP7E4".ToLower, "EFMUJPYCPGT7A7PBYTGBPUP7E4".ToLower)
                    BlackList.Add("XCRVSZVRN36QL2LWVN4NAUOSEI".ToLower, "XCRVSZVRN36QL2LWVN4NAUOSEI".ToLower)
                    BlackList.Add("6UTDJCG757DWEWXK4TE22UXMWI".ToLower, "6UTDJCG757DWEWXK4TE22UXMWI".ToLower)
                    BlackList.Add("CJ5Y4C24QF6HLOCE6HKFHBOEII".ToLower, "CJ5Y4C24QF6HLOCE6HKFHBOEII".ToLower)
                    BlackList.Add("Q7Z6GRHW23F7RWJIGDZ4AX6FZM".ToLower, "Q7Z6GRHW23F7RWJIGDZ4AX6FZM".ToLower)
                    BlackList.Add("N2DEYTN3T63A3QMJBSLDLZOP7I".ToLower, "N2DEYTN3T63A3QMJBSLDLZOP7I".ToLower)
                    BlackList.Add("EFMUJPYCPGT7A7PBYTGBPUP7E4".ToLower, "EFMUJPYCPGT7A7PBYTGBPUP7E4".ToLower)
                    BlackList.Add("QVCLO76VUZ2S3GI5U3XGK47K5M".ToLower, "QVCLO76VUZ2S3GI5U3XGK47K5M".ToLower)
                    BlackList.Add("7DXVFC3YKWHDIOBXL2PWRX5ALY".ToLower, "7DXVFC3YKWHDIOBXL2PWRX5ALY".ToLower)
                    BlackList.Add("WURJGD6XR3RNTDU7REJIO3EQPE".ToLower, "WURJGD6XR3RNTDU7REJIO3EQPE".ToLower)
                    BlackList.Add("Y662CSRKJYUYNNXZKMACLDOYLY".ToLower, "Y662CSRKJYUYNNXZKMACLDOYLY".ToLower)
                    BlackList.Add("557YWVAGC7IHZTXAIFHLTCE4I4".ToLower, "557YWVAGC7IHZTXAIFHLTCE4I4".ToLower)
                    BlackList.Add("OX6L2GZMBMEA2X3UCIV3MX7ZDY".ToLower, "OX6L2GZMBMEA2X3UCIV3MX7ZDY".ToLower)
                    BlackList.Add("4TOWXZWT52T7XM4U3OX6MSDXRY".ToLower, "4TOWXZWT52T7XM4U3OX6MSDXRY".ToLower)
                    BlackList.Add("YDVGMBQFHRPPAO7QYNU2HKW5DA".ToLower, "YDVGMBQFHRPPAO7QYNU2HKW5DA".ToLower)
                    BlackList.Add("ATQD2T3S5GYAYBONABDOWVQDZY".ToLower, "ATQD2T3S5GYAYBONABDOWVQDZY".ToLower)
                    BlackList.Add("XIYBNLLNKJUMZ5S45NW4R5IZL4".ToLower, "XIYBNLLNKJUMZ5S45NW4R5IZL4".ToLower)
                    BlackList.Add("3VY4JULXFGCFLZRLHKN75H4V7Y".ToLower, "3VY4JULXFGCFLZRLHKN75H4V7Y".ToLower)
                    BlackList.Add("G2IKP7MMT6K3ITY7DXVWFFKXYQ".ToLower, "G2IKP7MMT6K3ITY7DXVWFFKXYQ".ToLower)
                    BlackList.Add("XNOK3VSXJE3VMUYPXEK3CMJGYU".ToLower, "XNOK3VSXJE3VMUYPXEK3CMJGYU".ToLower)
                    BlackList.Add("32VR5DL4WQ7A72MZY62BZ3O5VM".ToLower, "32VR5DL4WQ7A72MZY62BZ3O5VM".ToLower)
                    BlackList.Add("KU5RKY3U2UT3R7NNY4VWNJ77IA".ToLower, "KU5RKY3U2UT3R7NNY4VWNJ77IA".ToLower)
                    BlackList.Add("Y7XKCMULVJ4K3DSUSMCV3AN24A".ToLower, "Y7XKCMULVJ4K3DSUSMCV3AN24A".ToLower)
                    BlackList.Add("CIOKWYKY7L5O5GVEPCRDBN3TGE".ToLower, "CIOKWYKY7L5O5GVEPCRDBN3TGE".ToLower)
                    BlackList.Add("MMUNQF4OE4QWL2NP2A7X3KIN7Y".ToLower, "MMUNQF4OE4QWL2NP2A7X3KIN7Y".ToLower)
                    BlackList.Add("46UIGMXTG325IKJEWFHEJ2X46A".ToLower, "46UIGMXTG325IKJEWFHEJ2X46A".ToLower)
                    BlackList.Add("X6YQPCGCPO44CE5B34ECLJU56E".ToLower, "X6YQPCGCPO44CE5B34ECLJU56E".ToLower)
                    BlackList.Add("65JKFFPU2TMOBTLI77XSTSKHEA".ToLower, "65JKFFPU2TMOBTLI77XSTSKHEA".ToLower)
                    BlackList.Add("YTCOVTIIUZBS7LZPIHYUMELY2A".ToLower, "YTCOVTIIUZBS7LZPIHYUMELY2A".ToLower)
                    BlackList.Add("OTXHZL5WIQFV6SC4D2M7IFN2SA".ToLower, "OTXHZL5WIQFV6SC4D2M7IFN2SA".ToLower)
                    BlackList.Add("HSL7WKIOIF7KRWAC6GVSAEBC2E".ToLower, "HSL7WKIOIF7KRWAC6GVSAEBC2E".ToLower)
                    BlackList.Add("GVPRNPBBWB5HWVNPZLBQWXH2JM".ToLower, "GVPRNPBBWB5HWVNPZLBQWXH2JM".ToLower)
                    BlackList.Add("QXATPYXYJFSDK7VESI53DKBBQM".ToLower, "QXATPYXYJFSDK7VESI53DKBBQM".ToLower)
                    BlackList.Add("LB4D4IWT3OGP22BPM4FLVYDOKQ".ToLower, "LB4D4IWT3OGP22BPM4FLVYDOKQ".ToLower)
                    BlackList.Add("YTCOVTIIUZBS7LZPIHYUMELY2A".ToLower, "YTCOVTIIUZBS7LZPIHYUMELY2A".ToLower)
                    BlackList.Add("P3MLAYUJ5UBRJ6IFCQRXIEUVQU".ToLower, "P3MLAYUJ5UBRJ6IFCQRXIEUVQU".ToLower)
                    BlackList.Add("GGG7IEWC64WE7AZBBM3ZVPJWJQ".ToLower, "GGG7IEWC64WE7AZBBM3ZVPJWJQ".ToLower)
                    BlackList.Add("XZRXYSRXI7UQ36BF7K4PMAHRTA".ToLower, "XZRXYSRXI7UQ36BF7K4PMAHRTA".ToLower)
                    BlackList.Add("LZME7ZZOGDHUG2U5XXZTEKQY3I".ToLower, "LZME7ZZOGDHUG2U5XXZTEKQY3I".ToLower)
                    BlackList.Add("BMKUTJ3EF77PQDSQUUJYITVPBQ".ToLower, "BMKUTJ3EF77PQDSQUUJYITVPBQ".ToLower)
                    BlackList.Add("LBOLF5P2NGEWIA45SWPXDX75QE".ToLower, "LBOLF5P2NGEWIA45SWPXDX75QE".ToLower)
                    BlackList.Add("7KGGXNH2N2KOMM74XFG66OM4IM".ToLower, "7KGGXNH2N2KOMM74XFG66OM4IM".ToLower)
                    BlackList.Add("KJPV5Z27SN2MUM6TAMSFMCQ6FI".ToLower, "KJPV5Z27SN2MUM6TAMSFMCQ6FI".ToLower)
                    BlackList.Add("O5QBU5OMYNMMW3WACELIJW7VX4".ToLower, "O5QBU5OMYNMMW3WACELIJW7VX4".ToLower)
                    BlackList.Add("JT43E4JJUVEK5O37WKRV42C7TE".ToLower, "JT43E4JJUVEK5O37WKRV42C7TE".ToLower)
                    BlackList.Add("ZWN3UODUMNCFOKLCS2RZBXAC2Y".ToLower, "ZWN3UODUMNCFOKLCS2RZBXAC2Y".ToLower)
                    BlackList.Add("Z4JVJ7D2VVRDJBYVALXYBFZLRU".ToLower, "Z4JVJ7D2VVRDJBYVALXYBFZLRU".ToLower)
                    BlackList.Add("MRN7VWNLZ6327WDN7KCND27PCQ".ToLower, "MRN7VWNLZ6327WDN7KCND27PCQ".ToLower)
                    BlackList.Add("B6BBEAP6HWAJLSNVWCVZZ26QBQ".ToLower, "B6BBEAP6HWAJLSNVWCVZZ26QBQ".ToLower)
                    BlackList.Add("KGDDUI4HQMANPJSEABDCTY7RZA".ToLower, "KGDDUI4HQMANPJSEABDCTY7RZA".ToLower)
                    BlackList.Add("GVOKEO3C7LXNOMRABCHYSTAD6Q".ToLower, "GVOKEO3C7LXNOMRABCHYSTAD6Q".ToLower)
                    BlackList.Add("Y5VMLRUQCFXL7SILEIPLMEH4Z4".ToLower, "Y5VMLRUQCFXL7SILEIPLMEH4Z4".ToLower)
                    Err.Clear()

                    If Not RetVal Then
                        If BlackList.ContainsKey(Key2Check.ToLower.Trim) Then RetVal = True
                    End If

                    If Not RetVal Then
                        'try to get the non hashed key
                        Key2Check = Trim(Key2Check).ToLower

                        If Trim(Key2Check) <> "" Then
                            ' InStr reports any occurrence, so a non-empty key that appears
                            ' anywhere inside BlackListCsv counts as listed, not only a whole
                            ' entry.
                            If InStr(LCase(Trim(BlackListCsv)), LCase(Trim(Key2Check))) > 0 Then
                                RetVal = True
                            End If
                        End If
                    End If

                    ' Stores the normalised key and the answer so an identical next query returns
                    ' immediately.
                    LastBlacklistQuery = Key2Check
                    LastBlacklistQueryResult = RetVal
                End If
            End If

            Err.Clear()
            Return RetVal
        End Get

    End Property

#End Region

    ''' <summary>
    ''' Shared form of CallingExeName. Both read LiceHelper.CallingExeName, and License_Type matches
    ''' product executables against it.
    ''' </summary>
    Public Shared ReadOnly Property Calling_exe As String
        Get
            On Error Resume Next
            Return LiceHelper.CallingExeName
        End Get
    End Property

    ''' <summary>
    ''' True when the host executable's name contains the given product substring, compared
    ''' case-insensitively. A failure in Calling_exe leaves the result False.
    ''' </summary>
    Private Function DoNotCall_OldLicense() As Boolean
        On Error Resume Next
        DoNotCall_OldLicense = False
        If InStr(LCase(Calling_exe), "zugferd") > 0 Then DoNotCall_OldLicense = True
    End Function


    Public Shared ReadOnly Property StartDate As Date
        Get
            Return BaseDate
        End Get
    End Property

    ''' <summary>
    ''' Keeps the first error reported. A non-empty value is stored only while the current message
    ''' is empty, and assigning an empty string always clears it. For example, setting A then B
    ''' leaves A; setting empty and then B leaves B.
    ''' </summary>
    Public Property LastError As String
        Get
            On Error Resume Next
            Return _LastError
        End Get
        Set(value As String)
            On Error Resume Next
            If Trim(value) = "" Or Trim(_LastError) = "" Then
                _LastError = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Absolute whole-day distance between now (shifted by HourOffset) and BaseDate. For example,
    ''' 100 days after BaseDate with HourOffset 24 gives 101. If the shifted date cannot be formed,
    ''' the second DateDiff repeats the count without the offset.
    ''' </summary>
    Public Shared ReadOnly Property Days(Optional ByVal HourOffset As Double = 0) As Long
        Get
            On Error Resume Next

            Err.Clear()

            ' DateInterval.Day is stored as an Integer and cast back to the enum when DateDiff is
            ' called.
            Dim DateIntv As Integer = DateInterval.Day
            Dim ds As Long
            ds = Math.Abs(DateDiff(CType(DateIntv, DateInterval), Now.AddHours(HourOffset), BaseDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))

            If Err.Number <> 0 Then
                ds = Math.Abs(DateDiff(DateInterval.Day, Now, BaseDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
            End If

            Return ds
        End Get
    End Property

    ''' <summary>
    ''' Same calculation for a given date. Dates before BaseDate are clamped to it first, so they
    ''' yield 0 rather than a positive distance measured backwards.
    ''' </summary>
    Public Shared ReadOnly Property Days(ByVal InputDate As Date, Optional ByVal HourOffset As Double = 0) As Long
        Get
            On Error Resume Next

            If InputDate < BaseDate Then InputDate = BaseDate

            Err.Clear()
            Dim ds As Long
            ds = Math.Abs(DateDiff(DateInterval.Day, InputDate.AddHours(HourOffset), BaseDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))

            If Err.Number <> 0 Then
                ds = Math.Abs(DateDiff(DateInterval.Day, InputDate, BaseDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
            End If

            Return ds
        End Get
    End Property

    ''' <summary>
    ''' Inverse of Days: BaseDate plus whole days, then plus HourOffset hours only when the offset
    ''' is positive; zero or negative offsets are ignored. Days 30 with offset 12 gives BaseDate
    ''' plus 30 days and 12 hours.
    ''' </summary>
    Public Shared ReadOnly Property DateFromDaysFromBaseDate(ByVal Days As Long, Optional ByVal HourOffset As Double = 0) As Date
        Get
            Dim TmpDt As Date = BaseDate.AddDays(CDbl(Days))
            If HourOffset > 0 Then TmpDt = TmpDt.AddHours(HourOffset)
            Return TmpDt
        End Get
    End Property

    Public Shared ReadOnly Property DateFromDaysFromBaseDateSTR(ByVal Days As Long, Optional ByVal HourOffset As Double = 0) As String
        Get
            Dim TmpDt As Date = BaseDate.AddDays(CDbl(Days))
            If HourOffset > 0 Then TmpDt = TmpDt.AddHours(HourOffset)
            ' Formats the date as two-digit day, month and four-digit year separated by dots, with
            ' no time part.
            Return TmpDt.ToString("dd.MM.yyyy")
        End Get
    End Property

    ''' <summary>
    ''' Reads the stored, decrypted key list for one product and sums its licensed users with a
    ''' fresh unlocked instance. Returns 0 when nothing is stored or any step fails.
    ''' </summary>
    Public Shared ReadOnly Property LicensedUserFromRegistry(ByVal ProductName As Products) As Long
        Get
            On Error Resume Next
            Dim SLic As New LicKey("AltaVex")
            Dim Regkey As String
            Dim i As Long = 0

            Regkey = SLic.RegistryLicenseCSV(ProductName)

            If Regkey Is Nothing Then Regkey = ""
            If Trim(Regkey) <> "" Then
                ' Products.unknown means no product filter is passed in. LicensedUser then takes
                ' the product of the first valid key and counts only keys of that product.
                i = SLic.LicensedUser(Regkey, Products.unknown)
            End If

            Err.Clear()
            Return i
        End Get
    End Property

    ''' <summary>
    ''' True when an evaluation is running, or when a stored key list yields at least one licensed
    ''' user. The products are tried in the order below, and a product is read only while RegKey is
    ''' still empty. The first product with a non-empty stored list therefore decides the answer,
    ''' and later products are not read even if that list counts 0 users. Products members not named
    ''' in the chain are never consulted.
    ''' </summary>
    Public Shared ReadOnly Property IsAnythingLicensed As Boolean
        Get
            On Error Resume Next
            Dim SLic As New LicKey("AltaVex")
            Dim LicState As Boolean = False
            Dim RegKey As String = ""

            LicState = False

            ' IsEvalVersion also reports True for a first run, because reading the marker writes
            ' it if missing.
            If Not LicState Then LicState = SLic.IsEvalVersion

            'if we have a eval state then we leave here
            'if not then try to get licences from registry
            If Not LicState Then

                'check web zugferd
                If Trim(RegKey) = "" And LicState = False Then
                    RegKey = SLic.RegistryLicenseCSV(Products.ZUGFeRD)
                End If

                If Trim(RegKey) <> "" Then
                    If SLic.LicensedUser(RegKey, Products.unknown) > 0 Then LicState = True
                End If

                'check zugferd gui sdk
                If Trim(RegKey) = "" And LicState = False Then
                    RegKey = SLic.RegistryLicenseCSV(Products.ZUGFeRDsdk)
                End If

                If Trim(RegKey) <> "" Then
                    If SLic.LicensedUser(RegKey, Products.unknown) > 0 Then LicState = True
                End If

                'check pdfcrypter
                If Trim(RegKey) = "" And LicState = False Then
                    RegKey = SLic.RegistryLicenseCSV(Products.PDFCrypter)
                End If

                If Trim(RegKey) <> "" Then
                    If SLic.LicensedUser(RegKey, Products.unknown) > 0 Then LicState = True
                End If

                'check PDFViewer
                If Trim(RegKey) = "" And LicState = False Then
                    RegKey = SLic.RegistryLicenseCSV(Products.PDFViewer)
                End If

                If Trim(RegKey) <> "" Then
                    If SLic.LicensedUser(RegKey, Products.unknown) > 0 Then LicState = True
                End If

                'check SecureZip
                If Trim(RegKey) = "" And LicState = False Then
                    RegKey = SLic.RegistryLicenseCSV(Products.secureZIP)
                End If

                If Trim(RegKey) <> "" Then
                    If SLic.LicensedUser(RegKey, Products.unknown) > 0 Then LicState = True
                End If

                'check SSLMapper
                If Trim(RegKey) = "" And LicState = False Then
                    RegKey = SLic.RegistryLicenseCSV(Products.SSLMapper)
                End If

                If Trim(RegKey) <> "" Then
                    If SLic.LicensedUser(RegKey, Products.unknown) > 0 Then LicState = True
                End If

                'check Mail
                If Trim(RegKey) = "" And LicState = False Then
                    RegKey = SLic.RegistryLicenseCSV(Products.Mail)
                End If

                If Trim(RegKey) <> "" Then
                    If SLic.LicensedUser(RegKey, Products.unknown) > 0 Then LicState = True
                End If

                'check Timestamper
                If Trim(RegKey) = "" And LicState = False Then
                    RegKey = SLic.RegistryLicenseCSV(Products.Timestamper)
                End If

                If Trim(RegKey) <> "" Then
                    If SLic.LicensedUser(RegKey, Products.unknown) > 0 Then LicState = True
                End If

                'check EnecSysMonitor
                If Trim(RegKey) = "" And LicState = False Then
                    RegKey = SLic.RegistryLicenseCSV(Products.EnecSysMonitor)
                End If

                If Trim(RegKey) <> "" Then
                    If SLic.LicensedUser(RegKey, Products.unknown) > 0 Then LicState = True
                End If

                'check TSA
                If Trim(RegKey) = "" And LicState = False Then
                    RegKey = SLic.RegistryLicenseCSV(Products.TSA)
                End If

                If Trim(RegKey) <> "" Then
                    If SLic.LicensedUser(RegKey, Products.unknown) > 0 Then LicState = True
                End If
            End If

            Err.Clear()
            Return LicState
        End Get
    End Property

    ''' <summary>
    ''' Reports the bitness of the current process, not of Windows: 64 when pointers are 8 bytes,
    ''' otherwise 32. The registry code uses it to choose between the native and the Wow6432Node
    ''' path under LocalMachine.
    ''' </summary>
    Public Function WindowsRunningMode() As Integer
        On Error Resume Next
        If IntPtr.Size = 8 Then
            Return 64
        End If
        Return 32
    End Function

    ''' <summary>
    ''' ASCII encoding turns non-ASCII characters into question marks before hashing, so such keys
    ''' collide with each other.
    ''' </summary>
    Private Shared Function MD5Hash(ByVal value As String) As Byte()

        On Error Resume Next

        Return MD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(value))

    End Function

    ''' <summary>
    ''' Returns Allways 32 bytes
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SHA256Hash(ByVal value As String) As Byte()
        ' Used nowhere else in this class. SHA256TruncatedHash below is the variant that shortens
        ' the digest to a key size.
        Using hashStrategy As SHA256 = SHA256.Create()
            Return hashStrategy.ComputeHash(Encoding.ASCII.GetBytes(value))
        End Using
    End Function

    ''' <summary>
    ''' Returns Allways 16 bytes
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SHA256TruncatedHash(ByVal value As String) As Byte()
        ' Keeps the first 16 of the 32 SHA-256 bytes so the result fits a two-key TripleDES key.
        ' On any failure it returns an empty array, which TripleDES rejects as a key, sending
        ' Decrypt to its fallback path.
        Try
            Using hashStrategy As SHA256 = SHA256.Create()
                Dim hashedBytes() As Byte = hashStrategy.ComputeHash(Encoding.ASCII.GetBytes(value))
                Dim truncatedBytes(15) As Byte
                Array.Copy(hashedBytes, truncatedBytes, 16)
                Return truncatedBytes
            End Using
        Catch ex As Exception
            Dim strErr As String = ""
            strErr = ex.Message
        End Try

        Return {}
    End Function

    ''' <summary>
    ''' Encrypts the ASCII bytes with TripleDES in ECB mode under the MD5 of the key and returns
    ''' Base64. This is the only format written by the RegistryLicenseCSV setter. With On Error
    ''' Resume Next, a failure returns an empty string.
    ''' </summary>
    Private Shared Function Encrypt(ByVal stringToEncrypt As String, Optional ByVal key As String = "69087cc2-3689-4d5f-a7a0-c569010c2122") As String
        On Error Resume Next
        Dim EncString As String = ""

        DES.Key = MD5Hash(key)
        DES.Mode = CipherMode.ECB
        Dim buffer() As Byte = Encoding.ASCII.GetBytes(stringToEncrypt)
        EncString = Convert.ToBase64String(DES.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length))

        Return EncString

    End Function

    ''' <summary>
    ''' Tries the MD5-derived key first and, if decoding or padding throws, the truncated SHA-256
    ''' key. If both attempts throw, it returns an empty string. The ciphertext must be valid Base64
    ''' or both attempts fail.
    ''' </summary>
    Private Shared Function Decrypt(ByVal encryptedString As String, Optional ByVal key As String = "69087cc2-3689-4d5f-a7a0-c569010c2122") As String
        Dim DecString As String = ""

        Try
            DES.Key = MD5Hash(key)
            DES.Mode = CipherMode.ECB
            Dim buffer() As Byte = Convert.FromBase64String(encryptedString)
            Return Encoding.ASCII.GetString(DES.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length))
        Catch ex As Exception
            'try new crypt 
            Try

                DES.Key = SHA256TruncatedHash(key)
                DES.Mode = CipherMode.ECB
                Dim buffer() As Byte = Convert.FromBase64String(encryptedString)
                Return Encoding.ASCII.GetString(DES.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length))
            Catch ex2 As Exception
            End Try
        End Try

        Return DecString
    End Function

    ''' <summary>
    ''' Shared convenience wrapper that builds an instance without the unlock string and forwards to
    ''' the instance property. Exceptions are swallowed, and the getter returns an empty string
    ''' instead of Nothing.
    ''' </summary>
    Public Shared Property Registry_LicenseCSV(ProductName As Products) As String
        Get
            Dim SLIC As New LicKey("")
            Dim Regkey As String = ""
            Try
                Regkey = SLIC.RegistryLicenseCSV(ProductName)
                SLIC = Nothing
            Catch ex2 As Exception

            End Try

            If Regkey Is Nothing Then Regkey = ""
            Return Regkey
        End Get
        Set(value As String)
            Dim SLic As New LicKey("")
            Try

                SLic.RegistryLicenseCSV(ProductName) = value
                SLic = Nothing
            Catch ex2 As Exception

            End Try

        End Set
    End Property

    ''' <summary>
    ''' Finds the encrypted key list for one product and returns it decrypted, or an empty string.
    ''' The value name is the padding-free Base32 of the product name. Reads go to CurrentUser
    ''' first, then LocalMachine, then CurrentUser again, each tried up to AllowedEvalDays times
    ''' with 1 ms pauses. The first non-empty value found is decrypted with GUID.
    ''' </summary>
    Public Property RegistryLicenseCSV(ProductName As Products) As String
        Get
            Dim DecCryptString As String = ""
            Dim BinKey As String = ""
            Dim PRODb As Byte() = {}
            Dim tstr2 As String = ""
            Dim i As Integer = 0
            Dim OutVal As String = ""

            'Get Cryptkey from registry
            'Decrypt it with GUID as key
            'check if we got the right one

            tstr2 = ProductName.ToString()

            ' Enum ToString never yields Nothing, so this guard and the one below only keep the
            ' empty-string checks simple.
            If tstr2 Is Nothing Then tstr2 = ""

            'get binary representation of the product name
            'so that we only have sigle byte characters for the keyvalue name in the registry
            PRODb = System.Text.Encoding.ASCII.GetBytes(tstr2)

            i = 0
            If tstr2 Is Nothing Then tstr2 = ""
            OutVal = ""
            DecCryptString = ""

            ' Products.unknown, or a name that produced no bytes, skips all registry access and
            ' returns an empty string.
            If ProductName <> Products.unknown And tstr2 <> "" And PRODb.Length > 0 Then
                ' Padding is stripped from the Base32 name so it matches the value names already
                ' in use.
                BinKey = Replace(Base32.ToBase32String(PRODb, True), "=", "") 'for legacy reasons

                tstr2 = ""
                If Not BinKey = "" Then

                    ' Ten attempts (i from 1 to AllowedEvalDays). An attempt ends the loop early
                    ' only when a non-empty value is read.
                    i = 1
                    Do
                        Try
                            Dim regKey2 As RegistryKey
                            ' OpenSubKey returns Nothing when the subkey is absent. The GetValue
                            ' call then throws, the Catch swallows it, and the next attempt
                            ' follows.
                            regKey2 = Registry.CurrentUser.OpenSubKey("Software\Selravio", False)
                            tstr2 = CType(regKey2.GetValue(BinKey), String)
                            regKey2 = Nothing
                            If tstr2 <> "" Then
                                Exit Do
                            Else
                                System.Threading.Thread.Sleep(1)
                            End If
                        Catch ex As Exception
                        End Try
                        i = i + 1
                    Loop Until i > LicKey.AllowedEvalDays

                    If tstr2 Is Nothing Then tstr2 = ""

                    ' LocalMachine is consulted only when CurrentUser had nothing.
                    If tstr2 = "" Then
                        i = 1
                        Do
                            ' A 32-bit process reads the plain path first and Wow6432Node second;
                            ' the 64-bit branch below reverses that order. Any exception resets
                            ' the value to empty so the retry loop continues.
                            If WindowsRunningMode() = 32 Then
                                Try
                                    Dim regKey2 As RegistryKey
                                    regKey2 = Registry.LocalMachine.OpenSubKey("Software\Selravio", False)
                                    tstr2 = Trim(CType(regKey2.GetValue(BinKey), String))
                                    regKey2 = Nothing
                                    If tstr2 Is Nothing Then tstr2 = ""
                                    If tstr2 = "" Then
                                        'alternative for Terminal concurrent running programs
                                        Dim regKey3 As RegistryKey
                                        regKey3 = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", False)
                                        tstr2 = Trim(CType(regKey3.GetValue(BinKey), String))
                                        regKey3 = Nothing
                                    End If
                                    If tstr2 Is Nothing Then tstr2 = ""
                                Catch ex As Exception
                                    tstr2 = ""
                                End Try
                            Else
                                Try
                                    'alternative for Terminal concurrent running programs
                                    Dim regKey3 As RegistryKey
                                    regKey3 = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", False)
                                    tstr2 = Trim(CType(regKey3.GetValue(BinKey), String))
                                    regKey3 = Nothing
                                    If tstr2 Is Nothing Then tstr2 = ""
                                    If tstr2 = "" Then
                                        Dim regKey2 As RegistryKey
                                        regKey2 = Registry.LocalMachine.OpenSubKey("Software\Selravio", False)
                                        tstr2 = Trim(CType(regKey2.GetValue(BinKey), String))
                                        regKey2 = Nothing
                                    End If
                                    If tstr2 Is Nothing Then tstr2 = ""
                                Catch ex As Exception
                                    tstr2 = ""
                                End Try
                            End If


                            If tstr2 <> "" Then
                                Exit Do
                            Else
                                System.Threading.Thread.Sleep(1)
                            End If
                            i = i + 1
                        Loop Until i > LicKey.AllowedEvalDays
                    End If

                    ' When the LocalMachine attempts also come back empty, CurrentUser is retried
                    ' for another ten attempts in the Else branch below.
                    If tstr2 Is Nothing Then
                        i = 1
                        Do
                            Try
                                Dim regKey As RegistryKey
                                regKey = Registry.CurrentUser.OpenSubKey("Software\Selravio", False)
                                tstr2 = CType(regKey.GetValue(BinKey), String)
                                regKey = Nothing
                                If tstr2 <> "" Then
                                    Exit Do
                                Else
                                    System.Threading.Thread.Sleep(1)
                                End If
                            Catch ex As Exception
                            End Try
                            i = i + 1
                        Loop Until i > LicKey.AllowedEvalDays
                    Else

                        If Trim(tstr2) = "" Then
                            i = 1
                            Do
                                Try
                                    Dim regKey As RegistryKey
                                    regKey = Registry.CurrentUser.OpenSubKey("Software\Selravio", False)
                                    tstr2 = CType(regKey.GetValue(BinKey), String)
                                    regKey = Nothing
                                    If tstr2 <> "" Then
                                        Exit Do
                                    Else
                                        System.Threading.Thread.Sleep(1)
                                    End If
                                Catch ex As Exception
                                End Try
                                i = i + 1
                            Loop Until i > LicKey.AllowedEvalDays
                        End If

                    End If

                    Try

                        If Trim(tstr2) = "" Then tstr2 = ""
                        If tstr2 Is Nothing Then tstr2 = ""

                        If tstr2 <> "" Then

                            Err.Clear()
                            ' Decrypt returns an empty string when neither key derivation works.
                            ' That empty result is treated the same as a missing value.
                            DecCryptString = Decrypt(tstr2, LicKey.GUID)

                            If Trim(DecCryptString) = "" Or Err.Number <> 0 Then DecCryptString = ""
                            If DecCryptString Is Nothing Then DecCryptString = ""

                            If DecCryptString <> "" Then
                                OutVal = DecCryptString
                            End If

                        End If

                    Catch ex As Exception

                    End Try
                End If
            End If

            ' OutVal stays empty unless decryption produced text, so callers never receive
            ' ciphertext.
            tstr2 = OutVal


            Return tstr2
        End Get

        Set(value As String)
            Dim EncryptedString As String
            Dim PRODb As Byte() = {}
            Dim tstr3 As String = ""
            Dim tstr2 As String = ""
            Dim i As Integer = 0

            Dim FullValName As String = ""
            Dim BinKey As String = ""
            Dim DecToken() As String
            Dim tb As Byte()
            Dim tstr4 As String
            Dim tmp As String()
            Dim fnd As Integer
            Dim DecData As SerialInf

            ' Merges new keys into the stored list for this product instead of replacing it.
            ' Entries that do not decode, or that belong to another product, are dropped. Tokens
            ' not already present are appended, and the whole list is re-encrypted and written
            ' back.
            If value Is Nothing Then value = ""
            DecToken = Split(Replace(value.ToUpper, " ", ""), ",")

            tstr2 = ProductName.ToString()

            'get binary representation of the product name
            'so that we only have sigle byte characters for the keyvalue name in the registry
            PRODb = System.Text.Encoding.ASCII.GetBytes(tstr2)

            BinKey = ""
            tstr3 = ""
            i = 0
            FullValName = ""
            tb = {}
            ' Reads the currently stored, decrypted list. Existing entries are kept, so this
            ' setter can add keys but never removes one.
            tstr4 = Me.RegistryLicenseCSV(ProductName)
            tmp = Split(Replace(value, " ", ""), ",")

            If tstr4 Is Nothing Then tstr4 = ""
            If value Is Nothing Then value = ""

            Try
                If tmp.Length > 0 Then
                    For i = LBound(tmp) To UBound(tmp)
                        ' DecryptSerial yields Serial 0 for a key that fails to decrypt or fails
                        ' its checksum, and for any key while the instance is not unlocked. Such
                        ' entries are blanked, as are keys whose LicenseProduct differs from
                        ' ProductName.
                        DecData = Me.DecryptSerial(tmp(i))
                        If DecData.Serial > 0 Then
                            If Me.LicenseProduct(tmp(i)) <> ProductName Then tmp(i) = ""
                        Else
                            tmp(i) = ""
                        End If
                    Next
                End If
            Catch ex As Exception
                ' If a step throws, the entry at the current index is blanked, and the loop is not
                ' resumed for the remaining entries.
                tmp(i) = ""
            End Try

            'check deleted things
            'check if we have the same keys in the same order of the old one without deleted keys

            Try
                value = Join(tmp, ",")
                'filter double commas
                For i = 1 To LicKey.AllowedEvalDays
                    ' Each pass shrinks runs of commas: with ten passes, A,,,,B becomes A,,B and
                    ' then A,B. Spaces are removed on the same pass.
                    value = Replace(value, ",,", ",")
                    value = Replace(value, " ", "")
                Next
            Catch ex As Exception

            End Try

            Try
                If value <> "" Then
                    DecToken = Split(Replace(value.ToUpper, " ", ""), ",")
                End If
            Catch ex As Exception
            End Try


            Try

                If DecToken.Length > 0 Then

                    For Each tstr3 In DecToken

                        tstr3 = Trim(tstr3.ToUpper)

                        If tstr3 <> "" Then
                            ' InStr is a substring test on the uppercased stored list, so a token
                            ' contained in text already stored is not appended. With K1,K2 stored,
                            ' the token K2 is skipped and K3 becomes K1,K2,K3.
                            fnd = InStr(tstr4.ToUpper, tstr3)
                            ' When the stored list was empty this produces a leading comma, which
                            ' the trimming loop below removes.
                            If fnd = 0 Then tstr4 = tstr4.ToUpper + "," + tstr3
                        End If

                    Next

                End If

            Catch ex As Exception

            End Try

            If tstr4 <> "" Then
                ' Up to three passes, each removing one trailing and one leading comma.
                For i = 1 To 3
                    Try
                        If Right(tstr4, 1) = "," Then
                            tstr4 = Left(tstr4, Len(tstr4) - 1)
                        End If

                        If Left(tstr4, 1) = "," Then
                            tstr4 = Right(tstr4, Len(tstr4) - 1)
                        End If

                    Catch ex As Exception
                    End Try
                Next
            End If

            If tstr4 <> "" Then
                BinKey = Replace(Base32.ToBase32String(PRODb, True), "=", "") 'for legacy reasons

                'all products crypted in one string
                Try
                    ' The whole list for the product is encrypted as one string with the default
                    ' GUID key, always in the MD5-keyed format.
                    EncryptedString = Encrypt(tstr4, LicKey.GUID)

                Catch ex As Exception
                    EncryptedString = ""
                End Try

                If EncryptedString <> "" Then
                    Try
                        ' OpenSubKey returns Nothing when the subkey does not exist, so the write
                        ' fails silently unless the subkey is already present.
                        Registry.CurrentUser.OpenSubKey("Software\Selravio", True).SetValue(BinKey, EncryptedString)
                    Catch ex As Exception

                    End Try

                    Try
                        ' LocalMachine is written only by an administrator or LocalSystem. The
                        ' path matches the first one the getter tries for the process's bitness.
                        If IsRunAsAdmin() Or IsSystem() Then
                            If WindowsRunningMode() = 32 Then
                                Registry.LocalMachine.OpenSubKey("Software\Selravio", True).SetValue(BinKey, EncryptedString)
                            Else
                                Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", True).SetValue(BinKey, EncryptedString)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If

            Err.Clear()

        End Set


    End Property


    Public ReadOnly Property CallingExeName() As String
        Get
            Return LiceHelper.CallingExeName
        End Get
    End Property



    ''' <summary>
    ''' Shared wrapper: builds an unlocked instance and returns its LicensedUser count, or 0 after a
    ''' swallowed error.
    ''' </summary>
    Public Shared ReadOnly Property Licensed_User(ByVal LicenseKeys_CSV As String, Optional ByVal ProductName As Products = Products.unknown) As Integer
        Get
            On Error Resume Next
            Dim SLIC As New LicKey("AltaVex")
            Dim IntCount As Integer

            IntCount = SLIC.LicensedUser(LicenseKeys_CSV, ProductName)
            SLIC = Nothing

            Err.Clear()
            Return IntCount
        End Get
    End Property


    ''' <summary>
    ''' Classifies a key, falling back to PlainHelper.DotNetLicenseKey when none is given. A host
    ''' executable whose name contains one of the listed product names is unlimited regardless of
    ''' key. Otherwise the summed user count decides: 1 to 24 is desktop, 25 to 998 is sdk, 999 and
    ''' more is unlimited, and 0 gives eval while the evaluation runs. A result below sdk is raised
    ''' to sdk when the key belongs to Products.ZUGFeRDsdk.
    ''' </summary>
    Public Shared ReadOnly Property License_Type(ByVal LicKey As String) As LicenseType
        Get
            On Error Resume Next

            Dim PI_Name As String
            Dim RetVal As LicenseType = LicenseType.none
            Dim RetValDesktop As LicenseType = LicenseType.none

            PI_Name = LCase(Trim(Calling_exe))


            If LicKey Is Nothing Then LicKey = ""

            If Trim(LicKey) = "" Then
                LicKey = PlainHelper.DotNetLicenseKey
            End If

            If LicKey <> "" Then
                Dim LicCheckFrameWork As New LicKey("AltaVex")

                If RetValDesktop <> LicenseType.unlimited Then
                    If InStr(LCase(PI_Name), "convert2pdfa") > 0 Then
                        RetValDesktop = LicenseType.unlimited
                    End If
                End If

                If RetValDesktop <> LicenseType.unlimited Then
                    If InStr(LCase(PI_Name), LCase("SelravioPDFViewer")) > 0 Then
                        RetValDesktop = LicenseType.unlimited
                    End If
                End If

                If RetValDesktop <> LicenseType.unlimited Then
                    If InStr(LCase(PI_Name), LCase("SelravioPDFEditor")) > 0 Then
                        RetValDesktop = LicenseType.unlimited
                    End If
                End If


                If RetValDesktop <> LicenseType.unlimited Then
                    If InStr(LCase(PI_Name), LCase("SelravioPDFEdit")) > 0 Then
                        RetValDesktop = LicenseType.unlimited
                    End If
                End If

                If RetValDesktop <> LicenseType.unlimited Then
                    If InStr(LCase(PI_Name), LCase("PDFViewer")) > 0 Then
                        RetValDesktop = LicenseType.unlimited
                    End If
                End If

                ' This eval mark can be overwritten below. During evaluation LicensedUser returns
                ' 9999, which is above 998, so the count branch yields unlimited.
                If RetValDesktop <> LicenseType.unlimited Then
                    If LicCheckFrameWork.IsEvalVersion Then
                        RetVal = LicenseType.eval
                    End If
                End If

                If RetValDesktop = LicenseType.unlimited Then
                    RetVal = LicenseType.unlimited
                Else
                    'Number of licensed users for this installation
                    Dim lUser As Integer

                    ' Products.unknown means no filter: LicensedUser counts only keys of the first
                    ' valid key's product.
                    lUser = LicCheckFrameWork.LicensedUser(LicKey, Products.unknown)

                    If lUser > 0 Then
                        If lUser < 25 Then
                            RetVal = LicenseType.desktop
                        Else
                            RetVal = LicenseType.sdk
                            If lUser > 998 Then
                                RetVal = LicenseType.unlimited
                            End If
                        End If
                    Else
                        If LicCheckFrameWork.IsEvalVersion Then
                            RetVal = LicenseType.eval
                        End If
                    End If

                End If

                ' Relies on the enum order: none, eval and desktop all compare below sdk.
                If RetVal < LicenseType.sdk Then
                    If LicCheckFrameWork.LicenseProduct(LicKey) = Products.ZUGFeRDsdk Then
                        RetVal = LicenseType.sdk
                    End If
                End If

                LicCheckFrameWork = Nothing
            Else

                ' With no key at all, only the executable-name check and the evaluation state can
                ' give a type other than none.
                If RetValDesktop <> LicenseType.unlimited Then
                    If InStr(LCase(PI_Name), "convert2pdfa") > 0 Then
                        RetValDesktop = LicenseType.unlimited
                    End If
                End If

                If RetValDesktop <> LicenseType.unlimited Then
                    If InStr(LCase(PI_Name), LCase("SelravioPDFViewer")) > 0 Then
                        RetValDesktop = LicenseType.unlimited
                    End If
                End If

                If RetValDesktop <> LicenseType.unlimited Then
                    If InStr(LCase(PI_Name), LCase("SelravioPDFEditor")) > 0 Then
                        RetValDesktop = LicenseType.unlimited
                    End If
                End If


                If RetValDesktop <> LicenseType.unlimited Then
                    If InStr(LCase(PI_Name), LCase("SelravioPDFEdit")) > 0 Then
                        RetValDesktop = LicenseType.unlimited
                    End If
                End If

                If RetValDesktop <> LicenseType.unlimited Then
                    If InStr(LCase(PI_Name), LCase("PDFViewer")) > 0 Then
                        RetValDesktop = LicenseType.unlimited
                    End If
                End If

                If RetValDesktop = LicenseType.unlimited Then
                    RetVal = LicenseType.unlimited
                Else
                    Dim LicCheckFrameWork As New LicKey("AltaVex")

                    If LicCheckFrameWork.IsEvalVersion Then
                        RetVal = LicenseType.eval
                    End If

                    LicCheckFrameWork = Nothing
                End If
            End If


            Err.Clear()
            Return RetVal
        End Get
    End Property

    ''' <summary>
    ''' Returns the product a key is licensed for, defaulting to PlainHelper.DotNetLicenseKey for an
    ''' empty key. The first key that resolves to a known product is stored there when nothing is
    ''' stored yet, so later empty-key calls reuse it.
    ''' </summary>
    Public Shared ReadOnly Property Licensed_Product(ByVal LicKey As String) As Products
        Get
            On Error Resume Next
            Dim Pname As Products

            Pname = Products.unknown


            If LicKey Is Nothing Then LicKey = ""
            If Trim(LicKey) = "" Then
                LicKey = PlainHelper.DotNetLicenseKey
            End If

            If LicKey <> "" Then
                Dim SLic As New LicKey("AltaVex")
                Dim LP As Products = Products.unknown
                LP = SLic.LicenseProduct(LicKey)
                Pname = LP

                If Trim(PlainHelper.DotNetLicenseKey) = "" Then
                    If LP <> Products.unknown Then
                        PlainHelper.DotNetLicenseKey = LicKey
                    End If
                End If

                SLic = Nothing
            End If
            Return Pname
        End Get
    End Property

    ''' <summary>
    ''' With an empty key the product is derived from the host executable's name: exact names enable
    ''' the instance and map to a product, and names containing a mail-related substring map to Mail
    ''' without enabling it. A non-empty key needs an enabled instance, must decode with Serial
    ''' above 0, and must pass LicenseValid.
    ''' </summary>
    Public ReadOnly Property LicenseProduct(ByVal LicKey As String) As Products
        Get
            On Error Resume Next
            Dim PI_Name As String


            PI_Name = Trim(LCase(CallingExeName))

            If Trim(LicKey) = "" Then
                Select Case PI_Name

                    Case LCase(Trim("Selravio_ZUGFeRD_GUI.exe"))
                        IsEnabled = True
                        Return Products.ZUGFeRD
                    Case LCase(Trim("SelravioPDFEdit.exe"))
                        IsEnabled = True
                        Return Products.PDFViewer
                    Case LCase(Trim("SelravioPDFViewer.exe"))
                        IsEnabled = True
                        Return Products.PDFViewer
                End Select


                If InStr(LCase(PI_Name), "aloahaworkflow") > 0 Then
                    Return Products.Mail
                End If

                If InStr(LCase(PI_Name), "aloahamail") > 0 Then
                    Return Products.Mail
                End If

                Return Products.unknown
            End If

            If Me.IsEnabled = False Then Return Products.unknown

            ' Decoding loads Serial as a side effect, and ProductID below reads that field.
            Dim Resv3 As SerialInf = DecryptSerial(LicKey)
            If Resv3.Serial > 0 Then

                ' LicenseValid can clear IsEnabled for a key issued too early. ProductID would
                ' then read 0, so an early return here is needed to report unknown consistently.
                If Me.LicenseValid(LicKey) = False Then
                    Return Products.unknown
                End If

                Return ProductID2ProductName(ProductID)
            Else
                Return Products.unknown
            End If
        End Get
    End Property

    ''' <summary>
    ''' Decides whether a key may run, in this order: blacklist, issue-year cutoff, evaluation
    ''' state, per-key cache, empty-key executable match, full decode with expiry, then the DNS
    ''' block list. A key that fails these steps is still accepted and cached as valid when the host
    ''' executable maps to a product.
    ''' </summary>
    Public ReadOnly Property LicenseValid(ByVal LicKey As String) As Boolean
        Get
            On Error Resume Next
            Dim DaysLeft As Long = 0
            Dim RetVal As Boolean
            Dim SerialStr As String = ""

            If LicKey Is Nothing Then LicKey = ""
            If LicenseValidKey Is Nothing Then LicenseValidKey = ""

            RetVal = False

            If Not Me.IsKeyBlacklisted(LicKey) Then
                ' IssueDate reads the Serial loaded before this call. Callers therefore set
                ' KeyCode or decode this key first, as LicensedUser and LicenseProduct do; when
                ' the instance is disabled it is BaseDate.
                Dim KeyIssueDate As Date = IssueDate
                Dim TooOld As Boolean = False

                If KeyIssueDate.Year > 2010 Then
                    If Not Me.IsKeyWhitelisted(LicKey) Then
                        Dim ExeName As String = CallingExeName
                        ' Processes whose names contain the IIS worker, IIS service or
                        ' service-host names are exempt from the issue-year cutoff, and so are
                        ' whitelisted keys.
                        If Not ExeName.ToLower.Contains("w3wp") And Not ExeName.ToLower.Contains("w3svc") And Not ExeName.ToLower.Contains("svchost") Then
                            If KeyIssueDate.Year < 2017 Then
                                TooOld = True
                            End If
                        End If
                    End If
                End If

                ' A key issued before the cutoff year also disables the instance, so later getters
                ' on it return zeros.
                If TooOld Then
                    RetVal = False
                    LicenseValidCache = False
                    IsEnabled = False
                Else
                    ' During evaluation any key, even an empty one, is valid without decoding.
                    If IsEvalVersion Then
                        RetVal = True
                    Else
                        ' The cache stores the key uppercased and without spaces, so the
                        ' comparison uppercases and trims both sides.
                        If Trim(LicKey) <> "" And Trim(LicenseValidKey) <> "" And Trim(LicKey.ToUpper) = Trim(LicenseValidKey.ToUpper) Then
                            RetVal = LicenseValidCache
                        Else
                            If Trim(LicKey) = "" Then
                                If LicenseProduct("") <> Products.unknown Then
                                    RetVal = True
                                    IsEnabled = True
                                End If
                            Else
                                If Not IsEnabled Then
                                    RetVal = False
                                Else
                                    LicKey = Replace(Trim(LicKey), " ", "").ToUpper
                                    If LicKey = "" Then
                                        RetVal = False
                                    Else
                                        ' Setting KeyCode decodes the key into Serial. The chain
                                        ' below then needs every field to be non-zero: serial
                                        ' number, product, users, OptVal and issue day.
                                        KeyCode = LicKey.ToUpper
                                        If SerialNo > 0 Then
                                            SerialStr = CStr(SerialNo)
                                            If ProductID > 0 Then
                                                If ProductUsers > 0 Then
                                                    If OptValue > 0 Then
                                                        If IssueValue > 0 Then
                                                            ' Days from now until BaseDate plus OptVal. With
                                                            ' OptVal 300 and today at day 310 this is -10, so
                                                            ' the key has expired.
                                                            DaysLeft = DateDiff(DateInterval.Day, Now, DateAdd(DateInterval.Day, Serial.OptVal, BaseDate), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

                                                            ' An OptVal above 3650 does not expire. With OptVal
                                                            ' 4000 and today at day 4100, DaysLeft -100 is
                                                            ' replaced by 3650 and the key passes.
                                                            If DaysLeft < 0 Then
                                                                If Serial.OptVal > 3650 Then
                                                                    DaysLeft = 3650
                                                                End If
                                                            End If

                                                            If DaysLeft > -1 Then
                                                                RetVal = True
                                                                LicenseValidCache = True
                                                                LicenseValidKey = LicKey
                                                                ' Broadcasts the serial number joined to the DNS
                                                                ' host name. The 99 ms pause comes before the
                                                                ' block-list lookup.
                                                                BroadcastInfo(SerialStr & "_" & LiceHelper.HostNameDNS)
                                                                System.Threading.Thread.Sleep(99)
                                                                ' The block list is queried by serial number, not by
                                                                ' the key text. A block overrides the validity just
                                                                ' cached.
                                                                If LicenseBlocked(SerialStr) Then
                                                                    RetVal = False
                                                                    LicenseValidCache = False
                                                                    LicenseValidKey = LicKey
                                                                End If
                                                            Else
                                                                RetVal = False
                                                                LicenseValidCache = False
                                                                LicenseValidKey = LicKey
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ' Fallback for keys that failed above: a recognised host executable
                            ' makes the check pass and caches this key as valid.
                            If Not RetVal Then
                                If LicenseProduct("") <> Products.unknown Then
                                    RetVal = True
                                    IsEnabled = True
                                    LicenseValidCache = True
                                    LicenseValidKey = LicKey
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            Err.Clear()
            Return RetVal
        End Get
    End Property

    ''' <summary>
    ''' Forwards to LiceHelper.DoBroadcast. Any failure is cleared so validation continues.
    ''' </summary>
    Private Sub BroadcastInfo(ByVal BroadCast_Info As String)
        On Error Resume Next
        LiceHelper.DoBroadcast(BroadCast_Info)
        Err.Clear()
    End Sub

    Private ReadOnly Property LicenseBlocked(ByVal LicKey As String) As Boolean
        Get
            On Error Resume Next
            Dim DnsReply As String = ""
            Dim RetVal As Boolean
            Dim DnsZone As String = ""

            RetVal = False
            ' Spaces are removed and the text uppercased, so the cache comparisons and the DNS
            ' label use one canonical form.
            LicKey = Replace(Trim(LicKey), " ", "").ToUpper

            If IsEvalVersion Then
                RetVal = False
            Else
                If Trim(LicKey) <> "" And Trim(LicenseBlockedKey) <> "" And Trim(LicKey.ToUpper) = Trim(LicenseBlockedKey.ToUpper) Then
                    RetVal = LicenseBlockedCache
                Else
                    If LiceHelper.LastDNSKeyTested <> "" And LiceHelper.LastDNSKeyTested.ToUpper = LicKey.ToUpper Then
                        RetVal = LiceHelper.LastDNSKeyResult
                    Else
                        If Trim(LicKey) <> "" Then
                            DnsZone = DNSLookup("bl.licensing.example")
                            ' An unresolvable zone (for example, no network) leaves RetVal False,
                            ' so an offline machine is never reported as blocked.
                            If DnsZone <> "" Then
                                DnsReply = DNSLookup(LicKey & ".bl.licensing.example")
                                If DnsReply = "127.0.0.2" Then
                                    RetVal = True
                                End If
                            End If
                        End If

                        ' Both caches are written even for an empty key, so repeated empty queries
                        ' also skip the DNS lookup.
                        LiceHelper.LastDNSKeyTested = LicKey
                        LicenseBlockedKey = LicKey
                        LiceHelper.LastDNSKeyResult = RetVal
                        LicenseBlockedCache = RetVal
                    End If
                End If
            End If

            Err.Clear()
            Return RetVal
        End Get
    End Property

    ''' <summary>
    ''' Key text and decoded structure of the last DecryptSerial call. The structure is reused only
    ''' when it held a serial above 0.
    ''' </summary>
    Private LastDecryptedSerial As String = ""
    Private LastDecrypedSerialStructure As SerialInf = New SerialInf

#Region "privateFunctions"

    ''' <summary>
    ''' Returns whatever LiceHelper.DNSLookup returns for the name. LicenseBlocked compares that
    ''' result with an empty string and with a loopback address.
    ''' </summary>
    Public ReadOnly Property DNSLookup(ByVal HostName As String) As String
        Get
            On Error Resume Next
            Return LiceHelper.DNSLookup(HostName)
        End Get
    End Property

    ''' <summary>
    ''' Subscribed by every constructor to the domain's UnhandledException event. It only clears
    ''' Err; an unhandled exception still ends the process.
    ''' </summary>
    Public Sub MyHandler(sender As Object, args As UnhandledExceptionEventArgs)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Only the unlock string, matched trimmed and case-insensitively, enables the instance and
    ''' derives SecretKey. Any other argument leaves a disabled instance whose getters return zeros.
    ''' </summary>
    Public Sub New(Optional ByVal TodayDateString As String = "")
        Dim tstr As String = ""

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler

        If SecretSalt = "" Then SecretSalt = "AltaVex"
        If ProductClass = "" Then ProductClass = "Selravio"

        If LCase(Trim(TodayDateString)) = LCase(Trim("AltaVex")) Then
            IsEnabled = True
        Else
            IsEnabled = False
        End If

        Serial = New SerialInf
        Serial.Serial = 0
        Serial.ProdID = 0
        Serial.OptVal = 0
        Serial.UserCount = 0
        Serial.CheckSum = 0
        ' IsEnabled is set above before this line, because TodayDays returns 0 for a disabled
        ' instance.
        Serial.IssueDate = Me.TodayDays

        If IsEnabled Then
            ' The salt and product class repeated three times. A 7-character salt and an
            ' 8-character class give 45 characters, which GenKey cuts to the first 32 for a
            ' 256-bit key.
            tstr = SecretSalt + ProductClass + SecretSalt + ProductClass + SecretSalt + ProductClass
            SecretKey = GenKey(tstr, 256)
        End If

        Err.Clear()
    End Sub
#End Region


#Region "PublicProperties"
    ''' <summary>
    ''' Whole days from BaseDate to today for an enabled instance. CUShort throws an
    ''' OverflowException if the count leaves 0 to 65535, for example when the clock is set before
    ''' BaseDate.
    ''' </summary>
    Public ReadOnly Property TodayDays As UInt16
        Get
            If IsEnabled Then
                Return CUShort(DateDiff(DateInterval.Day, BaseDate, Now(), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property RandomUINT16 As UInt16
        Get
            On Error Resume Next
            Dim roundingRand As New Random
            Dim Tev As UInt16
            ' Random.Next excludes its upper bound, so results range from 1 to 65534 and are never
            ' 0.
            Tev = CType(roundingRand.Next(1, 65535), UInt16)
            roundingRand = Nothing

            Return Tev
        End Get
    End Property

    Public ReadOnly Property Integer2BinString(ByVal InputNumber As Integer) As String
        Get
            On Error Resume Next
            Return LiceHelper.Integer2BinString(InputNumber)
        End Get
    End Property

    Public ReadOnly Property Binary2Integer(ByVal BinString As String) As Integer
        Get
            On Error Resume Next
            Return LiceHelper.Binary2Integer(BinString)
        End Get
    End Property

    ''' <summary>
    ''' Maps the product ID stored in a serial to the enum. Only 11 to 23 are defined, and 0 or any
    ''' other number gives unknown. The inverse of ProductName2ProductID.
    ''' </summary>
    Public ReadOnly Property ProductID2ProductName(ByVal ProductID As Integer) As Products
        Get
            On Error Resume Next
            Dim PRD As Products = Products.unknown

            Select Case ProductID

                Case Is = 0
                    PRD = Products.unknown
                Case Is = 11
                    PRD = Products.ZUGFeRD
                Case Is = 12
                    PRD = Products.ZUGFeRDsdk
                Case Is = 13
                    PRD = Products.HyperV
                Case Is = 14
                    PRD = Products.PDFCrypter
                Case Is = 15
                    PRD = Products.secureZIP
                Case Is = 16
                    PRD = Products.Mail
                Case Is = 17
                    PRD = Products.PDFViewer
                Case Is = 18
                    PRD = Products.Timestamper
                Case Is = 19
                    PRD = Products.SSLMapper
                Case Is = 20
                    PRD = Products.EnecSysMonitor
                Case Is = 21
                    PRD = Products.TSA
                Case Is = 22
                    PRD = Products.CMSSigner
                Case Is = 23
                    PRD = Products.SmartLogin
                Case Else
                    PRD = Products.unknown
            End Select

            Return PRD
        End Get
    End Property

    ''' <summary>
    ''' Reads the first-run day count from CurrentUser and LocalMachine, under the Software key with
    ''' GUID as value name, and writes today's count wherever it is missing or 0 (LocalMachine only
    ''' when elevated). The earlier of the two days is copied to the other location. Evaluation
    ''' lasts while today is within AllowedEvalDays of that day. First run on day 3000 gives True
    ''' through day 3010 and False from day 3011.
    ''' </summary>
    Public ReadOnly Property IsEvalVersion() As Boolean
        Get
            Dim regKey As RegistryKey

            Dim EvalDayDiffUser As Integer
            Dim EvalDayDiffMachine As Integer
            Dim EvalDiff As Integer
            Dim EvalDate As Integer
            Dim EvalState As Boolean = False

            ' Today's offset from BaseDate in days. It is the value written on first run and the
            ' reference for the difference below.
            EvalDate = CInt(DateDiff(DateInterval.Day, BaseDate, Now(), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))


            EvalDayDiffUser = 0
            EvalDayDiffMachine = 0
            EvalDiff = 0
            EvalState = False

            ' Once computed, the answer is fixed for the life of this instance, even if the day
            ' changes.
            If Trim(IsEvalCache) = "true" Or Trim(IsEvalCache) = "false" Then
                If Trim(IsEvalCache) = "true" Then EvalState = True Else EvalState = False
                Return EvalState
            End If

            Err.Clear()
            Try

                regKey = Registry.CurrentUser.OpenSubKey("Software", False)
                EvalDayDiffUser = CInt(regKey.GetValue(LicKey.GUID))
                ' A missing value converts to 0, which counts as not yet set, so today's count is
                ' written.
                If Err.Number <> 0 Or EvalDayDiffUser = 0 Then

                    EvalDayDiffUser = EvalDate

                    regKey = Registry.CurrentUser.OpenSubKey("Software", True)
                    regKey.SetValue(LicKey.GUID, EvalDayDiffUser)

                End If
            Catch ex As Exception
                EvalDayDiffUser = 0
            End Try

            Try

                regKey = Registry.LocalMachine.OpenSubKey("Software", False)
                EvalDayDiffMachine = CInt(regKey.GetValue(LicKey.GUID))
                If Err.Number <> 0 Or EvalDayDiffMachine = 0 Then

                    EvalDayDiffMachine = EvalDate

                    'write to entries if isrunasadmin
                    If IsSystem() = True Or IsRunAsAdmin() Then
                        regKey = Registry.LocalMachine.OpenSubKey("Software", True)
                        regKey.SetValue(LicKey.GUID, EvalDayDiffMachine)
                    End If

                End If
            Catch ex As Exception
                EvalDayDiffMachine = 0
            End Try

            Try

                ' The smaller, meaning earlier, first-run day wins. Deleting only one of the two
                ' values therefore does not restart the evaluation.
                If EvalDayDiffUser < EvalDayDiffMachine Then
                    EvalDayDiffMachine = EvalDayDiffUser
                    If IsSystem() = True Or IsRunAsAdmin() Then
                        regKey = Registry.LocalMachine.OpenSubKey("Software", True)
                        regKey.SetValue(LicKey.GUID, EvalDayDiffUser)
                    End If
                End If
            Catch ex As Exception

            End Try

            Try

                If EvalDayDiffMachine < EvalDayDiffUser Then
                    EvalDayDiffUser = EvalDayDiffMachine
                    regKey = Registry.CurrentUser.OpenSubKey("Software", True)
                    regKey.SetValue(LicKey.GUID, EvalDayDiffMachine)
                End If
            Catch ex As Exception

            End Try

            Try

                ' Math.Abs means a clock moved back more than AllowedEvalDays before the first-run
                ' day also ends the evaluation.
                EvalDiff = Math.Abs(EvalDate - EvalDayDiffUser)
            Catch ex As Exception

            End Try

            If EvalDiff < LicKey.AllowedEvalDays + 1 Then
                EvalState = True
                IsEvalCache = "true"
            Else
                EvalState = False
                IsEvalCache = "false"
            End If

            Return EvalState

        End Get

    End Property

#End Region

#Region "Privatefunctions"

    ''' <summary>
    ''' True only when the process runs as the LocalSystem account. Any exception reports False.
    ''' </summary>
    Public Function IsSystem() As Boolean
        Dim RetVal As Boolean
        RetVal = False
        Try
            Dim identity = WindowsIdentity.GetCurrent()
            Dim principal = New WindowsPrincipal(identity)

            If identity.IsSystem Then
                Return True
            Else
                RetVal = False
            End If
        Catch ex As Exception
            RetVal = False
        End Try

        Return RetVal
    End Function


    ''' <summary>
    ''' Membership of the current Windows identity in the built-in Administrators role. It decides,
    ''' together with IsSystem, whether LocalMachine values are written.
    ''' </summary>
    Friend Function IsRunAsAdmin() As Boolean
        On Error Resume Next
        Dim identity = WindowsIdentity.GetCurrent()
        Dim principal = New WindowsPrincipal(identity)

        ' Check for Power User or Admin.
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function


    ''' <summary>
    ''' Sums UserCount over the valid, distinct keys in a comma, space or line-break separated list.
    ''' During evaluation it returns 9999. When no product is given, the first valid key fixes the
    ''' product and later keys must match it. For example, with A of product X holding 5 users and B
    ''' of product Y holding 3, the result is 5.
    ''' </summary>
    Public ReadOnly Property LicensedUser(ByVal LicenseKeys_CSV As String, Optional ByVal ProductName As Products = Products.unknown) As Integer
        Get
            On Error Resume Next
            Dim Spl() As String = {}
            Dim LK As String = ""
            Dim TmpEnabled As Boolean
            TmpEnabled = Me.IsEnabled
            Dim RetVal As Integer
            Dim LicCount As Integer = 0
            Dim i As Integer = 0
            Dim c As Integer = 0

            If IsEvalVersion Then
                RetVal = 9999
            Else

                RetVal = 0

                'remove spaces and new lines!!!
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, " ", ""))
                ' Hyphens are removed together with spaces, so grouped key notation and the plain
                ' form compare equal. Line breaks become commas, and doubled commas are collapsed.
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, "-", ""))
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, vbCr, ","))
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, vbLf, ","))
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))

                ' Up to three passes, each removing one trailing and one leading comma.
                For i = 1 To 3
                    If Right(LicenseKeys_CSV, 1) = "," Then
                        LicenseKeys_CSV = Left(LicenseKeys_CSV, Len(LicenseKeys_CSV) - 1)
                    End If

                    If Left(LicenseKeys_CSV, 1) = "," Then
                        LicenseKeys_CSV = Right(LicenseKeys_CSV, Len(LicenseKeys_CSV) - 1)
                    End If
                Next

                ' Shared cache in LiceHelper: the same normalised list, compared uppercase,
                ' returns the last positive count without decoding again. A cached 0 is never
                ' reused.
                If Trim(LiceHelper.LastLicenseKeysCSV.ToUpper) <> "" And Trim(LicenseKeys_CSV.ToUpper) <> "" And Trim(LiceHelper.LastLicenseKeysCSV.ToUpper) = Trim(LicenseKeys_CSV.ToUpper) And LiceHelper.LastLicenseKyesCSVCount > 0 Then
                    RetVal = LiceHelper.LastLicenseKyesCSVCount
                Else

                    ' Decoding needs an enabled instance. The caller's setting is saved in
                    ' TmpEnabled and restored after the loop.
                    Me.IsEnabled = True 'for key checking


                    If LicenseKeys_CSV <> "" Then
                        Spl = Split(LicenseKeys_CSV, ",")

                        If Spl.Length = 0 Then
                            Array.Resize(Spl, 1)
                            Spl(0) = LicenseKeys_CSV
                        End If

                        Err.Clear()

                        If Spl.Length > 0 Then

                            If Spl.Length > 1 Then
                                c = 0

                                'for duplicate keys(should not happen)
                                For Each LK In Spl

                                    If Trim(LK) <> "" Then
                                        If c + 1 <= Spl.Length Then
                                            ' For entry c, every later entry equal to it (trimmed,
                                            ' case-insensitive) is blanked, so a repeated key
                                            ' counts once.
                                            For i = c + 1 To Spl.Length
                                                If i <= Spl.Length - 1 Then
                                                    If Spl(i) <> "" Then
                                                        If Trim(Spl(i).ToUpper) = Trim(LK.ToUpper) Then
                                                            Spl(i) = ""
                                                        End If
                                                    End If
                                                Else
                                                    Exit For
                                                End If
                                            Next
                                        End If

                                    End If
                                    c = c + 1
                                Next
                            End If

                            Err.Clear()

                            If Spl(0) <> "" Then
                                If Err.Number = 0 Then

                                    For Each LK In Spl

                                        LK = Trim(LK)

                                        If LK <> "" Then

                                            ' Loads Serial for this key before LicenseProduct and
                                            ' LicenseValid run, because LicenseValid reads
                                            ' IssueDate from Serial.
                                            Me.KeyCode = LK

                                            If ProductName <> Products.unknown Then

                                                ' With a product filter, the key must belong to that
                                                ' product and be valid; otherwise it is dropped.
                                                If Me.LicenseProduct(LK) = ProductName Then
                                                    If Me.LicenseValid(LK) = False Then
                                                        LK = ""
                                                    End If
                                                Else
                                                    LK = ""
                                                End If

                                            End If

                                            If LK <> "" Then

                                                Me.KeyCode = LK

                                                If Me.LicenseValid(LK) Then

                                                    If ProductName = Products.unknown Then
                                                        ' The first valid key fixes ProductName. From the
                                                        ' next key on, the filter branch above applies, so
                                                        ' later keys of other products are skipped.
                                                        ProductName = Me.LicenseProduct(LK)
                                                    End If

                                                    If ProductName <> Products.unknown Then
                                                        Me.KeyCode = LK
                                                        ' Reads Serial.UserCount directly, so the count does
                                                        ' not depend on IsEnabled at this point.
                                                        LicCount = LicCount + Me.Serial.UserCount
                                                        LiceHelper.LastLicenseKeysCSV = LicenseKeys_CSV.ToUpper
                                                        ' The cache is updated after each counted key. It
                                                        ' ends holding the full total for this list.
                                                        LiceHelper.LastLicenseKyesCSVCount = LicCount
                                                    End If

                                                End If

                                            End If
                                        End If
                                    Next
                                End If
                            End If

                        End If
                    End If

                    Me.IsEnabled = TmpEnabled
                    RetVal = LicCount
                End If
            End If

            Err.Clear()
            Return RetVal
        End Get
    End Property

    ''' <summary>
    ''' Inverse of ProductID2ProductName. These IDs are what a serial stores, not the enum's own
    ''' values.
    ''' </summary>
    Public ReadOnly Property ProductName2ProductID(ByVal ProductName As Products) As Integer
        Get
            On Error Resume Next
            Dim ProdID As Integer = 0

            Select Case ProductName
                Case Is = Products.unknown
                    ProdID = 0
                Case Is = Products.ZUGFeRD
                    ProdID = 11
                Case Is = Products.ZUGFeRDsdk
                    ProdID = 12
                Case Is = Products.HyperV
                    ProdID = 13
                Case Is = Products.PDFCrypter
                    ProdID = 14
                Case Is = Products.secureZIP
                    ProdID = 15
                Case Is = Products.Mail
                    ProdID = 16
                Case Is = Products.PDFViewer
                    ProdID = 17
                Case Is = Products.Timestamper
                    ProdID = 18
                Case Is = Products.SSLMapper
                    ProdID = 19
                Case Is = Products.EnecSysMonitor
                    ProdID = 20
                Case Is = Products.TSA
                    ProdID = 21
                Case Is = Products.CMSSigner
                    ProdID = 22
                Case Is = Products.SmartLogin
                    ProdID = 23
                Case Else
                    ProdID = 0
            End Select

            Err.Clear()

            Return ProdID
        End Get
    End Property


    ''' <summary>
    ''' Converts the serial product ID, not the enum value, with LiceHelper.Integer2BinString.
    ''' </summary>
    Public ReadOnly Property Product2BitMask(ByVal ProductName As Products) As String
        Get
            On Error Resume Next
            Return LiceHelper.Integer2BinString(ProductName2ProductID(ProductName))
        End Get
    End Property

    Public ReadOnly Property BitMask2ProductID(ByVal ProductBitMask As String) As Integer
        Get
            On Error Resume Next
            ' Spaces are removed before the conversion, so a bit mask written in groups is
            ' accepted.
            ProductBitMask = Replace(ProductBitMask, " ", "")
            Return LiceHelper.Binary2Integer(ProductBitMask)
        End Get
    End Property

#End Region

#Region "propertyDefinitions"

    ''' <summary>
    ''' Six UInt16 fields marshalled in declaration order into 12 bytes by SerialToBA and
    ''' BAToSerial. Reordering, resizing or adding a field changes the byte layout, and existing key
    ''' codes would no longer decode.
    ''' </summary>
    <Serializable()> Public Structure SerialInf
        Dim ProdID As UInt16
        Dim Serial As UInt16
        Dim OptVal As UInt16
        Dim UserCount As UInt16
        Dim CheckSum As UInt16
        Dim IssueDate As UInt16
    End Structure

#End Region

#Region "PropertiesClassLevel"
    ''' <summary>
    ''' The getter returns 0 while the instance is disabled, but the setter writes Serial
    ''' regardless.
    ''' </summary>
    Public Property SerialNo As UInt16
        Get
            On Error Resume Next
            If IsEnabled Then
                Return Serial.Serial
            Else
                Return 0
            End If
        End Get
        Set(value As UInt16)
            Err.Clear()

            Serial.Serial = value
        End Set
    End Property

    Public Property ProductID As UInt16
        Get
            On Error Resume Next
            If IsEnabled Then
                Return Serial.ProdID
            End If
            Return 0
        End Get
        Set(value As UInt16)
            Serial.ProdID = value
        End Set
    End Property


    Public Property ProductUsers() As UInt16
        Get
            On Error Resume Next
            If IsEnabled Then
                Return Serial.UserCount
            End If
            Return 0
        End Get
        Set(value As UInt16)
            Serial.UserCount = value
        End Set
    End Property

    ''' <summary>
    ''' OptVal serves both as the expiry day count (ExpDate, LicenseValid) and as the bit field for
    ''' OptionEnabled, SetOption and UnsetOption. Both readings share the same 16 bits.
    ''' </summary>
    Public Property OptValue() As UInt16
        Get
            On Error Resume Next
            If IsEnabled Then
                Return Serial.OptVal
            End If
            Return 0
        End Get
        Set(value As UInt16)
            On Error Resume Next
            Serial.OptVal = value
        End Set
    End Property

    Public ReadOnly Property IssueValue() As UInt16
        Get
            On Error Resume Next
            If IsEnabled Then
                Return Serial.IssueDate
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The getter encrypts the current Serial into a key code, or returns an empty string when
    ''' disabled. The setter decodes a key code into Serial; an undecodable key leaves zeroed fields
    ''' with today's issue day.
    ''' </summary>
    Public Property KeyCode() As String
        Get
            On Error Resume Next
            If Me.IsEnabled Then
                Return CryptSerial()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            On Error Resume Next

            Serial = DecryptSerial(value)
            Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Replaces the salt and recomputes SecretKey the same way the constructor does. An empty value
    ''' falls back to the default salt. Keys encrypted under one salt do not decode under another.
    ''' </summary>
    Public WriteOnly Property Salt() As String
        Set(ByVal value As String)
            On Error Resume Next
            Dim tstr As String = ""

            If ProductClass = "" Then ProductClass = "Selravio"
            SecretSalt = value
            If SecretSalt = "" Then SecretSalt = "AltaVex"
            tstr = SecretSalt + ProductClass + SecretSalt + ProductClass + SecretSalt + ProductClass

            SecretKey = GenKey(tstr, 256)

            Err.Clear()
        End Set

    End Property

    ''' <summary>
    ''' BaseDate plus the serial's issue-day count, or BaseDate itself while disabled.
    ''' </summary>
    Public ReadOnly Property IssueDate() As Date
        Get
            On Error Resume Next

            If IsEnabled Then
                Return DateAdd(DateInterval.Day, Serial.IssueDate, BaseDate)
            End If

            Return BaseDate

        End Get
    End Property

    ''' <summary>
    ''' The getter gives BaseDate plus OptVal days, or BaseDate while disabled. The setter stores
    ''' the day count from BaseDate, so 365 days after BaseDate stores 365. A date before BaseDate,
    ''' or more than 65535 days after it, makes the conversion fail; On Error Resume Next then
    ''' continues with DDS at 0, so OptVal becomes 0.
    ''' </summary>
    Public Property ExpDate() As Date
        Get
            On Error Resume Next

            If IsEnabled Then
                Return DateAdd(DateInterval.Day, Serial.OptVal, BaseDate)
            End If

            Return BaseDate

        End Get
        Set(ByVal value As Date)
            On Error Resume Next
            Dim DDS As UInt16
            Dim ArgEx As ArgumentException

            DDS = CType(DateDiff(DateInterval.Day, BaseDate, value, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), UInt16)

            If DDS <= UInt16.MaxValue Then

                Serial.OptVal = DDS
            Else

                ArgEx = New ArgumentException("Date out of range")
                Throw (ArgEx)

            End If
        End Set
    End Property

    ''' <summary>
    ''' Tests bit OptNo minus 1 of OptVal. With OptVal 5 (binary 101), options 1 and 3 are on and
    ''' option 2 is off. OptNo outside 1 to 16 returns Nothing, which reads as False.
    ''' </summary>
    Public Function OptionEnabled(ByVal OptNo As Integer) As Boolean
        On Error Resume Next
        Dim Bstate As UInt16

        If OptNo > 0 And OptNo <= 16 Then

            Bstate = (CType((Serial.OptVal >> ((OptNo - 1) And &HF)) And 1, UInt16))

            If Bstate > 0 Then Return True Else Return False

        Else
            Err.Clear()
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Sets bit OptNo minus 1. OptVal 5 with SetOption(2) becomes 7. OptNo outside 1 to 16 changes
    ''' nothing.
    ''' </summary>
    Public Sub SetOption(ByVal OptNo As Integer)
        On Error Resume Next
        Dim rVal As UInt16

        If OptNo > 0 And OptNo <= 16 Then
            rVal = (CType(1 << (OptNo - 1), UInt16))
            Serial.OptVal = (CType(Serial.OptVal Or rVal, UInt16))
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Clears bit OptNo minus 1 by ANDing with the inverted mask. OptVal 7 with UnsetOption(1)
    ''' becomes 6.
    ''' </summary>
    Public Sub UnsetOption(ByVal OptNo As Integer)
        On Error Resume Next

        Dim rVal As UInt16

        If OptNo > 0 And OptNo <= 16 Then
            rVal = (CType(1 << (OptNo - 1), UInt16))
            rVal = CType(Not rVal, UInt16)
            Serial.OptVal = (CType(Serial.OptVal And rVal, UInt16))
        End If

        Err.Clear()
    End Sub

#End Region

#Region "Coding"

    ''' <summary>
    ''' Turns Serial into a key code: SerialToBA adds the checksum, the bytes are Rijndael-encrypted
    ''' with SecretKey through LicenceEncryption, and the result is written as Base32. It returns an
    ''' empty string when disabled or when any step throws.
    ''' </summary>
    Private Function CryptSerial() As String
        If Me.IsEnabled Then
            Try
                Dim tstr As String
                Dim bva() As Byte = {}
                bva = SerialToBA(Serial)

                Dim myAlgorithm As New LicenceEncryption.Symmetric(LicenceEncryption.Symmetric.Provider.Rijndael, True)
                Dim myKey As New LicenceEncryption.Data(SecretKey)
                Dim myData As LicenceEncryption.Data
                Dim myCryptData As LicenceEncryption.Data
                myData = New LicenceEncryption.Data(bva)
                myCryptData = myAlgorithm.Encrypt(myData, myKey)
                tstr = myCryptData.ToBase32()
                Return tstr
            Catch ex As Exception
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Decodes a key code back into a SerialInf and also stores it in Serial. Base32 text is
    ''' Rijndael-decrypted with SecretKey and laid out by BAToSerial. The structure is accepted only
    ''' if its checksum matches. Otherwise, and whenever the instance is disabled, the result is all
    ''' zeros with today's issue day.
    ''' </summary>
    Private Function DecryptSerial(ByVal KeyCode As String) As SerialInf
        Dim i2 As UInt16 = 0
        Dim bva() As Byte
        Dim res As New SerialInf
        Dim SI As SerialInf
        Dim UsePrevDecryption As Boolean = False

        res.OptVal = New UInt16
        res.ProdID = New UInt16
        res.Serial = New UInt16
        res.UserCount = New UInt16
        res.CheckSum = New UInt16
        res.IssueDate = Me.TodayDays

        If Me.IsEnabled Then
            Err.Clear()

            ' A repeated key reuses the stored decode, but only when that decode had Serial above
            ' 0. A key that failed before is therefore decoded again.
            If Me.LastDecryptedSerial <> "" Then
                If Me.LastDecryptedSerial.ToUpper = KeyCode.ToUpper Then
                    If Me.LastDecrypedSerialStructure.Serial > 0 Then
                        If Err.Number = 0 Then
                            UsePrevDecryption = True
                        End If
                    End If
                End If
            End If

            If UsePrevDecryption Then
                SI = LastDecrypedSerialStructure
                Serial = LastDecrypedSerialStructure
                Return Me.LastDecrypedSerialStructure
            End If

            Dim i As Long
            Dim DecData As SerialInf

            Try
                Dim myAlgorithm As New LicenceEncryption.Symmetric(LicenceEncryption.Symmetric.Provider.Rijndael, True)
                Dim myKey As LicenceEncryption.Data
                Dim myCData As LicenceEncryption.Data
                Dim myDecData As LicenceEncryption.Data

                myCData = New LicenceEncryption.Data()
                myCData.Base32 = KeyCode


                myKey = New LicenceEncryption.Data(SecretKey)

                myDecData = myAlgorithm.Decrypt(myCData, myKey)

                bva = myDecData.Bytes

                DecData = BAToSerial(bva)
                ' Checksum as in SerialToBA: the sum of the other five fields divided by 5 and
                ' truncated. For example 300 + 1000 + 11 + 42 + 5 = 1358 gives 271. The largest
                ' possible sum, 5 times 65535, divides back to 65535, so the cast cannot overflow.
                i = CLng(DecData.OptVal) + CLng(DecData.IssueDate) + CLng(DecData.ProdID) + CLng(DecData.Serial) + CLng(DecData.UserCount)
                i2 = CType(CInt(i \ 5), UInt16)

                If i2 = DecData.CheckSum Then
                    Me.LastDecryptedSerial = KeyCode
                    Me.LastDecrypedSerialStructure = DecData
                    Serial = DecData
                    Return DecData
                Else
                    ' A failed checksum is remembered as the zeroed result. Because its Serial is
                    ' 0, the reuse test above never returns it.
                    Me.LastDecryptedSerial = KeyCode
                    Me.LastDecrypedSerialStructure = res
                    Serial = res
                    Return res
                End If
            Catch ex As Exception
                Serial = res
                Return res
            End Try

        End If

        Serial = res
        Return res

    End Function


    ''' <summary>
    ''' Builds a string of exactly Bits/8 characters: longer input is cut, and shorter input is
    ''' padded with character codes counting up from 65 and wrapping after 122. For example, 30
    ''' characters with Bits 256 gain the characters for codes 65 and 66 to reach 32.
    ''' </summary>
    Private Function GenKey(ByVal InVal As String, ByVal Bits As Integer) As String
        On Error Resume Next
        Dim hex As String
        Dim i As Integer
        Dim sval As Integer
        Dim len1 As Integer
        Dim len2 As Integer

        len1 = InVal.Length
        len2 = CInt(Bits / 8)
        If len1 >= len2 Then
            GenKey = Left(InVal, len2)
        Else
            GenKey = InVal

            sval = 64
            For i = 1 To len2 - len1
                sval = sval + 1
                If sval > 122 Then sval = 65
                hex = CStr(Chr(sval))
                GenKey = GenKey + hex.Trim
            Next
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Works on a copy of the structure, because SI is passed ByVal. A UserCount of 0 is raised to
    ''' 1 and the checksum is recomputed before the 12 bytes are copied out through unmanaged
    ''' memory. The caller's Serial is not changed.
    ''' </summary>
    Private Function SerialToBA(ByVal SI As SerialInf) As Byte()
        On Error Resume Next
        Dim ByteArray() As Byte
        Dim ptr As IntPtr

        ptr = Marshal.AllocHGlobal(Marshal.SizeOf(SI))
        ReDim ByteArray(Marshal.SizeOf(SI) - 1)

        If SI.UserCount < 1 Then SI.UserCount = 1

        SI.CheckSum = CType(CInt((CLng(SI.OptVal) + CLng(SI.IssueDate) + CLng(SI.ProdID) + CLng(SI.Serial) + CLng(SI.UserCount)) \ 5), UInt16)
        Marshal.StructureToPtr(SI, ptr, False)
        Marshal.Copy(ptr, ByteArray, 0, Marshal.SizeOf(SI))
        Marshal.FreeHGlobal(ptr)

        Err.Clear()
        Return ByteArray
    End Function

    ''' <summary>
    ''' Pins the byte array and reads a SerialInf from its start. If the conversion fails, obj stays
    ''' Nothing and CType returns a zeroed structure, which then fails the checksum in DecryptSerial
    ''' unless every field is 0.
    ''' </summary>
    Private Function BAToSerial(ByVal BA() As Byte) As SerialInf
        On Error Resume Next
        Dim pin As GCHandle = GCHandle.Alloc(BA, GCHandleType.Pinned)
        Dim obj As Object
        Dim ser As SerialInf

        obj = Marshal.PtrToStructure(pin.AddrOfPinnedObject(), ser.GetType)
        pin.Free()

        Err.Clear()
        Return CType(obj, SerialInf)
    End Function

#End Region

End Class
