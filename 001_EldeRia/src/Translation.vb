''' <summary>
''' Texts shown to the user. The library holds no translation table, so every text is shown as
''' written.
''' </summary>
Module Translation

    ''' <summary>
    ''' The text in the user's language; with no translation table, the text itself.
    ''' </summary>
    Public Function Translate(ByVal Text As String) As String
        Return Text
    End Function

End Module
