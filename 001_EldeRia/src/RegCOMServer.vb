Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' Implements a RegCOMServer class
''' </summary>
''' <remarks></remarks>
<System.Serializable()> _
Public Class RegCOMServer

    'delegate declarations
    'for COM server Registration API-calls
    Private Delegate Function OaEnablePerUserTLibRegistration() As Integer
    Private Delegate Function DllSelfRegister() As Integer
    '
    'Enumerations part
    '=================
    'A elements for RegisterTypeLib function
    '
    Private Enum RegKind As Integer
        'The default registration process for the current system
        'RegKind_Register or RegKind_None - depending of the OS version used
        RegKind_Default = 0
        'Registers the type library. If a previous entry exists it is overwritten
        RegKind_Register = 1
        'The type library will not be registered. Instead the path will be the one passed
        RegKind_None = 2
    End Enum

#Region "Key Code Constants (for OS-registry API-calls)"
    '
    ' Global registry constants.
    '
    Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Private Const HKEY_CURRENT_USER As Integer = &H80000001
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const KEY_QUERY_VALUE As Integer = 1
    Private Const KEY_READ As Integer = 25
    Private Const KEY_ALL_ACCESS As Integer = &H3F
    '
    ' Global result constants.
    '
    Private Const ERROR_SUCCESS As Short = 0
#End Region

#Region "External Procedure Definitions (OS API-calls)"
    '=====================================================================
    ' Win32 external procedure definitions.
    '=====================================================================


    '
    ' MSDN: Maps a predefined registry key to a specified registry key.
    '
    <DllImport("advapi32.dll", SetLastError:=True)> _
    Private Shared Function RegOverridePredefKey(ByVal hkey As IntPtr, ByVal hnewKey As IntPtr) As Integer

    End Function

    '
    ' Loads a type library and registers its items in the Registry 
    '
    <DllImport("oleaut32.dll", CharSet:=CharSet.Unicode, PreserveSig:=False)> _
    Private Shared Function LoadTypeLibEx(ByVal strTypeLibName As String, ByVal regKind As RegKind, <MarshalAs(UnmanagedType.Interface)> ByRef typeLib As Object) As Integer

    End Function

    '
    ' MSDN: Opens the specified registry key.
    '
    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As IntPtr, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As IntPtr) As Integer

    '
    ' MSDN: Closes a handle to the specified registry key.
    '
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As IntPtr) As Integer
    '
    ' MSDN: Loads the specified module and returns a handle to the module.
    '
    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As IntPtr

    '
    ' MSDN: Loads a type library into a ITypeLib interface
    '
    Private Declare Unicode Function LoadTypeLib Lib "oleaut32.dll" (ByVal szFile As String, ByRef TPpTypeLib As System.Runtime.InteropServices.ComTypes.ITypeLib) As Integer

    '
    ' MSDN: Adds information about a type library to the System Registry.
    '
    Private Declare Unicode Function RegisterTypeLib Lib "oleaut32.dll" (ByVal ptlib As System.Runtime.InteropServices.ComTypes.ITypeLib2, ByVal szFullPath As String, ByVal szHelpDir As String) As Integer

    '
    ' MSDN: Removes a type library's registration
    '
    Private Declare Unicode Function UnRegisterTypeLib Lib "oleaut32.dll" (ByRef LibID As System.Guid, ByVal nVerMajor As Short, ByVal nVerMinor As Short, ByVal lCID As Integer, ByVal tSysKind As System.Runtime.InteropServices.ComTypes.SYSKIND) As Integer

    '
    ' MSDN: Frees the loaded dynamic-link library (DLL) module.
    '
    Private Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As IntPtr) As Integer
    '
    ' MSDN: Returns the address of the specified exported dynamic-link library (DLL) function.
    '
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
    '
    ' MSDN: Calls the default window procedure to provide default processing for any window messages that 
    ' an application does not process. This function ensures that every message is processed. CallWindowProc is called 
    ' with window handle, message ID, and the message's parameters.
    '
    Private Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As IntPtr, ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As UIntPtr, ByVal lParam As IntPtr) As Integer
