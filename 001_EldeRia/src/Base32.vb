''' <summary>
''' Base32 of RFC 4648 (alphabet A-Z, 2-7; "=" pads to a multiple of 8 characters). LicKey names its
''' registry values and writes its licence keys in it.
''' </summary>
<Serializable()>
Friend Module Base32

    Private Const Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"

    ''' <summary>
    ''' The bytes as Base32, e.g. "ZUGFeRD" gives "LJKUORTFKJCA====" with padding.
    ''' </summary>
    ''' <param name="AddPadding">Pad with "=" to a multiple of 8 characters</param>
    Public Function ToBase32String(ByVal Bytes() As Byte, Optional ByVal AddPadding As Boolean = True) As String
        Dim Result As New System.Text.StringBuilder
        Dim Buffer As Integer = 0
        Dim BitsLeft As Integer = 0

        If Bytes Is Nothing Then Bytes = New Byte() {}
        For Each B As Byte In Bytes
            Buffer = ((Buffer << 8) Or B) And &HFFFF
            BitsLeft += 8
            Do While BitsLeft >= 5
                BitsLeft -= 5
                Result.Append(Alphabet((Buffer >> BitsLeft) And 31))
            Loop
        Next
        If BitsLeft > 0 Then Result.Append(Alphabet((Buffer << (5 - BitsLeft)) And 31))
        If AddPadding Then
            Do While Result.Length Mod 8 <> 0
                Result.Append("="c)
            Loop
        End If
        Return Result.ToString
    End Function

    ''' <summary>
    ''' The bytes of a Base32 string (either case, padding optional, spaces ignored). A character
    ''' outside the alphabet throws a FormatException.
    ''' </summary>
    Public Function FromBase32String(ByVal Text As String) As Byte()
        Dim Result As New List(Of Byte)
        Dim Buffer As Integer = 0
        Dim BitsLeft As Integer = 0

        If Text Is Nothing Then Text = ""
        For Each C As Char In UCase(Replace(Text, " ", "")).TrimEnd("="c)
            Dim Value As Integer = Alphabet.IndexOf(C)
            If Value < 0 Then Throw New FormatException("Not a Base32 character: " & C)
            Buffer = ((Buffer << 5) Or Value) And &HFFFF
            BitsLeft += 5
            If BitsLeft >= 8 Then
                BitsLeft -= 8
                Result.Add(CByte((Buffer >> BitsLeft) And 255))
            End If
        Next
        Return Result.ToArray
    End Function

End Module
