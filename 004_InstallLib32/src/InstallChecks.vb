' Registers a managed COM assembly with regasm, using the 32-bit tool and, on 64-bit Windows, the
' 64-bit one too. It then writes embedded native DLLs into the system folders and registers them
' with regsvr32, and reports success if a COM object can be created. DoInstallChecks is the only
' entry point. It fills the module fields in order (bitness, startup path, assembly path, regasm
' paths) before the helpers read them. Each step has its own Try, so a failure only skips that
' step.
Imports System.IO

Module InstallChecks
    Private Is64Bit As Boolean = False
    ''' <summary>
    ''' After DoInstallChecks sets it, this always ends in a backslash, because file names are
    ''' appended to it directly.
    ''' </summary>
    Private exePath As String = ""
    ''' <summary>
    ''' Empty means not found; every probe treats a value without a backslash as not found.
    ''' </summary>
    Private ZUGFeRDPath As String = ""
    Private ProgramFiles86 As String = ""
    Private Regasm32 As String = ""
    Private Regasm64 As String = ""

    ''' <summary>
    ''' Probes candidates in a fixed order: the startup folder, the 32-bit program files folder,
    ''' then fixed paths on drives C, D and E. A later probe runs only while the path still lacks a
    ''' backslash, so the first existing file wins. For example, if the file is only on D, the C
    ''' probe resets the path to empty and the D probe keeps its path.
    ''' </summary>
    Private Sub FindZUGFeRDAssemblyPath()
        Try
            If File.Exists(exePath & "Selravio_ZUGFeRD.dll") Then
                ZUGFeRDPath = exePath & "Selravio_ZUGFeRD.dll"
            Else
                ZUGFeRDPath = ""
            End If
        Catch ex As Exception
            ZUGFeRDPath = ""
        End Try

        Try
            ' Calling Contains on Nothing would throw and skip the whole probe, so the value is
            ' first turned into an empty string.
            If ZUGFeRDPath Is Nothing Then
                ZUGFeRDPath = ""
            End If
            If Not ZUGFeRDPath.Contains("\") Then
                ' The folder is concatenated directly, so this candidate only matches if the
                ' returned folder ends with a backslash.
                ZUGFeRDPath = SystemChecker.Get32BitProgramFilesFolder() & "Selravio\SelravioZUGFeRDLibs\Selravio_ZUGFeRD.dll"
                If Not File.Exists(ZUGFeRDPath) Then
                    ZUGFeRDPath = ""
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            If ZUGFeRDPath Is Nothing Then
                ZUGFeRDPath = ""
            End If
            If Not ZUGFeRDPath.Contains("\") Then
                ZUGFeRDPath = "c:\Program Files (x86)\Selravio\SelravioZUGFeRDLibs\Selravio_ZUGFeRD.dll"
                If Not File.Exists(ZUGFeRDPath) Then
                    ZUGFeRDPath = ""
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            If ZUGFeRDPath Is Nothing Then
                ZUGFeRDPath = ""
            End If
            If Not ZUGFeRDPath.Contains("\") Then
                ZUGFeRDPath = "d:\Program Files (x86)\Selravio\SelravioZUGFeRDLibs\Selravio_ZUGFeRD.dll"
                If Not File.Exists(ZUGFeRDPath) Then
                    ZUGFeRDPath = ""
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            If ZUGFeRDPath Is Nothing Then
                ZUGFeRDPath = ""
            End If
            If Not ZUGFeRDPath.Contains("\") Then
                ZUGFeRDPath = "e:\Program Files (x86)\Selravio\SelravioZUGFeRDLibs\Selravio_ZUGFeRD.dll"
                If Not File.Exists(ZUGFeRDPath) Then
                    ZUGFeRDPath = ""
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DoInstallChecks()
        Dim xmlObject As Object = Nothing

        Try
            ' If the check fails, the 32-bit case is assumed: only 32-bit regasm runs and only the
            ' 32-bit native DLL is installed.
            Is64Bit = SystemChecker.Is64BitOperatingSystem()
        Catch ex As Exception
            Is64Bit = False
        End Try

        Try
            exePath = Windows.Forms.Application.StartupPath
            ' A trailing backslash is added when missing, so the concatenations below form valid
            ' paths.
            If Not exePath.EndsWith("\") Then
                exePath &= "\"
            End If
        Catch ex As Exception
        End Try

        Try
            ProgramFiles86 = SystemChecker.Get32BitProgramFilesFolder()
        Catch ex As Exception
        End Try

        Try
            FindZUGFeRDAssemblyPath()
        Catch ex As Exception
        End Try

        'Find 32-Bit regasm.exe
        Try
            Regasm32 = SystemChecker.GetRegasmPath(False)
            ' Any result without a backslash counts as not found, which falls back to regasm86.exe
            ' beside the program.
            If Not Regasm32.Contains("\") Then
                Regasm32 = ""
            End If
        Catch ex As Exception
            Regasm32 = ""
        End Try
        Try
            If Not Regasm32.Contains("\") Then
                Regasm32 = exePath & "regasm86.exe"
                If Not File.Exists(Regasm32) Then
                    Regasm32 = ""
                End If
            End If
        Catch ex As Exception
        End Try

        'Find 64-Bit regasm.exe
        Try
            Regasm64 = SystemChecker.GetRegasmPath(True)
            ' Same fallback for 64-bit, using regasm64.exe from the startup folder.
            If Not Regasm64.Contains("\") Then
                Regasm64 = ""
            End If
        Catch ex As Exception
            Regasm64 = ""
        End Try
        Try
            If Not Regasm64.Contains("\") Then
                Regasm64 = exePath & "regasm64.exe"
                If Not File.Exists(Regasm64) Then
                    Regasm64 = ""
                End If
            End If
        Catch ex As Exception
        End Try


        Try
            ' This runs even when a path is empty; Process.Start then throws, and RunRegasm's
            ' handler swallows it, so the step does nothing.
            RunRegasm(Regasm32, ZUGFeRDPath)
        Catch ex As Exception

        End Try

        Try
            If Is64Bit Then
                ' The 64-bit regasm writes to the 64-bit registry view, so 64-bit COM clients can
                ' also create the classes.
                RunRegasm(Regasm64, ZUGFeRDPath)
            End If
        Catch ex As Exception

        End Try

        Try
            ' Creating the object by ProgID is the success test. It only works if registration
            ' made the class creatable from this process, and its result alone decides the final
            ' message.
            xmlObject = CreateObject("Selravio_ZUGFeRD.XML")
        Catch ex As Exception
            xmlObject = Nothing
        End Try

        Try
            If xmlObject IsNot Nothing Then
                ' Tried only after the first ProgID works; the object is discarded and a failure
                ' changes nothing.
                CreateObject("Selravio_ZUGFeRD.PDFForms")
            End If
        Catch ex As Exception

        End Try

        Try
            If System.Reflection.Assembly.GetExecutingAssembly() IsNot Nothing Then
                'Retrieve embedded DLL
                Dim ModuleResources As Byte() = My.Resources.PDFLib1115
                ' Both embedded images are loaded whatever the bitness, though each branch writes
                ' only what it needs.
                Dim Module64Resources As Byte() = My.Resources.PDFLib64_1115

                Dim sysfolder32 As String = ""
                Dim sysfolder64 As String = ""

                If Is64Bit = False Then
                    sysfolder32 = Environment.SystemDirectory
                    If sysfolder32 Is Nothing Then
                        sysfolder32 = ""
                    End If
                    If Not sysfolder32.EndsWith("\") Then
                        sysfolder32 &= "\"
                    End If

                    ' Existing files are never overwritten, so a DLL already present under this
                    ' name stays in place and is registered as it is.
                    If Not File.Exists(sysfolder32 & "PDFLib1115.dll") Then
                        File.WriteAllBytes(sysfolder32 & "PDFLib1115.dll", ModuleResources)
                    End If

                    If File.Exists(sysfolder32 & "PDFLib1115.dll") Then
                        If File.Exists(sysfolder32 & "regsvr32.exe") Then
                            RunRegsvr(sysfolder32 & "regsvr32.exe", sysfolder32 & "PDFLib1115.dll")
                        End If
                    End If
                Else
                    sysfolder64 = Environment.SystemDirectory
                    If sysfolder64 Is Nothing Then
                        sysfolder64 = ""
                    End If
                    If Not sysfolder64.EndsWith("\") Then
                        sysfolder64 &= "\"
                    End If

                    If Not File.Exists(sysfolder64 & "PDFLib64_1115.dll") Then
                        File.WriteAllBytes(sysfolder64 & "PDFLib64_1115.dll", Module64Resources)
                    End If

                    ' Derives the 32-bit folder from the system folder, for example
                    ' C:\Windows\system32\ becoming C:\Windows\SysWOW64\. Replace compares
                    ' case-sensitively by default, so a differently cased folder name is left
                    ' unchanged.
                    sysfolder32 = Replace(sysfolder64, "system32", "SysWOW64")

                    If Not File.Exists(sysfolder32 & "PDFLib1115.dll") Then
                        File.WriteAllBytes(sysfolder32 & "PDFLib1115.dll", ModuleResources)
                    End If

                    If File.Exists(sysfolder32 & "PDFLib1115.dll") Then
                        If File.Exists(sysfolder32 & "regsvr32.exe") Then
                            ' Each DLL is registered with the regsvr32 in its own folder, so the
                            ' registering process matches the DLL's bitness.
                            RunRegsvr(sysfolder32 & "regsvr32.exe", sysfolder32 & "PDFLib1115.dll")
                        End If
                    End If

                    If File.Exists(sysfolder64 & "PDFLib64_1115.dll") Then
                        If File.Exists(sysfolder64 & "regsvr32.exe") Then
                            RunRegsvr(sysfolder64 & "regsvr32.exe", sysfolder64 & "PDFLib64_1115.dll")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            ' The native DLL steps don't affect this result; only the ProgID test above does.
            If xmlObject IsNot Nothing Then
                MsgBox("Registration OK", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "OK")
            Else
                MsgBox("Registration NOT OK", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "NOT OK")
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The /s switch suppresses regsvr32's dialogs. The dialogs would otherwise wait for input,
    ''' because no window is shown.
    ''' </summary>
    Private Sub RunRegsvr(ByVal regsvrPath As String, ByVal dllPath As String)
        Try
            Dim startInfo As New System.Diagnostics.ProcessStartInfo With {
                .FileName = regsvrPath,
                .Arguments = " /s " & Chr(34) & dllPath & Chr(34),
                .RedirectStandardOutput = True,
                .CreateNoWindow = True,
                .UseShellExecute = False
            }

            Using process As System.Diagnostics.Process = System.Diagnostics.Process.Start(startInfo)
                ' Output is drained before waiting, so a full stdout pipe can't block the child
                ' and hang WaitForExit.
                process.StandardOutput.ReadToEnd()
                process.WaitForExit()
            End Using

        Catch ex As Exception

        End Try
    End Sub

    Private Sub RunRegasm(ByVal regasmPath As String, ByVal assemblyPath As String)
        Try
            Dim startInfo As New System.Diagnostics.ProcessStartInfo

            startInfo.FileName = regasmPath
            ' /codebase records the file's location in the registry so COM loads the assembly from
            ' its path; /tlb also exports and registers a type library.
            startInfo.Arguments = Chr(34) & assemblyPath & Chr(34) & " /codebase /tlb"
            startInfo.RedirectStandardOutput = True
            startInfo.CreateNoWindow = True
            startInfo.UseShellExecute = False

            Using process As System.Diagnostics.Process = System.Diagnostics.Process.Start(startInfo)
                ' Reading to the end before WaitForExit avoids a deadlock when regasm writes more
                ' output than the pipe buffer holds.
                process.StandardOutput.ReadToEnd()
                process.WaitForExit()
            End Using
        Catch ex As Exception

        End Try
    End Sub

End Module
