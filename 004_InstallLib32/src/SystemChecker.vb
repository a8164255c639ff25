Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class SystemChecker

    ''' <summary>
    ''' Determines whether a process is running under WOW64 (32-bit process on 64-bit OS)
    ''' </summary>
    ''' <param name="hProcess">Handle to the process</param>
    ''' <param name="wow64Process">True if the process is running under WOW64</param>
    ''' <returns>True if the function succeeds</returns>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function IsWow64Process(ByVal hProcess As IntPtr, ByRef wow64Process As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Gets the pseudo handle for the current process
    ''' </summary>
    ''' <returns>A pseudo handle to the current process</returns>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function GetCurrentProcess() As IntPtr
    End Function

    ''' <summary>
    ''' Determines if the operating system is 64-bit
    ''' </summary>
    ''' <returns>True if the OS is 64-bit; otherwise, False</returns>
    Public Shared Function Is64BitOperatingSystem() As Boolean
        Dim isWow64 As Boolean = False
        Dim result As Boolean = False

        Try
            ' If IsWow64Process returns False (failure), result stays False. The pseudo handle
            ' from GetCurrentProcess needs no closing.
            If IsWow64Process(GetCurrentProcess(), isWow64) Then
                ' A 32-bit process outside WOW64 means a 32-bit OS. A 64-bit process (IntPtr.Size
                ' = 8) means a 64-bit OS.
                If Not isWow64 Then
                    ' Not running under WOW64: the OS is 64-bit only if the process itself is 64-bit
                    result = (IntPtr.Size = 8)
                Else
                    ' 32-bit process running on a 64-bit operating system
                    result = True
                End If
            End If
        Catch ex As Exception
            ' If the IsWow64Process function is not supported or fails, we assume a 32-bit OS
        End Try

        ' The result is False whenever the check fails or throws.
        Return result
    End Function

    ''' <summary>
    ''' Gets the Program Files folder for 32-bit programs
    ''' </summary>
    ''' <returns>The Program Files (x86) folder if the OS is 64-bit; if 32-bit, returns the default Program Files folder. A folder path ends with a backslash.</returns>
    Public Shared Function Get32BitProgramFilesFolder() As String
        Dim folder As String = ""

        Try
            If Is64BitOperatingSystem() Then
                ' In a 64-bit operating system, files for 32-bit processes go into the Program Files (x86) folder
                folder = Environment.GetEnvironmentVariable("ProgramFiles(x86)")
            Else
                ' On a 32-bit system, the default Program Files folder is used
                folder = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            End If
        Catch ex As Exception
            ' Ignore errors and fall back to an empty folder
        End Try
        ' GetEnvironmentVariable returns Nothing when the variable is not set. It is turned into
        ' "" so the string calls below cannot throw.
        If folder Is Nothing Then
            folder = ""
        End If
        ' A backslash is only appended to a value that already holds one, so an empty result stays
        ' "" instead of becoming "\". For example, "C:\Program Files (x86)" becomes "C:\Program
        ' Files (x86)\".
        If folder.Contains("\") Then
            If Not folder.EndsWith("\") Then
                folder = folder + "\"
            End If
        End If
        Return folder
    End Function

    ''' <summary>
    ''' Gets the full path to the regasm.exe executable.
    ''' </summary>
    ''' <param name="is64Bit">Specifies whether 64-bit or 32-bit.</param>
    ''' <returns>Full path to regasm.exe. Returns empty string if not found.</returns>
    Public Shared Function GetRegasmPath(is64Bit As Boolean) As String
        Dim regasmPath As String = ""

        ' Registry key path
        Dim keyPath As String = If(is64Bit, "SOFTWARE\Microsoft\NET Framework Setup\NDP", "SOFTWARE\WOW6432Node\Microsoft\NET Framework Setup\NDP")
        Try
            ' Open the base key
            Using hklm As RegistryKey = Registry.LocalMachine.OpenSubKey(keyPath)
                ' A missing NDP key leaves regasmPath empty.
                If hklm IsNot Nothing Then
                    ' Get the subkey names
                    For Each subKeyName As String In hklm.GetSubKeyNames()
                        ' Check if it's a version number
                        If subKeyName.Trim().ToLower().StartsWith("v") Then
                            ' Errors are caught per version, so one unreadable version does not
                            ' stop the scan of the others.
                            Try
                                ' Open the subkey
                                Using subKey As RegistryKey = hklm.OpenSubKey(subKeyName)
                                    If subKey IsNot Nothing Then
                                        ' Get the Install value
                                        Dim installValue As String = ""
                                        Dim subClientKey As RegistryKey = Nothing
                                        Dim subFullKey As RegistryKey = Nothing

                                        Try
                                            ' GetValue gives Nothing when the value is missing,
                                            ' and ToString on it throws, which the Catch turns
                                            ' into "". A DWORD of 1 reads as "1".
                                            installValue = subKey.GetValue("Install").ToString()
                                        Catch ex As Exception
                                            installValue = ""
                                        End Try
                                        ' Check the Install value
                                        If installValue = "1" Then

                                            Dim installPath As String = ""

                                            Try
                                                installPath = subKey.GetValue("InstallPath").ToString()
                                            Catch ex As Exception
                                                installPath = ""
                                            End Try
                                            ' Both the value and the folder must exist before
                                            ' regasm.exe is probed, so a stale InstallPath is
                                            ' ignored.
                                            If Not String.IsNullOrEmpty(installPath) AndAlso IO.Directory.Exists(installPath) Then
                                                If Not installPath.EndsWith("\") Then
                                                    installPath = installPath + "\"
                                                End If
                                                ' Build the full path to regasm.exe
                                                Dim tmpregasm = IO.Path.Combine(installPath, "regasm.exe")

                                                ' Check from File.Exists
                                                If IO.File.Exists(tmpregasm) Then
                                                    ' Each match overwrites the previous one, so the
                                                    ' result is the last regasm.exe found in
                                                    ' GetSubKeyNames order, checking the version key,
                                                    ' then Client, then Full.
                                                    regasmPath = tmpregasm
                                                End If
                                            End If

                                        End If


                                        ' Client and Full are optional, so a missing subkey leaves
                                        ' Nothing and that pass is skipped.
                                        Try
                                            subClientKey = subKey.OpenSubKey("Client")
                                        Catch ex As Exception
                                            subClientKey = Nothing
                                        End Try


                                        Try
                                            subFullKey = subKey.OpenSubKey("Full")
                                        Catch ex As Exception
                                            subFullKey = Nothing
                                        End Try

                                        ' Pass 1 checks Client and pass 2 checks Full, so within
                                        ' one version a Full match replaces a Client match.
                                        For subClientFull As Integer = 1 To 2

                                            Dim tmpsub As RegistryKey = Nothing

                                            Select Case subClientFull
                                                Case 1
                                                    tmpsub = subClientKey
                                                Case 2
                                                    tmpsub = subFullKey
                                            End Select

                                            If tmpsub IsNot Nothing Then

                                                ' Reset so the version key's own Install value
                                                ' cannot count for a Client or Full key that lacks
                                                ' one.
                                                installValue = ""

                                                Try
                                                    installValue = tmpsub.GetValue("Install").ToString()
                                                Catch ex As Exception
                                                    installValue = ""
                                                End Try
                                                ' Check the Install value
                                                If installValue = "1" Then

                                                    Dim installPath As String = ""

                                                    Try
                                                        installPath = tmpsub.GetValue("InstallPath").ToString()
                                                    Catch ex As Exception
                                                        installPath = ""
                                                    End Try
                                                    If Not String.IsNullOrEmpty(installPath) AndAlso IO.Directory.Exists(installPath) Then
                                                        If Not installPath.EndsWith("\") Then
                                                            installPath = installPath + "\"
                                                        End If
                                                        ' Build the full path to regasm.exe
                                                        Dim tmpregasm = IO.Path.Combine(installPath, "regasm.exe")

                                                        ' Check from File.Exists
                                                        If IO.File.Exists(tmpregasm) Then
                                                            regasmPath = tmpregasm
                                                        End If
                                                    End If
                                                End If

                                            End If

                                        Next
                                        If subClientKey IsNot Nothing Then subClientKey.Close()
                                        If subFullKey IsNot Nothing Then subFullKey.Close()


                                    End If
                                End Using
                            Catch ex As Exception
                                ' Skip versions that cannot be read
                            End Try
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
            ' Registry not accessible: an empty path is returned
        End Try

        ' The result is "" when no installed version has regasm.exe or the registry cannot be
        ' read.
        Return regasmPath
    End Function


End Class
