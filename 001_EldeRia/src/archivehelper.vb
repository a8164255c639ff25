' Turns data into MD5 hex strings and cuts hex strings into backslash-separated paths of
' two-character segments. MD5HashAsHEX, Hash2path and GetPartPath each remember their last input
' and result in module fields, and they return the stored result when the same non-empty input
' comes again. Every function runs under On Error Resume Next, so a failing step is skipped and
' the partial result is returned.
Imports System.Text
<Serializable()> _
Module archivehelper
    ''' <summary>
    ''' Cleared at the start of each MD_5HashHEX call, then set to that call's result with
    ''' backslashes removed.
    ''' </summary>
    Public LastHash As String = ""
    ''' <summary>
    ''' Two input/result pairs that both cache MD5HashAsHEX; a match on either one returns the
    ''' stored hex without hashing.
    ''' </summary>
    Private LastInputHashData As String = ""
    Private lastInputHashDataResult As String = ""
    Private Hash2pathCache As String = ""
    Private Hash2pathCacheHash As String = ""
    Private MD5HashAsHEXCache As String = ""
    Private MD5HashAsHEXCacheHashData As String = ""

    Private GetPartPathCache As String = ""
    Private GetPartPathCacheInputID As String = ""
    ''' <summary>
    ''' Held while GetPartPath reads or writes its cache, so the path stays paired with its input
    ''' when several threads ask at once.
    ''' </summary>
    Private ReadOnly GetPartPathCacheLock As New Object

    ''' <summary>
    ''' Hashes the text's UTF-16 bytes and writes each byte as two uppercase hex digits: byte 10
    ''' gives "A", which Right("00A", 2) pads to "0A". Empty input never hits the caches, so it is
    ''' hashed on every call.
    ''' </summary>
    Public Function MD5HashAsHEX(ByVal HashData As String) As String
        On Error Resume Next
        Dim result As String, thedata As String = HashData
        result = ""
        If MD5HashAsHEXCacheHashData <> "" And MD5HashAsHEXCacheHashData = thedata And MD5HashAsHEXCache <> "" Then
            result = MD5HashAsHEXCache
        Else
            If LastInputHashData <> "" And LastInputHashData = HashData And lastInputHashDataResult <> "" Then
                result = lastInputHashDataResult
            Else
                Dim MD5Bytes As Byte() = System.Text.Encoding.Unicode.GetBytes(HashData)
                Dim hash As Byte() = System.Security.Cryptography.MD5.Create().ComputeHash(MD5Bytes)
                For i As Integer = 0 To hash.Length - 1
                    result = result & Right("00" & Hex(hash(i)), 2)
                Next
                LastInputHashData = HashData : lastInputHashDataResult = result
            End If
            MD5HashAsHEXCache = result : MD5HashAsHEXCacheHashData = thedata
        End If
        MD5HashAsHEX = result
        Err.Clear()
    End Function

    ''' <summary>
    ''' A null array makes ComputeHash throw; the error is skipped and the function returns Nothing.
    ''' </summary>
    Public Function MD_5Hash(ByRef HashData() As Byte) As Byte()
        On Error Resume Next
        Dim hash() As Byte = System.Security.Cryptography.MD5.Create().ComputeHash(HashData)
        MD_5Hash = hash : Err.Clear()
    End Function
    ''' <summary>
    ''' Strips slashes, br/hr tags, angle brackets, spaces and line breaks, then joins two-character
    ''' segments with "\": "ab cd/ef" gives "ab\cd\ef", and a final odd character is dropped, so
    ''' "abcde" gives "ab\cd".
    ''' </summary>
    Public Function Hash2path(ByVal Hash As String) As String
        On Error Resume Next
        Dim res As String = "", i As Integer = 0, inputHash As String
        inputHash = Hash
        If Hash IsNot Nothing Then
            'cache
            If inputHash = Hash2pathCacheHash And Hash2pathCacheHash <> "" And Hash2pathCache <> "" Then
                res = Hash2pathCache
            Else
                ' The "<br>" and "<hr>" removals come before the lone "<" and ">" ones; in the
                ' other order the letters br or hr would remain.
                Hash = Replace(Hash, "/", "") : Hash = Replace(Hash, "\", "")
                Hash = Replace(Hash, "<br>", "") : Hash = Replace(Hash, "<hr>", "")
                Hash = Replace(Hash, "<", "") : Hash = Replace(Hash, ">", "")
                Hash = Replace(Hash, " ", "") : Hash = Replace(Hash, vbCr, "") : Hash = Replace(Hash, vbLf, "")
                For i = 1 To Hash.Length \ 2
                    If Trim(Hash) = "" Then Exit For
                    If Trim(res) = "" Then
                        res = Left(Hash, 2)
                    Else
                        res = res & "\" & Left(Hash, 2)
                    End If
                    Hash = Right(Hash, Len(Hash) - 2)
                Next
                Hash2pathCache = res : Hash2pathCacheHash = inputHash
                'end cache
            End If
        End If
        Hash2path = res
        Err.Clear()
    End Function

    ''' <summary>
    ''' Writes each byte as two lowercase hex digits and appends the trimmed separator after each
    ''' one, then drops the trailing separator, so "-" gives "xx-xx-...-xx".
    ''' </summary>
    Public Function MD_5HashHEX(ByRef HashData() As Byte, Optional ByVal seperator As String = "") As String
        On Error Resume Next
        Dim hash As Byte() = MD_5Hash(HashData)
        Dim strBuilder As New StringBuilder, result As String = ""
        LastHash = ""
        For i As Integer = 0 To hash.Length - 1
            strBuilder.Append(hash(i).ToString("x2"))
            If Trim(seperator) <> "" Then strBuilder.Append(Trim(seperator))
        Next
        result = LCase(Trim(strBuilder.ToString()))
        result = Replace(result, " ", "")
        If Right(result, Len(Trim(seperator))) = Trim(seperator) Then result = Left(result, Len(result) - Len(Trim(seperator)))
        If Left(result, Len(Trim(seperator))) = Trim(seperator) Then result = Right(result, Len(result) - Len(Trim(seperator)))
        ' Collapses doubled backslashes, so a "\\" separator ends up as a single "\" between
        ' bytes.
        result = Replace(result, "\\", "\")
        LastHash = Trim(Replace(result, "\", ""))
        MD_5HashHEX = result
        Err.Clear()
    End Function
    ''' <summary>
    ''' Removes spaces, trims and lowercases, left-pads with zeros to 32 characters and cuts the
    ''' text into two-character segments. For example, "AB C" becomes 29 zeros plus "abc", giving
    ''' fourteen "00" segments and then "0a\bc". Longer inputs keep their length, and a final odd
    ''' character is dropped.
    ''' </summary>
    Public Function GetPartPath(ByVal inputID As String) As String
        On Error Resume Next
        ' The normalized input, kept as the cache key while inputID is cut up below.
        Dim NormalizedInputID As String, i As Integer = 0
        Dim result As String = ""
        NormalizedInputID = ""
        inputID = LCase(Trim(Replace(inputID, " ", "")))
        NormalizedInputID = inputID
        ' The lock spans the lookup, the computation and the cache write, so the stored path
        ' always matches the stored key. The key is the normalized input, so "AB C" and "abc"
        ' share one entry.
        SyncLock GetPartPathCacheLock
            If inputID = GetPartPathCacheInputID And GetPartPathCacheInputID <> "" And GetPartPathCache <> "" Then
                result = GetPartPathCache
            Else
                If inputID IsNot Nothing Then
                    If inputID <> "" Then
                        If Len(inputID) < 32 Then inputID = inputID.PadLeft(32, "0"c)
                        For i = 1 To Len(inputID) \ 2
                            If inputID <> "" Then
                                If result = "" Then
                                    result = result & Left(inputID, 2)
                                Else
                                    result = result & "\" & Left(inputID, 2)
                                End If
                                inputID = Right(inputID, Len(inputID) - 2)
                                If inputID = "" Then Exit For
                            Else
                                Exit For
                            End If
                        Next
                        If Right(result, 1) = "\" Then result = Left(result, Len(result) - 1)
                        If Left(result, 1) = "\" Then result = Right(result, Len(result) - 1)
                    End If
                End If
                GetPartPathCache = result : GetPartPathCacheInputID = NormalizedInputID
            End If
        End SyncLock
        GetPartPath = result : Err.Clear()
    End Function

End Module
