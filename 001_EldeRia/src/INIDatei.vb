Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Reads and writes an INI file ("[Sektion]" lines and "Schlüssel=Wert" lines). Sections and keys
''' match case-insensitively, every write reaches the file at once, UTF-16, UTF-8 and ANSI files are
''' read. Also holds a memory cache shared by the whole process (GetFromMemCache, Add2Memcache).
''' </summary>
<Serializable()>
Public Class INIDatei

    Private Shared ReadOnly MemCache As New SafeDictionary(Of String, String)
    ' Counts the writes of all instances, so an instance rereads a file another one has changed.
    Private Shared WriteCount As Long = 0

    Private ReadOnly IniPath As String = ""
    Private Lines As New List(Of String)
    Private FileEncoding As Encoding = Nothing
    Private LoadedStamp As String = ""
    Private LoadedWriteCount As Long = -1
    ' Section name -> (key -> value), first occurrences only; Nothing after a change.
    Private Index As Dictionary(Of String, Dictionary(Of String, String)) = Nothing
    Private SectionNames As New List(Of String)

    ''' <summary>
    ''' Write the file as UTF-16 (also forced for all files by IniFileCache.DoForceUniCode).
    ''' </summary>
    Public UseUniCode As Boolean = False
    ''' <summary>
    ''' Read the file once only, even when another process holds it locked.
    ''' </summary>
    Public DoNotRetryWhenRead As Boolean = False

    ''' <summary>
    ''' An instance without a file, for the memory cache.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <param name="IniPath">Path of the INI file; it is created by the first write.</param>
    ''' <param name="Tag">Not used; kept for the callers' shape.</param>
    Public Sub New(ByVal IniPath As String, Optional ByVal UseUniCode As Boolean = False, Optional ByVal DoNotRetryWhenRead As Boolean = False, Optional ByVal Tag As Object = Nothing)
        If IniPath Is Nothing Then IniPath = ""
        Me.IniPath = IniPath
        Me.UseUniCode = UseUniCode
        Me.DoNotRetryWhenRead = DoNotRetryWhenRead
    End Sub

