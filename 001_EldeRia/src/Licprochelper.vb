' Declares three module-level Boolean flags, all starting False, compiled only when DisableLic is
' undefined.
#If Not DisableLic Then


Public Module licprochelper
    Public RemovekeyLock As Boolean = False
    Public IsWhitelistLock As Boolean = False
    Public IsBlacklistLock As Boolean = False
End Module
#End If
