''' <summary>
''' Declares the Windows kernel32 CreateHardLink function so managed code can call it through
''' platform invoke.
''' </summary>
<Serializable()> _
Public Module Win32Functions
    Declare Auto Function CreateHardLink Lib "kernel32.dll" ( _
    ByVal lpFileName As String, _
    ByVal lpExistingFileName As String, _
    ByVal lpSecurityAttributes As System.IntPtr) As Boolean
End Module 'Win32Functions
