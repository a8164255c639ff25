' Watches a folder for XML files, signs each one through a DrareVia signer and sorts the results
' into done, original and error subfolders. The constructor takes the folder and certificate hash
' from its arguments or, when they are blank, from the signer's default property. It stores the
' folder in _signfolder and gives the hash to the signer. It then builds one more instance for
' each subfolder whose space-free name is 40 characters long, using that name as the hash, and
' runs that instance's Start on a background thread. Start rescans its folder forever, so a caller
' must construct an instance first and then call Start on a thread it can spare.
Imports System.ServiceProcess
Imports System.Xml

''' <summary>
''' Each instance owns one signer and one folder, and each worker thread drives its own instance's
''' signer, so per-file settings such as SaveToFileName are not shared between folders.
''' </summary>
Public Class ServiceDrareVia

    ' ******************************************************************************************
    ' Nombre clase:  ServiceDrareVia
    ' Fecha:         Mayo 2011
    ' Comentarios:   Clase para tratar con las librerias de sign de factura eletronica desde un servicio
    ' ******************************************************************************************

    Private signer As New DrareVia

    ''' <summary>
    ''' Once the folder exists this never returns, because every pass ends by jumping back to
    ''' scanFolder. It returns at once when the constructor left _signfolder empty, that is, when
    ''' the folder was blank or could not be created.
    ''' </summary>
    Public Sub Start()

        ' With errors resumed, a failing file operation is skipped silently, so the code relies on
        ' the Exists checks that follow each step to learn what actually happened.
        On Error Resume Next

        Dim finaldonedir As String = ""
        Dim finalerrordir As String = ""
        Dim finaloriginaldir As String = ""
        Dim ReturnValue() As Byte = {}
        Dim TempDestFile As String = ""
        Dim AllDestFiles() As String = {}
        Dim CurrentFile As String = ""
        Dim CurrentFileName As String = ""
        Dim CurrentFilePath As String = ""
        Dim XmlTempData As XmlElement = Nothing

        Array.Resize(AllDestFiles, 0)
        Array.Resize(ReturnValue, 0)

        If _signfolder <> "" Then
            If IO.Directory.Exists(_signfolder) Then
                If Err.Number = 0 Then


                    If Right(_signfolder, 1) <> "\" Then
                        _signfolder = _signfolder & "\"
                    End If


scanFolder:
                    Array.Resize(AllDestFiles, 0)
                    ' Only top-level *.xml files are listed, so files moved into done, error or
                    ' original sit in subfolders and drop out of the next scan.
                    AllDestFiles = IO.Directory.GetFiles(_signfolder, "*.xml")

                    If AllDestFiles.Length > 0 Then

                        For Each CurrentFile In AllDestFiles
                            If CurrentFile <> "" Then
                                ' A companion file named like a.xml.lock beside a.xml marks the
                                ' file as busy, so it is skipped and picked up on a later pass.
                                If IO.File.Exists(CurrentFile) = True And IO.File.Exists(CurrentFile & ".lock") = False Then
                                    CurrentFileName = ""
                                    CurrentFilePath = ""
                                    TempDestFile = ""

                                    CurrentFileName = New IO.FileInfo(CurrentFile).Name
                                    ' GetTempFileName creates a new empty file, so a nonzero
                                    ' length later means the signer wrote into it, and each branch
                                    ' below deletes it.
                                    TempDestFile = System.IO.Path.GetTempFileName()

                                    ' A zero-length input skips signing and goes to the last Else
                                    ' branch, where it is deleted.
                                    If CurrentFileName <> "" And New IO.FileInfo(CurrentFile).Length > 0 Then
                                        CurrentFilePath = Left(CurrentFile, Len(CurrentFile) - Len(CurrentFileName))

                                        finaldonedir = CurrentFilePath & "done\"
                                        finalerrordir = CurrentFilePath & "error\"
                                        finaloriginaldir = CurrentFilePath & "original\"

                                        If IO.Directory.Exists(finaldonedir) = False Then
                                            IO.Directory.CreateDirectory(finaldonedir)
                                        End If

                                        If IO.Directory.Exists(finalerrordir) = False Then
                                            IO.Directory.CreateDirectory(finalerrordir)
                                        End If

                                        If IO.Directory.Exists(finaloriginaldir) = False Then
                                            IO.Directory.CreateDirectory(finaloriginaldir)
                                        End If


                                        ' The file is processed only when all three target folders
                                        ' exist. Otherwise it stays where it is and is retried
                                        ' after a pause.
                                        If IO.Directory.Exists(finaldonedir) = True And IO.Directory.Exists(finalerrordir) = True And IO.Directory.Exists(finaloriginaldir) = True Then

                                            Array.Resize(ReturnValue, 0)
                                            XmlTempData = Nothing
                                            ' SignError is reset so that a message left over from
                                            ' an earlier file is not written into this file's
                                            ' .txt.
                                            signer.SignError = ""

                                            ' The signer writes its output to the temp file for
                                            ' this call only, and the name is cleared straight
                                            ' after the call returns.
                                            signer.SaveToFileName = TempDestFile

                                            ReturnValue = signer.ReturnXMLSignature(CurrentFile, XmlTempData)

                                            signer.SaveToFileName = ""

                                            If TempDestFile <> "" Then
                                                If IO.File.Exists(TempDestFile) = True Then
                                                    Dim TempDestFileInfo As New IO.FileInfo(TempDestFile)
                                                    ' A non-empty temp file takes precedence over the
                                                    ' bytes the call returned.
                                                    If TempDestFileInfo.Length > 0 Then
                                                        Array.Resize(ReturnValue, 0)
                                                        ReturnValue = IO.File.ReadAllBytes(TempDestFile)
                                                    End If
                                                    IO.File.Delete(TempDestFile)
                                                End If
                                            End If


                                            ' A result of 10 bytes or fewer, including an empty
                                            ' array, counts as a failed signature.
                                            If ReturnValue.Length > 10 Then

                                                ' Any earlier signed copy is removed first, and the
                                                ' Exists check that follows confirms the delete
                                                ' worked before anything is written.
                                                If IO.File.Exists(finaldonedir & CurrentFileName) = True Then
                                                    IO.File.Delete(finaldonedir & CurrentFileName)
                                                End If

                                                If IO.File.Exists(finaldonedir & CurrentFileName) = False Then
                                                    IO.File.WriteAllBytes(finaldonedir & CurrentFileName, ReturnValue)
                                                    ' The source moves to original only after the signed
                                                    ' copy is confirmed on disk, so a failed write
                                                    ' leaves the input intact. An older copy in original
                                                    ' is removed first because File.Move does not
                                                    ' overwrite.
                                                    If IO.File.Exists(finaldonedir & CurrentFileName) = True Then
                                                        If IO.File.Exists(finaloriginaldir & CurrentFileName) = True Then
                                                            IO.File.Delete(finaloriginaldir & CurrentFileName)
                                                        End If
                                                        IO.File.Move(CurrentFile, finaloriginaldir & CurrentFileName)
                                                    Else
                                                        ' The write to done did not produce a file, so the
                                                        ' input goes to error instead.
                                                        If IO.File.Exists(finalerrordir & CurrentFileName) = True Then
                                                            IO.File.Delete(finalerrordir & CurrentFileName)
                                                        End If
                                                        IO.File.Move(CurrentFile, finalerrordir & CurrentFileName)
                                                        ' The .txt receives the signer's message only when
                                                        ' it holds something beyond spaces and line breaks.
                                                        ' A message made of just two spaces and a newline
                                                        ' produces no file.
                                                        If Replace(Replace(signer.SignError, " ", ""), vbNewLine, "") <> "" Then
                                                            If IO.File.Exists(finalerrordir & CurrentFileName & ".txt") Then
                                                                IO.File.Delete(finalerrordir & CurrentFileName & ".txt")
                                                            End If
                                                            IO.File.WriteAllText(finalerrordir & CurrentFileName & ".txt", signer.SignError)
                                                        End If
                                                    End If
                                                Else
                                                    ' Reached when an old signed copy in done could not
                                                    ' be deleted, so the input goes to error instead of
                                                    ' being written over it.
                                                    If IO.File.Exists(finalerrordir & CurrentFileName) = True Then
                                                        IO.File.Delete(finalerrordir & CurrentFileName)
                                                    End If
                                                    IO.File.Move(CurrentFile, finalerrordir & CurrentFileName)
                                                    If Replace(Replace(signer.SignError, " ", ""), vbNewLine, "") <> "" Then
                                                        If IO.File.Exists(finalerrordir & CurrentFileName & ".txt") Then
                                                            IO.File.Delete(finalerrordir & CurrentFileName & ".txt")
                                                        End If
                                                        IO.File.WriteAllText(finalerrordir & CurrentFileName & ".txt", signer.SignError)
                                                    End If
                                                End If
                                            Else
                                                ' Reached when the result was too short; the input
                                                ' and any message go to error.
                                                If IO.File.Exists(finalerrordir & CurrentFileName) = True Then
                                                    IO.File.Delete(finalerrordir & CurrentFileName)
                                                End If
                                                IO.File.Move(CurrentFile, finalerrordir & CurrentFileName)
                                                If Replace(Replace(signer.SignError, " ", ""), vbNewLine, "") <> "" Then
                                                    If IO.File.Exists(finalerrordir & CurrentFileName & ".txt") Then
                                                        IO.File.Delete(finalerrordir & CurrentFileName & ".txt")
                                                    End If
                                                    IO.File.WriteAllText(finalerrordir & CurrentFileName & ".txt", signer.SignError)
                                                End If
                                            End If
                                            ' A file that could not be moved out (held open, say) is
                                            ' signed again on a later scan, after the same five second
                                            ' pause as a locked file.
                                            If IO.File.Exists(CurrentFile) = True Then
                                                Threading.Thread.Sleep(5000)
                                            End If
                                        Else
                                            ' Target folders are still missing after the creation
                                            ' attempt, so the temp file is removed and the input
                                            ' is left for the next pass.
                                            IO.File.Delete(TempDestFile)
                                            Threading.Thread.Sleep(5000)
                                        End If
                                    Else
                                        IO.File.Delete(TempDestFile)
                                        If IO.File.Exists(CurrentFile) Then
                                            IO.File.Delete(CurrentFile)
                                        End If
                                        Threading.Thread.Sleep(5000)
                                    End If
                                Else
                                    ' The file is locked or already gone. The five-second pause is
                                    ' taken for each such file, so many locked files slow a pass
                                    ' by five seconds apiece.
                                    Threading.Thread.Sleep(5000)
                                End If
                            Else
                                Threading.Thread.Sleep(5000)
                            End If
                        Next
                    Else
                        ' When no XML files are present, the pause keeps the endless rescan from
                        ' spinning the processor.
                        Threading.Thread.Sleep(5000)
                    End If
                    ' Files moved out are gone from the next scan; locked files, those whose
                    ' folders failed and those that could not be moved out are retried.
                    GoTo scanFolder

                End If
            End If
        End If

        'limpio errores por si ha habido alguno
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Both arguments are optional, and an empty one is filled from the signer's default property.
    ''' The constructor starts worker threads for qualifying subfolders, but it never starts this
    ''' instance's own Start.
    ''' </summary>
    Public Sub New(Optional ByVal SignFolder As String = "", Optional ByVal CertHash As String = "")

        On Error Resume Next

        Dim directoryindex As Integer = 0
        Dim AllDirectories() As String = {}
        Dim ReloadIds() As String = {}
        Dim ReloadPath() As String = {}
        Dim PathEndDir As String = ""
        Dim ReloadIDEndDir As String = ""

        Array.Resize(AllDirectories, 0)
        Array.Resize(ReloadPath, 0)
        Array.Resize(ReloadIds, 0)

        If signer Is Nothing Then
            Exit Sub
        End If

        'leemos la configuracion de los directorios

        If Trim(SignFolder) = "" Then
            ' With a blank argument, the folder comes from the signer's SignFolder entry, trimmed.
            SignFolder = Trim(signer("SignFolder"))
        End If

        If Trim(SignFolder) <> "" Then
            ' A missing folder is created here. If creation fails, _signfolder stays empty and
            ' Start does nothing.
            If IO.Directory.Exists(SignFolder) = False Then
                IO.Directory.CreateDirectory(SignFolder)
            End If
            If IO.Directory.Exists(SignFolder) = True Then
                If CertHash = "" Then
                    CertHash = signer("CertificateHash")
                End If

                If CertHash <> "" Then
                    ' Spaces are removed, so "ab cd" becomes "abcd". A hash left empty keeps
                    ' whatever hash the signer already had.
                    CertHash = Trim(Replace(CertHash, " ", ""))
                End If

                If CertHash <> "" Then
                    signer.CertHash = CertHash
                End If
                If Right(SignFolder, 1) <> "\" Then
                    SignFolder = SignFolder & "\"
                End If
                ' This is the only place _signfolder is set, and it always ends with a backslash.
                _signfolder = SignFolder
                Array.Resize(AllDirectories, 0)
                Array.Resize(ReloadPath, 0)
                Array.Resize(ReloadIds, 0)
                AllDirectories = IO.Directory.GetDirectories(SignFolder)
                If AllDirectories.Length > 0 Then
                    Dim TempDir As String
                    For Each TempDir In AllDirectories
                        If Trim(TempDir) <> "" Then
                            If InStr(TempDir, "..") = 0 Then
                                PathEndDir = ""
                                PathEndDir = Replace(New IO.DirectoryInfo(TempDir).Name, " ", "")
                                ' A subfolder qualifies when its name, with spaces removed, is
                                ' exactly 40 characters long, and that stripped name becomes the
                                ' child's certificate hash. The done, error and original folders
                                ' that Start creates have shorter names, so they never qualify.
                                If PathEndDir.Length = 40 Then
                                    ' The two arrays grow together, so one index pairs each hash
                                    ' with its folder.
                                    Array.Resize(ReloadIds, ReloadIds.Length + 1)
                                    Array.Resize(ReloadPath, ReloadPath.Length + 1)
                                    ReloadIds(ReloadIds.Length - 1) = PathEndDir
                                    ReloadPath(ReloadPath.Length - 1) = TempDir
                                End If
                            End If
                        End If
                    Next
                    If ReloadPath.Length > 0 Then
                        For directoryindex = LBound(ReloadPath) To UBound(ReloadPath)
                            ReloadIDEndDir = ""
                            ReloadIDEndDir = ReloadPath(directoryindex)
                            If Trim(ReloadIDEndDir) <> "" And ReloadIds(directoryindex) <> "" Then
                                If IO.Directory.Exists(ReloadIDEndDir) Then

                                    ' The child's constructor runs this same scan on its own
                                    ' folder, so a qualifying folder nested inside another one
                                    ' also gets its own worker.
                                    Dim newinstance As New ServiceDrareVia(ReloadIDEndDir, ReloadIds(directoryindex))
                                    If newinstance Is Nothing Then

                                        GoTo nextDirectory

                                    End If
                                    ' Start loops for good, so each thread lasts as long as the
                                    ' process. As a background thread it does not keep the process
                                    ' alive, and its below-normal priority lets it yield to other
                                    ' work.
                                    Dim newthread As New System.Threading.Thread(AddressOf newinstance.Start)
                                    newthread.IsBackground = True
                                    newthread.Priority = Threading.ThreadPriority.BelowNormal
                                    newthread.Start()

                                End If
                            End If
nextDirectory:
                        Next
                    End If
                End If
            End If
        End If

        'limpio errores por si ha habido alguno
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Field initializers run before the constructor body, so this empty default is already in
    ''' place when the constructor assigns the field, even though it is declared last.
    ''' </summary>
    Private _signfolder As String = ""

End Class
