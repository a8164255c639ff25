' Declares enumerations naming hash algorithms, signature standards and certificate properties
' such as key usages, signature algorithms, key sizes and subject attributes.
Namespace SelravioBurg
    ''' <summary>
    ''' Members without explicit values are numbered from 0 in declaration order, so SHA1 is 0 and
    ''' SHA512 is 3; reordering or inserting members changes those numbers.
    ''' </summary>
    Public Enum HashAlgorithm
        SHA1
        SHA256
        SHA384
        SHA512
    End Enum

    Public Enum SignatureStandard
        BasicSignature
        AdvancedSignature
    End Enum
End Namespace

Namespace SelravioBurg.Certificates
    Public Enum CertificateEnhancedKeyUsage
        AnyPurpose
        ClientAuthentication
        CodeSigning
        SecureEmail
        IpsecEndSystem
        IpsecTunnel
        IpsecUser
        OcspSigning
        ServerAuthentication
        SmartcardLogon
        TimeStamping
        DocumentSigning
        NetscapeServerGatedCrypto
        MicrosoftServerGatedCrypto
    End Enum

    ''' <summary>
    ''' Each value is a distinct power of two, so usages combine with Or and are tested with And;
    ''' DigitalSignature Or NonRepudiation gives 192.
    ''' </summary>
    Public Enum CertificateKeyUsage
        EncipherOnly = 1
        CRLSigning = 2
        CertificateSigning = 4
        KeyAgreement = 8
        DataEncipherment = 16
        KeyEncipherment = 32
        NonRepudiation = 64
        DigitalSignature = 128
        DecipherOnly = 32768
    End Enum

    Public Enum SignatureAlgorithm
        SHA1WithRSA
        SHA256WithRSA
        SHA512WithRSA
        MD5WithRSA
    End Enum

    ''' <summary>
    ''' Each value equals its bit length, so CInt(KeySize.KeySize2048Bit) gives 2048.
    ''' </summary>
    Public Enum KeySize
        KeySize512Bit = 512
        KeySize1024Bit = 1024
        KeySize2048Bit = 2048
        KeySize4096Bit = 4096
    End Enum

    ''' <summary>
    ''' ToString() returns the member name as spelled, e.g. "CN" or "EMAILADDRESS".
    ''' </summary>
    Public Enum SubjectType
        C
        E
        L
        O
        T
        CN
        DC
        OU
        ST
        UID
        STREET
        PSEUDONYM
        NAME
        EMAILADDRESS
        SERIALNUMBER
        SURNAME
        GIVENNAME
        INITIALS
    End Enum
End Namespace