#Region "File"

    Private Function FileStamp() As String
        If IniPath = "" OrElse Not File.Exists(IniPath) Then Return ""
        Dim Info As New FileInfo(IniPath)
        Return CStr(Info.LastWriteTimeUtc.Ticks) & ":" & CStr(Info.Length)
    End Function

    ''' <summary>
    ''' Loads the file again when it changed on disk or through another instance since it was read.
    ''' </summary>
    Private Sub Refresh()
        Dim Stamp As String = FileStamp()
        Dim Count As Long = Interlocked.Read(WriteCount)
        If Stamp = LoadedStamp And Count = LoadedWriteCount Then Exit Sub

        Dim Bytes As Byte() = {}
        If Stamp <> "" Then
            ' Another process may be writing the file; unless told not to, try again for a while.
            Dim Attempt As Integer = 1
            Do
                Try
                    Bytes = File.ReadAllBytes(IniPath)
                    Exit Do
                Catch ex As IOException
                    If DoNotRetryWhenRead Or Attempt >= 20 Then Throw
                    Thread.Sleep(50)
                End Try
                Attempt += 1
            Loop
        End If

        Lines = New List(Of String)(Split(Replace(Decode(Bytes), vbCrLf, vbLf), vbLf))
        If Lines(Lines.Count - 1) = "" Then Lines.RemoveAt(Lines.Count - 1)
        Index = Nothing
        LoadedStamp = Stamp
        LoadedWriteCount = Count
    End Sub

    ''' <summary>
    ''' Text of the file bytes: UTF-16 or UTF-8 by their byte order mark, else UTF-8, else ANSI.
    ''' </summary>
    Private Function Decode(ByVal Bytes As Byte()) As String
        Dim Skip As Integer = 0
        If Bytes.Length >= 2 AndAlso Bytes(0) = &HFF AndAlso Bytes(1) = &HFE Then
            FileEncoding = Encoding.Unicode : Skip = 2
        ElseIf Bytes.Length >= 2 AndAlso Bytes(0) = &HFE AndAlso Bytes(1) = &HFF Then
            FileEncoding = Encoding.BigEndianUnicode : Skip = 2
        ElseIf Bytes.Length >= 3 AndAlso Bytes(0) = &HEF AndAlso Bytes(1) = &HBB AndAlso Bytes(2) = &HBF Then
            FileEncoding = New UTF8Encoding(True) : Skip = 3
        Else
            Try
                FileEncoding = New UTF8Encoding(False)
                Return New UTF8Encoding(False, True).GetString(Bytes)
            Catch ex As DecoderFallbackException
                FileEncoding = Encoding.GetEncoding(1252)
            End Try
        End If
        Return FileEncoding.GetString(Bytes, Skip, Bytes.Length - Skip)
    End Function

    ''' <summary>
    ''' Writes all lines to the file, as UTF-16 when asked for, else in the encoding it was read in.
    ''' </summary>
    Private Sub Save()
        Dim Enc As Encoding = FileEncoding
        If UseUniCode Or IniFileCache.DoForceUniCode Or Enc Is Nothing Then
            Enc = If(UseUniCode Or IniFileCache.DoForceUniCode, Encoding.Unicode, New UTF8Encoding(False))
        End If
        Dim Text As String = ""
        If Lines.Count > 0 Then Text = String.Join(vbCrLf, Lines) & vbCrLf
        File.WriteAllBytes(IniPath, Enc.GetPreamble.Concat(Enc.GetBytes(Text)).ToArray)

        FileEncoding = Enc
        Index = Nothing
        LoadedStamp = FileStamp()
        LoadedWriteCount = Interlocked.Increment(WriteCount)
    End Sub

#End Region

#Region "Lines"

    ''' <summary>
    ''' The section name of a "[name]" line, else Nothing.
    ''' </summary>
    Private Shared Function SectionOf(ByVal Line As String) As String
        Dim Text As String = Trim(Line)
        If Text.Length >= 2 AndAlso Text.StartsWith("[") AndAlso Text.EndsWith("]") Then
            Return Trim(Text.Substring(1, Text.Length - 2))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The key of a "key=value" line, else Nothing (comments start with ";").
    ''' </summary>
    Private Shared Function KeyOf(ByVal Line As String) As String
        Dim Text As String = Trim(Line)
        If Text.StartsWith(";") Or SectionOf(Text) IsNot Nothing Or InStr(Text, "=") < 2 Then Return Nothing
        Return Trim(Text.Substring(0, InStr(Text, "=") - 1))
    End Function

    Private Shared Function ValueOf(ByVal Line As String) As String
        Return Trim(Mid(Line, InStr(Line, "=") + 1))
    End Function

    ''' <summary>
    ''' Line number of the section's header, -1 when missing.
    ''' </summary>
    Private Function SectionStart(ByVal Sektion As String) As Integer
        For i As Integer = 0 To Lines.Count - 1
            If String.Equals(SectionOf(Lines(i)), Trim(Sektion), StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Line number after the section's last line (the next header or the end).
    ''' </summary>
    Private Function SectionEnd(ByVal Start As Integer) As Integer
        Dim i As Integer = Start + 1
        Do While i < Lines.Count AndAlso SectionOf(Lines(i)) Is Nothing
            i += 1
        Loop
        Return i
    End Function

    Private Sub BuildIndex()
        If Index IsNot Nothing Then Exit Sub
        Index = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        SectionNames = New List(Of String)
        Dim Current As Dictionary(Of String, String) = Nothing
        For Each Line As String In Lines
            Dim Name As String = SectionOf(Line)
            If Name IsNot Nothing Then
                ' A section that appears twice is read from its first occurrence only.
                If Index.ContainsKey(Name) Then
                    Current = Nothing
                Else
                    Current = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    Index.Add(Name, Current)
                    SectionNames.Add(Name)
                End If
            ElseIf Current IsNot Nothing Then
                Dim Key As String = KeyOf(Line)
                If Key IsNot Nothing AndAlso Not Current.ContainsKey(Key) Then Current.Add(Key, ValueOf(Line))
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Reads a value; Standardwert when the file, section or key is missing.
    ''' </summary>
    ''' <param name="BufferSize">At most BufferSize - 1 characters are returned.</param>
    ''' <param name="Tag">Not used; kept for the callers' shape.</param>
    ''' <param name="Reserved">Not used; kept for the callers' shape.</param>
    Public Function WertLesen(ByVal Sektion As String, ByVal Schlüssel As String, Optional ByVal Standardwert As String = "", Optional ByVal BufferSize As Integer = 10240, Optional ByVal Tag As Object = Nothing, Optional ByVal Reserved As String = "") As String
        Dim Result As String = Standardwert
        Refresh()
        BuildIndex()
        Dim Section As Dictionary(Of String, String) = Nothing
        If Sektion IsNot Nothing AndAlso Schlüssel IsNot Nothing AndAlso Index.TryGetValue(Trim(Sektion), Section) Then
            Section.TryGetValue(Trim(Schlüssel), Result)
            If Result Is Nothing Then Result = Standardwert
        End If
        If Result IsNot Nothing AndAlso BufferSize > 0 AndAlso Result.Length > BufferSize - 1 Then Result = Left(Result, BufferSize - 1)
        Return Result
    End Function

    ''' <summary>
    ''' Writes a value into the file at once, adding the section or key when missing.
    ''' </summary>
    ''' <param name="Reserved">Not used; kept for the callers' shape.</param>
    Public Sub WertSchreiben(ByVal Sektion As String, ByVal Schlüssel As String, ByVal Wert As String, Optional ByVal Reserved As String = "")
        If IniPath = "" Then Exit Sub
        Refresh()
        Dim Line As String = Trim(Schlüssel) & "=" & If(Wert, "")
        Dim Start As Integer = SectionStart(Sektion)
        If Start < 0 Then
            Lines.Add("[" & Trim(Sektion) & "]")
            Lines.Add(Line)
        Else
            Dim Last As Integer = SectionEnd(Start)
            Dim Found As Boolean = False
            For i As Integer = Start + 1 To Last - 1
                If String.Equals(KeyOf(Lines(i)), Trim(Schlüssel), StringComparison.OrdinalIgnoreCase) Then
                    ' The key keeps the spelling it has in the file.
                    Lines(i) = KeyOf(Lines(i)) & "=" & If(Wert, "")
                    Found = True
                    Exit For
                End If
            Next
            If Not Found Then
                ' The new key goes after the section's last non-empty line.
                Do While Last - 1 > Start AndAlso Trim(Lines(Last - 1)) = ""
                    Last -= 1
                Loop
                Lines.Insert(Last, Line)
            End If
        End If
        Save()
    End Sub

    ''' <summary>
    ''' Removes a key from a section.
    ''' </summary>
    Public Sub SchlüsselLöschen(ByVal Sektion As String, ByVal Schlüssel As String)
        If IniPath = "" Then Exit Sub
        Refresh()
        Dim Start As Integer = SectionStart(Sektion)
        If Start < 0 Then Exit Sub
        Dim Changed As Boolean = False
        For i As Integer = SectionEnd(Start) - 1 To Start + 1 Step -1
            If String.Equals(KeyOf(Lines(i)), Trim(Schlüssel), StringComparison.OrdinalIgnoreCase) Then
                Lines.RemoveAt(i)
                Changed = True
            End If
        Next
        If Changed Then Save()
    End Sub

    ''' <summary>
    ''' Removes a section with all its keys.
    ''' </summary>
    Public Sub SektionLöschen(ByVal Sektion As String)
        If IniPath = "" Then Exit Sub
        Refresh()
        Dim Start As Integer = SectionStart(Sektion)
        If Start < 0 Then Exit Sub
        Lines.RemoveRange(Start, SectionEnd(Start) - Start)
        Save()
    End Sub

    ''' <summary>
    ''' The names of all sections in file order; an empty array when there are none.
    ''' </summary>
    ''' <param name="Reserved">Not used; kept for the callers' shape.</param>
    ''' <param name="Tag">Not used; kept for the callers' shape.</param>
    Public Function SectionList(Optional ByVal Reserved As String = "", Optional ByVal Tag As Object = Nothing) As String()
        Refresh()
        BuildIndex()
        Return SectionNames.ToArray
    End Function

    ''' <summary>
    ''' The keys of a section with their values, one "key" &amp; Separator &amp; "value" string each,
    ''' in file order; an empty array when the section is missing.
    ''' </summary>
    ''' <param name="BufferSize">Not used; kept for the callers' shape.</param>
    ''' <param name="Tag">Not used; kept for the callers' shape.</param>
    ''' <param name="Reserved">Not used; kept for the callers' shape.</param>
    Public Function ValuePairs(ByVal Sektion As String, Optional ByVal BufferSize As Object = 32767, Optional ByVal Tag As Object = Nothing, Optional ByVal Separator As String = "=", Optional ByVal Reserved As Boolean = False) As String()
        Refresh()
        BuildIndex()
        Dim Section As Dictionary(Of String, String) = Nothing
        If Sektion Is Nothing OrElse Not Index.TryGetValue(Trim(Sektion), Section) Then Return New String() {}
        Return Section.Select(Function(Pair) Pair.Key & Separator & Pair.Value).ToArray
    End Function

    ''' <summary>
    ''' Nothing to do: every write has already reached the file.
    ''' </summary>
    Public Sub FlushObject2Disk()
    End Sub

    ''' <summary>
    ''' Nothing to do: every write has already reached the file.
    ''' </summary>
    Public Sub FlushStream2Disk()
    End Sub

    Private Shared Function MemKey(ByVal Sektion As String, ByVal Schlüssel As String) As String
        Return LCase(Trim(Sektion)) & vbTab & LCase(Trim(Schlüssel))
    End Function

    ''' <summary>
    ''' Reads a value of the process-wide memory cache; "" when it holds none.
    ''' </summary>
    ''' <param name="Reserved">Not used; kept for the callers' shape.</param>
    Public Function GetFromMemCache(ByVal Sektion As String, ByVal Schlüssel As String, Optional ByVal Reserved As String = "") As String
        Dim Result As String = ""
        If Not MemCache.TryGetValue(MemKey(Sektion, Schlüssel), Result) Then Result = ""
        Return Result
    End Function

    ''' <summary>
    ''' Stores a value in the process-wide memory cache.
    ''' </summary>
    ''' <param name="Reserved">Not used; kept for the callers' shape.</param>
    Public Sub Add2Memcache(ByVal Sektion As String, ByVal Schlüssel As String, ByVal Wert As String, Optional ByVal Reserved As String = "")
        MemCache(MemKey(Sektion, Schlüssel)) = Wert
    End Sub

End Class