#End Region


   

    ''' <summary>
    ''' Overrides HKEY_CLASSES_ROOT for the current user only by using Registry key 
    ''' that is returned by a RegOpenKey() call on a key specified by HKCUSubKey parameter. 
    ''' The only proper value for HKCUSubKey parameter is Software\Classes 
    ''' or Software\<company name>\Classes. In case HKCUSubKey = "null", then 
    ''' HKEY_CLASSES_ROOT is mapped to HKEY_LOCAL_MACHINE\SOFTWARE\Classes for all users.
    ''' </summary>
    ''' <param name="HKCUSubKey">
    ''' This path need to point to a subkey of HKEY_CURRENT_USER key (i.e. "Software\Classes").
    ''' The path need to include the reference to "Classes" registry key 
    ''' (i.e. Software\<company name>\Classes).
    ''' If omitted, "Software\Classes" is used.
    ''' The special value "null" instructs the system to use HKEY_LOCAL_MACHINE instead of HKEY_CURRENT_USER
    ''' for mapping Classes key to. This special value overrides any remapping of HKCR
    ''' to HKCU performed previously during current process.
    ''' 
    ''' </param>
    ''' <returns>True if successful.</returns>
    ''' <remarks>
    ''' This method allows the Microsoft(R) Windows(R) Operating System to locate classes registered into 
    ''' HKEY_CURRENT_USER hive when a COM/ActiveX object passes a CLSID token during component instance activation 
    ''' process, even if the object is running in the context of an impersonated client (multiuser scenario). 
    ''' The methods is effective until application terminates or until MapHKCLasses2HKCU is called again with 
    ''' different or null HKCUSubKey parameter.
    ''' </remarks>
    Public Function MapHKCLasses2HKCU(Optional ByVal HKCUSubKey As String = "Software\Classes") As Boolean
        ' Any exception is swallowed here, and the method then returns False.
        On Error Resume Next

        'Win32 return code; not ERROR_SUCCESS until a call returns it
        Dim retcode As Integer = -1
        'Opened key of the per-user classes sub-key
        Dim key As IntPtr = IntPtr.Zero

        Dim ret As Boolean = False


        ' In VB, Nothing compares equal to "", so a Nothing argument also falls back to
        ' Software\Classes.
        If HKCUSubKey = "" Then
            HKCUSubKey = "Software\Classes"
        End If

        ' The comparison ignores case. Passing a null handle to RegOverridePredefKey restores the
        ' default HKCR mapping for this process.
        If LCase(HKCUSubKey) = "null" Then
            retcode = RegOverridePredefKey(New IntPtr(HKEY_CLASSES_ROOT), IntPtr.Zero)
            RegCloseKey(key)

            If retcode = ERROR_SUCCESS Then
                ret = True
            End If

        Else


            ' The environment variable is set before the override, so later type library
            ' registration in this process goes per-user.
            SetOAPERUSERTLIBREG()

            ' The key is opened with KEY_ALL_ACCESS because HKCR writes will be redirected into
            ' it. If the subkey does not exist, the call fails and False is returned.
            retcode = RegOpenKeyEx(New IntPtr(HKEY_CURRENT_USER), HKCUSubKey, 0, KEY_ALL_ACCESS, key)

            ' A nonzero handle and a success code are both required before the handle is used for
            ' the override.
            If ((key <> IntPtr.Zero) And (retcode = ERROR_SUCCESS)) Then
                ' Once the override is in place, the key is closed right away.
                retcode = RegOverridePredefKey(New IntPtr(HKEY_CLASSES_ROOT), key)
                RegCloseKey(key)

                If retcode = ERROR_SUCCESS Then
                    ret = True
                End If

            End If
        End If

        Err.Clear()

        Return ret
    End Function

    ''' <summary>
    ''' Returns True if OAPERUSERTLIBREG already equals "1", unless ForceIT is set. Otherwise it
    ''' writes "1" and returns whether the process-level value reads back as "1".
    ''' </summary>
    Private Function SetOAPERUSERTLIBREG(Optional ByVal ForAllProcesses As Boolean = False, Optional ByVal ForceIT As Boolean = False) As Boolean
        Dim OAPERUSERTLIBREG As String = ""
        Dim RetVal As Boolean = False

        OAPERUSERTLIBREG = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")

        If (OAPERUSERTLIBREG <> "1") Or (ForceIT = True) Then
            ' The process-level value affects only this process and the children it starts
            ' afterwards.
            Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.Process)
            If ForAllProcesses = True Then
                ' The user-level value persists for processes started later by the same user.
                Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.User)
            End If

            OAPERUSERTLIBREG = ""
            OAPERUSERTLIBREG = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")

            If (OAPERUSERTLIBREG = "1") Then
                RetVal = True
            End If

        Else
            RetVal = True
        End If

        Return RetVal

    End Function

#Region "-- new COM object's DLL registration functions --"

    ''' <summary>
    ''' Registers the type library from strFile when bRegister is True, and unregisters it
    ''' otherwise. Every failure, including exceptions, gives False.
    ''' </summary>
    Private Function RegisterTLib(ByVal strFile As String, ByVal bRegister As Boolean) As Boolean
        On Error Resume Next

        Dim iResult As Integer
        Dim itlib As System.Runtime.InteropServices.ComTypes.ITypeLib2
        Dim tattr As System.Runtime.InteropServices.ComTypes.TYPELIBATTR

        Dim ptr As IntPtr

        Dim tmpTLib As System.Runtime.InteropServices.ComTypes.ITypeLib

        ' Per-user mode is enabled and HKCR is remapped to HKCU before loading, so RegisterTypeLib
        ' writes under HKCU. The remapping stays active for the process after this returns.
        SetOAPERUSERTLIBREG()
        MapHKCLasses2HKCU()

        ' A missing file returns False before anything is loaded.
        If Not My.Computer.FileSystem.FileExists(strFile) Then Return False

        ' The HRESULT is 0 on success, which is the value ERROR_SUCCESS holds.
        iResult = LoadTypeLib(strFile, tmpTLib)
        itlib = tmpTLib

        If (iResult = ERROR_SUCCESS) Then
            If (bRegister = True) Then ' Register the given typelib
                iResult = RegisterTypeLib(itlib, strFile, Nothing)
                If (iResult = ERROR_SUCCESS) Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' Unregister the given typelib (i.e. cleanup the registry)
                ' GetLibAttr to retrieve guid and version info

                itlib.GetLibAttr(ptr)
                ' The attributes are copied out of typelib-owned memory, so the fields stay valid
                ' after ReleaseTLibAttr.
                tattr = CType(Marshal.PtrToStructure(ptr, GetType(System.Runtime.InteropServices.ComTypes.TYPELIBATTR)), System.Runtime.InteropServices.ComTypes.TYPELIBATTR)

                ' Unregistering is keyed by GUID, version, LCID and SYSKIND, not by the file path.
                iResult = UnRegisterTypeLib(tattr.guid, tattr.wMajorVerNum, tattr.wMinorVerNum, tattr.lcid, tattr.syskind)

                tattr = Nothing
                ' The pointer from GetLibAttr must go back through ReleaseTLibAttr on the same
                ' ITypeLib.
                itlib.ReleaseTLibAttr(ptr)
                If (iResult = ERROR_SUCCESS) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Allows Windows(R) XP/Vista replacement for deprecated Windows(R) 2000 catalogized COM
    ''' object singleton support   
    ''' </summary>
    ''' <returns>True if succesfull.</returns>
    ''' <remarks>
    ''' Newer Windows(R) systems officially drop COM object singleton support and take votes thru a.NET built-in 
    ''' configuration that is done internally by a call of this function. Please have a look on MSDN if you    
    ''' need more information about OAPERUSERTLIBREG, this environment variable setting is ''' undocumented.
    ''' </remarks>

    Public Function OaEnablePerUserRegistration() As Boolean
        On Error Resume Next

        Const DllModule As String = "oleaut32.dll"

        ' The exported function's return code of 0 is treated as success. Nothing, returned when
        ' nothing was called, is failure.
        Dim ret As Object = QuickInvoke(DllModule, "OaEnablePerUserTLibRegistration", GetType(RegCOMServer.OaEnablePerUserTLibRegistration))
        Return (ret IsNot Nothing AndAlso ret = ERROR_SUCCESS)

    End Function

    ''' <summary>
    ''' Calls a parameterless export by name and returns its result. It returns Nothing if the
    ''' module does not load, the export is missing, or the call throws.
    ''' </summary>
    Private Function QuickInvoke(ByVal FileName As String, ByVal MethodName As String, ByVal DelegateFunctionType As Type) As Object
        On Error Resume Next

        Dim funcaddr As IntPtr
        Dim hModule As IntPtr
        Dim ret As Object = Nothing

        hModule = LoadLibrary(FileName)
        If hModule <> IntPtr.Zero Then
            funcaddr = GetProcAddress(hModule, MethodName)
            If funcaddr <> IntPtr.Zero Then
                ' The delegate type must match an export that takes no arguments, which is why an
                ' empty argument array is passed.
                ret = Marshal.GetDelegateForFunctionPointer(funcaddr, DelegateFunctionType).DynamicInvoke(New Object() {})
            End If
            ' The module is freed immediately after the call, so nothing obtained from it may be
            ' used afterwards.
            FreeLibrary(hModule)
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Calls the external dll registration functions.
    ''' </summary>
    ''' <param name="DllServerPath">Contains the path and the file name for
    ''' the dll to register/unregister.</param>
    ''' <param name="bRegister">If true, it registers the dll,
    ''' if not, it unregisters it.</param>
    ''' <param name="RegisterGlobally">True (default) if the complete COM-Objects configuration in the Windows-Registry should be used, if 
    ''' this value is false, the HKCU\Software\Classes 
    ''' (otherwise HKLM\Software\Classes) will be mapped back to HKCR while this function is executed. The re-mapping of HKCR to HKCU have 
    ''' a sense in case you run a Client-Server based COM-Server that is using not global COM-rights 
    ''' (in HKCU rather than HKLM). After registration calls to HKCU\Software\Classes will be forwarded by OS calls to the HKCR path 
    ''' 'under client-context (impersonated) instead to only HKCU entries under server-context.</param>
    ''' <returns>True if the process was completed with success.</returns>
    ''' <remarks>This function should be used for unsigned dll's</remarks>

    Public Function RegisterServer(ByRef DllServerPath As String, ByRef bRegister As Boolean, Optional ByVal RegisterGlobally As Boolean = True) As Boolean
        Dim procaddr As IntPtr
        Dim hlibrary As IntPtr
        Dim reverted As Boolean = False
        ' for consecutive registration of a COM object that is having also entries 
        ' in HKEY_CURRENT_USER\Software\Classes 
        ' via a function call of MapHKCLasses2HKCU during server registration

        'For server very secured special running, that needs HKCUS also per COM server, the COM server regsitration need to be done not global
        'so while executing his internal registrations routine 
        'every access on HKCRs will be forwarded now to HKCUS
        If RegisterGlobally = False Then
            ' With HKCR mapped to HKCU, the DLL's own DllRegisterServer or DllUnregisterServer
            ' writes land under HKCU\Software\Classes.
            MapHKCLasses2HKCU()
            ' This flag ensures the mapping is undone exactly once, whichever exit path runs.
            reverted = True
        End If

        Try
            hlibrary = LoadLibrary(DllServerPath)

            If bRegister Then
                procaddr = GetProcAddress(hlibrary, "DllRegisterServer")
            Else
                procaddr = GetProcAddress(hlibrary, "DllUnregisterServer")
            End If
            ' A DLL without the export gives False. The Finally block still frees the library and
            ' restores HKCR.
            If procaddr = IntPtr.Zero Then
                RegisterServer = False
                Exit Function
            End If
            'invoke the function
            If CallWindowProc(procaddr, Nothing, Nothing, Nothing, Nothing) = 0 Then
                RegisterServer = True
                Exit Function
            Else
                RegisterServer = False
                Exit Function
            End If
        Catch Ex As Exception
            ' Clearing the flag here keeps the Finally block from restoring the mapping a second
            ' time. After an exception, the function returns False.
            If reverted Then
                reverted = False
                MapHKCLasses2HKCU("null")
            End If
        Finally
            Try
                ' The library is freed only when LoadLibrary returned a handle.
                If hlibrary <> IntPtr.Zero Then FreeLibrary(hlibrary)
                If reverted Then
                    reverted = False
                    ' "null" restores the default HKCR mapping for the whole process.
                    MapHKCLasses2HKCU("null")
                End If
            Catch ex As Exception
                If reverted Then
                    reverted = False
                    MapHKCLasses2HKCU("null")
                End If
            End Try
        End Try
        If reverted Then
            reverted = False
            MapHKCLasses2HKCU("null")
        End If
    End Function

#End Region

End Class
