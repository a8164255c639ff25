' Declares three kernel32 functions for platform invoke: creating a hard link, copying a file and
' reading a file's attributes.
Imports System.Runtime.InteropServices
<Serializable()> _
Public Module Win32Functions
    ''' <summary>
    ''' SetLastError lets callers read the Win32 error code through Marshal.GetLastWin32Error after
    ''' a False return.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Public Function CreateHardLink(ByVal lpFileName As String, ByVal lpExistingFileName As String, _
       ByVal lpSecurityAttributes As IntPtr) As Boolean
    End Function
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)> _
    Public Function CopyFile(ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Boolean) As Boolean
    End Function
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)> _
    Public Function GetFileAttributes(ByVal lpFileName As String) As Integer
    End Function
End Module
