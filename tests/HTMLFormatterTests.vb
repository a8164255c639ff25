Imports EldeRia

Public Class HTMLFormatterTests

    <Fact>
    Public Sub CleanUpFormHTMLKeepsOnlyTheSimpleFormattingOfAPaste()
        ' As a word processor pastes it: classes, Office styles, spans, language tags and o:p markers.
        Dim pasted As String = "<p class=""MsoNormal"" style=""margin-bottom:0cm;line-height:normal""><b><span lang=""DE"" style=""font-size:12.0pt;font-family:Arial"">Hello</span></b><span style=""font-size:12.0pt""> world</span><o:p></o:p></p>" & vbCrLf &
            "<p align=""center"" style=""text-align:center""><i><span lang=""DE"">cen</span></i><i>tered</i><b></b></p>"
        Assert.Equal("<p><b>Hello</b> world</p>" & vbCrLf & "<p align=""center""><i>centered</i></p>", HTMLFormatter.CleanUpFormHTML(pasted))
        ' A removed style property takes nothing after the style attribute with it.
        Assert.Equal("<p style=""color:red"" align=""center"">x</p>", HTMLFormatter.CleanUpFormHTML("<p style=""margin-left:10pt;color:red"" align=""center"">x</p>"))
    End Sub

    <Fact>
    Public Sub RemoveIllegalObjectsUnwrapsTheTagAndKeepsItsText()
        ' Bare tags only by default; with SimpleTagOnly False attributed ones as well.
        Assert.Equal("abc<p align=""left"">d</p>", HTMLFormatter.RemoveIllegalObjects("a<p>b</p>c<p align=""left"">d</p>", "p"))
        Assert.Equal("ab <font face=""Arial"">c</font>", HTMLFormatter.RemoveIllegalObjects("<span lang=""x"">a</span><span>b</span> <font face=""Arial"">c</font>", "span", False))
        Assert.Equal("x</span>", HTMLFormatter.RemoveIllegalObjects("x</span>", "span", False))
    End Sub
End Class
