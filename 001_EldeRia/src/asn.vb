''' <summary>
''' Builds DER by hand for TSA's time-stamp request: prepends bytes, and wraps bytes in a tag with
''' their length.
''' </summary>
Friend Class asn

    ''' <summary>target becomes prefix followed by target.</summary>
    Public Shared Sub PreAddData(ByRef target() As Byte, ByVal prefix() As Byte)
        Dim joined(prefix.Length + target.Length - 1) As Byte
        Array.Copy(prefix, 0, joined, 0, prefix.Length)
        Array.Copy(target, 0, joined, prefix.Length, target.Length)
        target = joined
    End Sub

    ''' <summary>
    ''' data becomes tag, length, data. The length takes one byte below 128, else &amp;H80 plus the
    ''' count of the big-endian length bytes that follow (e.g. 300 gives 82 01 2C).
    ''' </summary>
    Public Shared Sub Encapsule(ByRef data() As Byte, ByVal tag As Byte)
        Dim length As New List(Of Byte)
        Dim rest As Integer = data.Length
        If rest < &H80 Then
            length.Add(CByte(rest))
        Else
            Do While rest > 0
                length.Insert(0, CByte(rest And &HFF))
                rest = rest >> 8
            Loop
            length.Insert(0, CByte(&H80 Or length.Count))
        End If
        length.Insert(0, tag)
        PreAddData(data, length.ToArray())
    End Sub

End Class
