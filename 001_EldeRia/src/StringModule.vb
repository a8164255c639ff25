''' <summary>
''' Conversions of Base64 strings (standard "+/" or URL-safe "-_" alphabet, "=" padding optional).
''' </summary>
<Serializable()>
Module StringModule

    ''' <summary>
    ''' The bytes of a Base64 string; an empty array when it is not Base64.
    ''' </summary>
    Public Function Base64ToBA(ByVal Base64Number As String) As Byte()
        Try
            Dim Text As String = Replace(Replace(Trim(Base64Number), "-", "+"), "_", "/").TrimEnd("="c)
            Text = Text.PadRight(Text.Length + (4 - Text.Length Mod 4) Mod 4, "="c)
            Return Convert.FromBase64String(Text)
        Catch ex As Exception
            Return New Byte() {}
        End Try
    End Function

    ''' <summary>
    ''' The bytes of a Base64 string as upper-case hex, e.g. "AQAB" gives "010001"; "" when it is
    ''' not Base64.
    ''' </summary>
    Public Function Base64ToHEX(ByVal Base64Number As String) As String
        Return Replace(BitConverter.ToString(Base64ToBA(Base64Number)), "-", "")
    End Function

    ''' <summary>
    ''' The number a Base64 string holds, its bytes read big-endian, e.g. "AQAB" gives 65537; 0 when
    ''' it is not Base64 or too big.
    ''' </summary>
    Public Function Base64ToInteger(ByVal Base64Number As String) As Long
        Dim Result As Long = 0
        Try
            For Each B As Byte In Base64ToBA(Base64Number)
                Result = Result * 256 + B
            Next
        Catch ex As OverflowException
            Result = 0
        End Try
        Return Result
    End Function

End Module
