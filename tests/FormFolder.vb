Imports EldeRia
Imports Microsoft.Win32

''' <summary>
''' A temp folder that FormGenerator takes for its settings (settings\), forms (forms\) and uploads
''' (upload\), through the HKLM\Software\Selravio\Forms values it reads. Dispose puts back the values of
''' the keys FormGenerator writes (Forms, WebServer, PDF with FontMapping and Regex) as they were,
''' deletes those that were missing, empties the path caches and deletes the folder.
''' </summary>
Friend NotInheritable Class FormFolder
    Implements IDisposable

    Private Shared ReadOnly Keys() As String = {"Software\Selravio\Forms", "Software\Selravio\WebServer", "Software\Selravio\PDF", "Software\Selravio\PDF\FontMapping", "Software\Selravio\PDF\Regex"}
    Private ReadOnly _saved As New Dictionary(Of String, Dictionary(Of String, Object))
    Friend ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath, "Forms_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        For Each name As String In Keys
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(name)
                _saved(name) = key?.GetValueNames.ToDictionary(Function(value) value, Function(value) key.GetValue(value))
            End Using
        Next
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(Keys(0))
            For Each setting As String In {"Settings", "Forms", "Upload"}
                Directory.CreateDirectory(IO.Path.Combine(Path, LCase(setting)))
                key.SetValue(setting & "Path", Path & "\" & LCase(setting) & "\")
            Next
        End Using
        ClearCaches()
    End Sub

    ''' <summary>The path of a file in the folder, written with backslashes as the code writes them.</summary>
    Friend Function Item(ByVal Name As String) As String
        Return Path & "\" & Name
    End Function

    Private Shared Sub ClearCaches()
        PDFCache.SettingsDirectoryPathCache = "" : PDFCache.FormIniDirectoryPathCache = "" : PDFCache.UploadPathCache = ""
        PDFCache.Rules_Path = "" : PDFCache.EnforcePath = "" : PDFCache.ChangesPath = "" : PDFCache.CPalletteCache = ""
        ThreadCache._pathCache = "" : ThreadCache._FormTempDir = "" : ThreadCache._UserTempDir = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each name As String In Keys
            If _saved(name) Is Nothing Then
                Registry.LocalMachine.DeleteSubKeyTree(name, False)
                Continue For
            End If
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(name, True)
                For Each value As String In key.GetValueNames.Except(_saved(name).Keys)
                    key.DeleteValue(value)
                Next
                For Each saved In _saved(name)
                    key.SetValue(saved.Key, saved.Value)
                Next
            End Using
        Next
        ClearCaches()
        Directory.Delete(Path, True)
    End Sub
End Class
