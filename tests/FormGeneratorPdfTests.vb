Imports System.Reflection
Imports EldeRia
Imports EldeRia.EldeRia
Imports iTextSharp.text.pdf
Imports PeldeRex.PeldeRex

Public Class FormGeneratorPdfTests

    ''' <summary>
    ''' A 400 by 500 page with a text block, a named field with a label, a check box, two radio
    ''' buttons sharing groupid pay, a drop-down, a line, a box and a submit button. Tops count with
    ''' y growing upward.
    ''' </summary>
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

    ''' <summary>Where fields are in the PDF: name to "page,left,bottom,right,top".</summary>
    Private Shared Function Positions(ByVal Reader As PdfReader) As Dictionary(Of String, String)
        ' A field with two widgets, like the radio group, yields ten numbers, five per widget.
        Return Reader.AcroFields.Fields.Keys.ToDictionary(Function(n) n, Function(n) String.Join(",", Reader.AcroFields.GetFieldPositions(n)))
    End Function

    <Fact>
    Public Sub RenderFieldsDrawsTheFormIni()
        Using evaluation As New EvaluationOver, folder As New FormFolder
            File.WriteAllText(folder.Item("form.ini"), FormIni)
            Dim pdf As New SelravioPDFNewLib("", "", "", False, False)
            pdf.NewDocument()
            pdf.SetPageSize(1, 400, 500)
            ' The rendering GetPDFForm does once licensed; here it is reached behind the check.
            Dim render As MethodInfo = GetType(FormGenerator).GetMethod("RenderFields", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' U1 is the ID the submit action's URL carries as id=U1.
            render.Invoke(New FormGenerator, {pdf, Nothing, New INIDatei(folder.Item("form.ini")), "U1", "", "0"})
            Dim reader As New PdfReader(pdf.SavePDFToArray)
            Dim fields As AcroFields = reader.AcroFields
            ' Rectangles follow from the INI: customer at left 120, top 430, width 200, height 20
            ' spans 120 to 320 across and 410 to 430 up. Check box and radio widgets are 14 by 14,
            ' their height, not their width of 100 or 80. The drop-down also gets a size_invisible
            ' field on its own rectangle.
            Assert.Equal(New Dictionary(Of String, String) From {
                {"customer", "1,120,410,320,430"}, {"urgent", "1,40,376,54,390"}, {"pay", "1,40,346,54,360,1,140,346,154,360"},
                {"size_invisible", "1,40,300,120,320"}, {"size", "1,40,300,120,320"}, {"send", "1,40,230,120,250"}}, Positions(reader))
            ' Block 5's value card selects that radio, so group pay reads card; block 4 has no
            ' value.
            Assert.Equal({"Jane", "Yes", "card", "M"}, {"customer", "urgent", "pay", "size"}.Select(Function(n) fields.GetField(n)))
            Assert.Equal({"S", "M", "L"}, fields.GetListOptionExport("size"))
            ' The URL is the button's PostURL with /pdfforms.aspx?id= and the ID appended.
            Dim submit As PdfDictionary = fields.GetFieldItem("send").GetWidget(0).GetAsDict(PdfName.A)
            Assert.Equal("http://127.0.0.1/forms/pdfforms.aspx?id=U1", submit.GetAsDict(PdfName.F).GetAsString(PdfName.F).ToUnicodeString)
            ' Text block, label, the captions beside check box and radio buttons, line and box.
            Dim page As String = Encoding.GetEncoding(1252).GetString(reader.GetPageContent(1))
            For Each drawn As String In {"(Order)Tj", "( form)Tj", "(Name:)Tj", "(Urgent)Tj", "(cash)Tj", "(card)Tj", "40 300 m" & vbLf & "360 300 l", "30 290 340 200 re"}
                Assert.Contains(drawn, page)
            Next
            ' Unnamed fields got names and ungrouped ones a group of their own, kept in the form INI.
            Dim ini As New INIDatei(folder.Item("form.ini"))
            ' Block 2 had a name but no group and now has its name as groupid; block 4 had no name
            ' and now has a title.
            Assert.Equal("customer", ini.WertLesen("2", "groupid"))
            Assert.Matches("^[0-9a-f]{8}$", ini.WertLesen("4", "title"))
        End Using
    End Sub

    <Fact>
    Public Sub RenderingStepsOnPlainInput()
        Using evaluation As New EvaluationOver, folder As New FormFolder
            ' One named field and no other keys, so the properties step runs on defaults.
            File.WriteAllText(folder.Item("form.ini"), "[1]" & vbLf & "Name=plain" & vbLf)
            Dim ini As New INIDatei(folder.Item("form.ini"))
            Dim pdf As New SelravioPDFNewLib("", "", "", False, False)
            pdf.NewDocument()
            pdf.SetPageSize(1, 400, 500)
            Dim field As Integer = pdf.NewFormField("plain", 1)
            pdf.SetFormFieldPosition(field, 20, 120, 150, 20)
            Dim generator As New FormGenerator
            Dim steps As Func(Of String, Object(), Object) = Function(name, args) GetType(FormGenerator).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(generator, args)
            ' A label gives the library's line count; an empty comp flag leaves the field's own text parameters.
            Assert.Equal(1, CInt(steps("CreateLabel", {pdf, 1, 1, "Label", "40", 20.0, 100.0, 400.0, "0", "", "000000", False})))
            steps("SetFormFieldProperties", {field, pdf, ini, ini, "1", "", 150.0, "0"})
            ' The Ff entry may be absent when no flag is set, so Nothing counts as 0 before the
            ' two bits are masked.
            Dim flags As PdfNumber = New PdfReader(pdf.SavePDFToArray).AcroFields.GetFieldItem("plain").GetMerged(0).GetAsNumber(PdfName.FF)
            Assert.Equal(0, If(flags Is Nothing, 0, flags.IntValue) And (PdfFormField.FF_DONOTSPELLCHECK Or PdfFormField.FF_DONOTSCROLL))
        End Using
    End Sub

    <Fact>
    Public Sub GetPDFFormRefusesBehindTheLicenceCheck()
        ' Setting MONO_EVENTLOG_TYPE to local: points Mono's event log at a folder in the scratch
        ' directory so the entry can be read back. The saved value is restored in Finally.
        Dim savedEventLog As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")
        Using evaluation As New EvaluationOver, folder As New FormFolder
            Try
                Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(folder.Path, "events"))
                File.WriteAllText(folder.Item("form.ini"), FormIni)
                Dim uniqueID As String = ""
                ' While the licence check fails, GetPDFForm returns an empty result and writes no
                ' file.
                Assert.Empty(New FormGenerator().GetPDFForm(folder.Item("form.pdf"), uniqueID))
                Assert.False(File.Exists(folder.Item("form.pdf")))
                Assert.Contains("Product not licensed", New EventLog("Selravio").Entries.Cast(Of EventLogEntry).Single.Message)
                ' However many generators are made, the process-wide event keeps one handler of theirs, holding none.
                Dim second As New FormGenerator
                ' AppDomain keeps its UnhandledException handlers in a private delegate field.
                ' Exactly one entry of its invocation list must come from FormGenerator, and a
                ' Target of Nothing marks a Shared method.
                Dim handlers As FieldInfo = GetType(AppDomain).GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).Single(Function(f) f.FieldType Is GetType(UnhandledExceptionEventHandler))
                Assert.Null(Assert.Single(CType(handlers.GetValue(AppDomain.CurrentDomain), [Delegate]).GetInvocationList, Function(h) h.Method.DeclaringType Is GetType(FormGenerator)).Target)
                ' The form INI still got its ID.
                Assert.Matches("^[0-9A-F]{32}$", uniqueID)
                Assert.Equal(uniqueID, New INIDatei(folder.Item("form.ini")).WertLesen("Settings", "UniqueID"))
            Finally
                Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", savedEventLog)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PdfUtilitiesWorkOnPdfsMadeHere()
        Using folder As New FormFolder
            Using picture As New Drawing.Bitmap(40, 20)
                picture.Save(Path.Combine(folder.Path, "pic.png"), Drawing.Imaging.ImageFormat.Png)
            End Using
            ' The page takes the 200 by 100 given, not the picture's 40 by 20, as
            ' GetDAPageDimension reports through x and y.
            File.WriteAllBytes(folder.Item("pic.pdf"), FormGenerator.PDFFromImage(folder.Item("pic.png"), 200, 100))
            Dim x, y As Integer
            Assert.True(FormGenerator.GetDAPageDimension(folder.Item("pic.pdf"), x, y))
            Assert.Equal({200, 100}, {x, y})
            Dim pdf As New SelravioPDFNewLib("", "", "", False, False)
            pdf.NewDocument()
            pdf.SetPageSize(1, 300, 200)
            pdf.CreateTextBlock(1, "Hello world", 20, 180, 200, 30)
            Dim email As Integer = pdf.NewFormField("email", 1)
            pdf.SetFormFieldPosition(email, 20, 120, 150, 20)
            pdf.SetFormFieldValue(email, "a@b.c")
            Dim form As String = folder.Item("form.pdf")
            pdf.SavePDFToFile(form)
            Assert.Equal("Hello world", FormGenerator.DocumentContent(form).Pages.Single)
            ' The import writes the page count and size into [Global], and the field as block 1
            ' with the left, top, width and height it was placed with.
            FormGenerator.ImportPDF2IniFile(form, folder.Item("form.ini"))
            Dim ini As New INIDatei(folder.Item("form.ini"))
            Assert.Equal({"1", "300", "200"}, {"Pages", "PageWidth", "PageHeight"}.Select(Function(k) ini.WertLesen("Global", k)))
            Assert.Equal({"Form", "email", "a@b.c", "1", "20", "120", "150", "20"}, {"BlockType", "Name", "value", "page", "left", "top", "width", "height"}.Select(Function(k) ini.WertLesen("1", k)))
            ' The eID values land in the document Info and the expiry date in its JavaScript,
            ' while the field value survives both rewrites.
            FormGenerator.entereid(form, New SelravioPDFNewLib.eID With {.Name = "Doe", .FirstName = "Jane"})
            FormGenerator.PatchExpiryDate(form, New SelravioPDFNewLib.eID, "12/31/2999", "Expired")
            Dim reader As New PdfReader(form)
            Assert.Equal({"Doe", "Jane"}, {reader.Info("eID.Name"), reader.Info("eID.FirstName")})
            Assert.Contains("12/31/2999", reader.JavaScript)
            Assert.Equal("a@b.c", reader.AcroFields.GetField("email"))
            ' The picture attached and also added as a page.
            reader = New PdfReader(FormGenerator.FormAttachFiles(form, {New FileInfo(folder.Item("pic.png"))}))
            Assert.Equal(2, reader.NumberOfPages)
            Assert.Equal("pic.png", reader.Catalog.GetAsDict(PdfName.NAMES).GetAsDict(PdfName.EMBEDDEDFILES).GetAsArray(PdfName.NAMES).GetAsString(0).ToUnicodeString)
            ' Normalized with its form flattened: the value stays as page content, the field goes.
            Assert.True(FormGenerator.NormalizePDF(form, "", "", True, folder.Item("flat.pdf")))
            reader = New PdfReader(folder.Item("flat.pdf"))
            Assert.Empty(reader.AcroFields.Fields)
            Assert.Contains("Hello world", FormGenerator.DocumentContent(folder.Item("flat.pdf")).Pages.Single)
            Assert.Equal(14, FormGenerator.FontList.Count)
            Assert.Equal("Courier", FormGenerator.FontList(1))
        End Using
    End Sub

    <Fact>
    Public Sub PdfUtilitiesLeaveWhatTheyCannotUse()
        Using folder As New FormFolder
            Dim pdf As New SelravioPDFNewLib("", "", "", False, False)
            pdf.NewDocument()
            pdf.SavePDFToFile(folder.Item("a.pdf"))
            Dim original() As Byte = File.ReadAllBytes(folder.Item("a.pdf"))
            Dim x, y As Integer
            ' The fourth argument picks the page, and a one-page document has no page 2. A file
            ' that does not exist also gives False.
            Assert.False(FormGenerator.GetDAPageDimension(folder.Item("a.pdf"), x, y, 2))
            Assert.False(FormGenerator.GetDAPageDimension(folder.Item("missing.pdf"), x, y))
            ' No name, no change; a file that cannot be saved as PDF is put back as it was.
            FormGenerator.entereid(folder.Item("a.pdf"), New SelravioPDFNewLib.eID With {.Name = " "})
            Assert.Equal(original, File.ReadAllBytes(folder.Item("a.pdf")))
            File.WriteAllText(folder.Item("broken.pdf"), "not a PDF")
            FormGenerator.entereid(folder.Item("broken.pdf"), New SelravioPDFNewLib.eID With {.Name = "Doe"})
            ' Only the two files remain, so the failed save leaves nothing behind, and broken.pdf
            ' keeps its text.
            Assert.Equal({"a.pdf", "broken.pdf"}, Directory.GetFiles(folder.Path).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
            Assert.Equal("not a PDF", File.ReadAllText(folder.Item("broken.pdf")))
            ' Only an INI path is written; with "1" images are attached without a page.
            FormGenerator.ImportPDF2IniFile(folder.Item("a.pdf"), folder.Item("a.txt"))
            Assert.False(File.Exists(folder.Item("a.txt")))
            ' With "1", the attached file adds no page, so the one-page document stays at one
            ' page.
            Assert.Equal(1, New PdfReader(FormGenerator.FormAttachFiles(folder.Item("a.pdf"), {New FileInfo(folder.Item("broken.pdf"))}, "1")).NumberOfPages)
        End Using
    End Sub
End Class
