Imports System.Reflection
Imports EldeRia
Imports EldeRia.EldeRia
Imports iTextSharp.text.pdf
Imports PeldeRex.PeldeRex

Public Class FormGeneratorPdfTests

    Private Const FormIni As String = "[Global]
PageWidth=400
PageHeight=500
[1]
BlockType=text
text=<b>Order</b> form
left=40
top=480
width=300
height=30
FontSize=14
[2]
Name=customer
LabelLeft=Name:
left=120
top=430
width=200
height=20
value=Jane
[3]
BlockType=check
Name=urgent
text=Urgent
value=Yes
left=40
top=390
width=100
height=14
[4]
BlockType=radio
groupid=pay
text=cash
left=40
top=360
width=80
height=14
[5]
BlockType=radio
groupid=pay
text=card
value=card
left=140
top=360
width=80
height=14
[6]
BlockType=drop
Name=size
Choices=S|M|L
value=M
left=40
top=320
width=80
height=20
[7]
BlockType=line
startx=40
starty=300
endx=360
endy=300
linewidth=2
[8]
BlockType=box
left=30
top=490
width=340
height=200
[9]
BlockType=button
Name=send
text=Send
action=submit
PostURL=http://127.0.0.1/forms
left=40
top=250
width=80
height=20
"

    <Fact>
    Public Sub RenderFieldsDrawsTheFormIni()
        Using evaluation As New EvaluationOver, folder As New FormFolder
            File.WriteAllText(folder.Item("form.ini"), FormIni)
            Dim pdf As New SelravioPDFNewLib("", "", "", False, False)
            pdf.NewDocument()
            pdf.SetPageSize(1, 400, 500)
            Dim render As MethodInfo = GetType(FormGenerator).GetMethod("RenderFields", BindingFlags.NonPublic Or BindingFlags.Instance)
            render.Invoke(New FormGenerator, {pdf, Nothing, New INIDatei(folder.Item("form.ini"), True, True), "U1", "", "0"})
            Dim bytes = pdf.SavePDFToArray
            File.WriteAllBytes("/tmp/ib/render.pdf", bytes)
            Dim reader As New PdfReader(bytes)
            For Each k In reader.AcroFields.Fields.Keys
                Console.WriteLine(k & " = " & reader.AcroFields.GetField(k) & " at " & String.Join(",", reader.AcroFields.GetFieldPositions(k)))
            Next
            Console.WriteLine(Encoding.GetEncoding(1252).GetString(reader.GetPageContent(1)))
            Console.WriteLine(File.ReadAllText(folder.Item("form.ini")))
        End Using
    End Sub
End Class
