' Stand-in for the maker's PDF library PeldeRex (PeldeRex.PeldeRex.SelravioPDFNewLib), which can't be
' had here. It works over iTextSharp.LGPLv2.Core and has only the members FormGenerator calls.
' Coordinates are PDF points with y from the page's bottom; "Top" is the upper edge of a block.
' The document is kept as bytes; what is drawn and the form fields created wait in memory and go into
' the document before any change of pages and on saving. The licence key is not looked at:
' FormGenerator does its own check.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace PeldeRex
    Partial Public Class SelravioPDFNewLib

        ''' <summary>Name parts that entereid writes into the document information.</summary>
        Public Structure eID
            Public Name As String
            Public Surname As String
            Public FirstName As String
        End Structure

        ''' <summary>The text of a document, one entry per page.</summary>
        Public Class PDFDocument
            Public Pages As New List(Of String)
        End Class

        Private _pdf As Byte()
        Private _password As String = ""
        Private ReadOnly _drawings As New List(Of Action(Of PdfStamper))
        Private ReadOnly _info As New Dictionary(Of String, String)
        Private ReadOnly _privateInfo As New Dictionary(Of String, String)
        Private ReadOnly _scripts As New Dictionary(Of String, String)

        ''' <summary>Loads PDFPath (opened with Password) when it is given. The two flags are not used.</summary>
        Public Sub New(ByVal LicenseKey As String, ByVal PDFPath As String, ByVal Password As String, ByVal Unused1 As Boolean, ByVal Unused2 As Boolean)
            If PDFPath <> "" Then LoadPDFFromFile(PDFPath, False, Password)
        End Sub

#Region "Document and pages"
        Private Function OpenReader() As PdfReader
            Return If(_password = "", New PdfReader(_pdf), New PdfReader(_pdf, Encoding.UTF8.GetBytes(_password)))
        End Function

        Private Shared Function OpenReader(ByVal Path As String, ByVal Password As String) As PdfReader
            Return If(Password = "", New PdfReader(Path), New PdfReader(Path, Encoding.UTF8.GetBytes(Password)))
        End Function

        ' Runs work over the reader's document with a stamper and returns the new document.
        Private Shared Function Stamped(ByVal Reader As PdfReader, ByVal Work As Action(Of PdfStamper)) As Byte()
            Using ms As New MemoryStream
                Dim st As New PdfStamper(Reader, ms)
                If Work IsNot Nothing Then Work(st)
                st.Close()
                Reader.Close()
                Return ms.ToArray
            End Using
        End Function

        ' Puts what was drawn and the fields created so far into the document, then applies work.
        Private Sub Change(Optional ByVal Work As Action(Of PdfStamper) = Nothing)
            Dim pending As New List(Of Action(Of PdfStamper))(_drawings)
            _drawings.Clear()
            _pdf = Stamped(OpenReader(), Sub(st)
                                             For Each d In pending
                                                 d(st)
                                             Next
                                             AddFields(st)
                                             If Work IsNot Nothing Then Work(st)
                                         End Sub)
        End Sub

        Private Shared Function BlankPDF(ByVal Width As Single, ByVal Height As Single, Optional ByVal Picture As Image = Nothing) As Byte()
            Using ms As New MemoryStream
                Dim doc As New Document(New Rectangle(Width, Height), 0, 0, 0, 0)
                Dim wr As PdfWriter = PdfWriter.GetInstance(doc, ms)
                doc.Open()
                wr.PageEmpty = False
                If Picture IsNot Nothing Then
                    Picture.ScaleToFit(Width, Height)
                    Picture.SetAbsolutePosition((Width - Picture.ScaledWidth) / 2, (Height - Picture.ScaledHeight) / 2)
                    wr.DirectContent.AddImage(Picture)
                End If
                doc.Close()
                Return ms.ToArray
            End Using
        End Function

        ''' <summary>Starts a new document of one blank A4 page; pending drawings and fields are dropped.</summary>
        Public Sub NewDocument()
            _pdf = BlankPDF(595, 842)
            _password = ""
            _drawings.Clear()
            _fields.Clear()
        End Sub

        ''' <summary>Loads a PDF file as the current document (Password opens an encrypted one).</summary>
        Public Function LoadPDFFromFile(ByVal FileName As String, Optional ByVal Unused1 As Boolean = False, Optional ByVal Password As String = "", Optional ByVal Unused2 As String = "", Optional ByVal Unused3 As Boolean = False, Optional ByVal Unused4 As String = "", Optional ByVal Unused5 As String = "", Optional ByVal Unused6 As String = "", Optional ByVal Unused7 As String = "", Optional ByVal Unused8 As String = "", Optional ByVal Unused9 As String = "") As Boolean
            _pdf = File.ReadAllBytes(FileName)
            _password = If(Password, "")
            _drawings.Clear()
            _fields.Clear()
            Return True
        End Function

        ''' <summary>Number of pages of the current document, 0 without one.</summary>
        Public ReadOnly Property Pages As Integer
            Get
                If _pdf Is Nothing Then Return 0
                Return OpenReader().NumberOfPages
            End Get
        End Property

        Public Sub GetPageSize(ByVal Page As Integer, ByRef Width As Integer, ByRef Height As Integer)
            Dim r As Rectangle = OpenReader().GetPageSizeWithRotation(Page)
            Width = CInt(r.Width)
            Height = CInt(r.Height)
        End Sub

        Public Sub SetPageSize(ByVal Page As Integer, ByVal Width As Integer, ByVal Height As Integer)
            Change(Sub(st)
                       If Page < 1 Or Page > st.Reader.NumberOfPages Then Exit Sub
                       Dim pg As PdfDictionary = st.Reader.GetPageN(Page)
                       pg.Put(PdfName.MEDIABOX, New PdfRectangle(Width, Height))
                       pg.Remove(PdfName.CROPBOX)
                   End Sub)
        End Sub

        ''' <summary>Inserts Count blank pages at Position, each of the size of the page before it.</summary>
        Public Sub InsertPages(ByVal Position As Integer, ByVal Count As Integer)
            Change(Sub(st)
                       Dim size As Rectangle = st.Reader.GetPageSize(Math.Max(1, Math.Min(Position - 1, st.Reader.NumberOfPages)))
                       For i As Integer = 1 To Count
                           st.InsertPage(Position, size)
                       Next
                   End Sub)
        End Sub

        ''' <summary>Deletes Count pages from page Start on.</summary>
        Public Sub DeletePages(ByVal Start As Integer, ByVal Count As Integer)
            Change()
            Dim r As PdfReader = OpenReader()
            Dim keep As New List(Of Integer)
            For p As Integer = 1 To r.NumberOfPages
                If p < Start Or p >= Start + Count Then keep.Add(p)
            Next
            r.SelectPages(keep)
            _pdf = Stamped(r, Nothing)
        End Sub

        ''' <summary>Appends Count copies of page Page's content (not its fields). The flag is not used.</summary>
        Public Sub ClonePage(ByVal Page As Integer, ByVal Count As Integer, Optional ByVal Unused As Boolean = False)
            If Count < 1 Then Exit Sub
            Change()
            Dim source As New PdfReader(_pdf)
            Change(Sub(st)
                       Dim size As Rectangle = st.Reader.GetPageSize(Page)
                       For i As Integer = 1 To Count
                           Dim n As Integer = st.Reader.NumberOfPages + 1
                           st.InsertPage(n, size)
                           st.GetUnderContent(n).AddTemplate(st.GetImportedPage(source, Page), 0, 0)
                       Next
                   End Sub)
        End Sub

        ''' <summary>Puts the pages (and fields) of another PDF after (Append) or before the current ones.</summary>
        Public Sub MergeDocument2Current(ByVal FileName As String, ByVal Append As Boolean)
            Change()
            Using ms As New MemoryStream
                Dim copy As New PdfCopyFields(ms)
                Dim other As New PdfReader(FileName)
                copy.AddDocument(If(Append, OpenReader(), other))
                copy.AddDocument(If(Append, other, OpenReader()))
                copy.Close()
                _pdf = ms.ToArray
            End Using
        End Sub

        ''' <summary>Rewrites the document; reading it repairs a broken cross-reference table.</summary>
        Public Sub FixDocument()
            Change()
        End Sub

        ''' <summary>Drops the optional-content (layer) settings, so every layer shows and prints.</summary>
        Public Sub MergeLayers()
            Change(Sub(st) st.Reader.Catalog.Remove(PdfName.OCPROPERTIES))
        End Sub

        Public Sub RemoveXFAEntries()
            Change(Sub(st)
                       Dim form As PdfDictionary = st.Reader.Catalog.GetAsDict(PdfName.ACROFORM)
                       If form IsNot Nothing Then form.Remove(PdfName.XFA)
                   End Sub)
        End Sub

        ''' <summary>Sets every page's tab order (/Tabs): "R" rows, "C" columns, "S" structure.</summary>
        Public Sub SetTabOrderMode(ByVal Mode As String)
            Change(Sub(st)
                       For p As Integer = 1 To st.Reader.NumberOfPages
                           st.Reader.GetPageN(p).Put(New PdfName("Tabs"), New PdfName(Mode))
                       Next
                   End Sub)
        End Sub
#End Region

#Region "Information and scripts"
        Public Sub SetInformation(ByVal Author As String, ByVal Title As String, ByVal Subject As String, ByVal Keywords As String, ByVal Producer As String, ByVal Creator As String)
            SetPublicCustomInfo("Author", Author)
            SetPublicCustomInfo("Title", Title)
            SetPublicCustomInfo("Subject", Subject)
            SetPublicCustomInfo("Keywords", Keywords)
            SetPublicCustomInfo("Producer", Producer)
            SetPublicCustomInfo("Creator", Creator)
        End Sub

        ''' <summary>An entry of the document information dictionary (shown by viewers).</summary>
        Public Sub SetPublicCustomInfo(ByVal Key As String, ByVal Value As String)
            If Value <> "" Then _info(Key) = Value
        End Sub

        ''' <summary>A private entry, kept in the catalog's /PieceInfo /PeldeRex /Private dictionary.</summary>
        Public Sub SetCustomInfo(ByVal Key As String, ByVal Value As String)
            If Value <> "" Then _privateInfo(Key) = Value
        End Sub

        ''' <summary>Writes the eID name parts into the document information (eID.Name, eID.Surname, eID.FirstName).</summary>
        Public Sub entereid(ByVal eid As eID)
            SetPublicCustomInfo("eID.Name", eid.Name)
            SetPublicCustomInfo("eID.Surname", eid.Surname)
            SetPublicCustomInfo("eID.FirstName", eid.FirstName)
        End Sub

        ''' <summary>A document script named Title: after ExpireDate (as JavaScript's Date reads it, e.g. 12/31/2999) it shows Message and closes the document.</summary>
        Public Sub SetexpiryDate(Optional ByVal ExpireDate As String = "12/31/2999", Optional ByVal Message As String = "", Optional ByVal Title As String = "DocExpiry")
            If Message = "" Then Message = "This document has expired."
            _scripts(Title) = "if (new Date() > new Date(" & JSString(ExpireDate) & ")) { app.alert(" & JSString(Message) & "); this.closeDoc(true); }"
        End Sub

        ''' <summary>A document script that puts today's date into field Title when the document opens;
        ''' a "fixedtoday..." field only while it is still empty.</summary>
        Public Sub addscript(ByVal Title As String)
            Dim condition As String = If(LCase(Title).StartsWith("fixed"), " && f.value == """"", "")
            _scripts("date_" & Title) = "var f = this.getField(" & JSString(Title) & "); if (f" & condition & ") f.value = util.printd(""dd.mm.yyyy"", new Date());"
        End Sub

        Private Shared Function JSString(ByVal Text As String) As String
            Return """" & Replace(Replace(Replace(Replace(If(Text, ""), "\", "\\"), """", "\"""), vbCr, "\r"), vbLf, "\n") & """"
        End Function

        ' Information, private information and scripts go in on every save.
        Private Sub AddInformation(ByVal st As PdfStamper)
            Dim info As New System.util.NullValueDictionary(Of String, String)
            For Each kv In _info
                info(kv.Key) = kv.Value
            Next
            st.MoreInfo = info
            If _privateInfo.Count > 0 Then
                Dim priv As New PdfDictionary
                For Each kv In _privateInfo
                    priv.Put(New PdfName(kv.Key), New PdfString(kv.Value, PdfObject.TEXT_UNICODE))
                Next
                Dim app As New PdfDictionary
                app.Put(New PdfName("LastModified"), New PdfDate())
                app.Put(New PdfName("Private"), priv)
                Dim piece As New PdfDictionary
                piece.Put(New PdfName("PeldeRex"), app)
                st.Reader.Catalog.Put(New PdfName("PieceInfo"), piece)
            End If
            For Each kv In _scripts
                st.Writer.AddJavaScript(kv.Key, kv.Value)
            Next
        End Sub

        ''' <summary>The document with everything drawn, its fields, information and scripts. The parameters are not used.</summary>
        Public Function SavePDFToArray(Optional ByVal Unused1 As String = "", Optional ByVal Unused2 As String = "", Optional ByVal Unused3 As String = "") As Byte()
            Change()
            Return Stamped(OpenReader(), AddressOf AddInformation)
        End Function

        ''' <summary>Writes SavePDFToArray's result to FileName. The other parameters are not used.</summary>
        Public Function SavePDFToFile(ByVal FileName As String, Optional ByVal Unused1 As Boolean = False, Optional ByVal Unused2 As String = "", Optional ByVal Unused3 As Boolean = False, Optional ByVal Unused4 As Boolean = False, Optional ByVal Unused5 As String = "", Optional ByVal Unused6 As String = "") As Boolean
            File.WriteAllBytes(FileName, SavePDFToArray())
            Return True
        End Function
#End Region

#Region "Utilities"
        ''' <summary>The PDF at PDFFilePath with Files embedded as attachments; each image also becomes an
        ''' extra page (fitted to page 1's size) unless DoNotAddImagesAsExtraPages is "1".</summary>
        Default Public ReadOnly Property Item(ByVal PDFFilePath As String, ByVal Files() As FileInfo, Optional ByVal DoNotAddImagesAsExtraPages As String = "0") As Byte()
            Get
                Return Stamped(New PdfReader(PDFFilePath), Sub(st)
                    Dim size As Rectangle = st.Reader.GetPageSize(1)
                    For Each f As FileInfo In Files
                        st.AddFileAttachment(f.Name, File.ReadAllBytes(f.FullName), f.Name, f.Name)
                        If Trim(DoNotAddImagesAsExtraPages) <> "1" AndAlso InStr(".jpg.jpeg.png.gif.bmp.tif.tiff.", LCase(f.Extension) & ".") > 0 Then
                            Dim img As Image = Image.GetInstance(f.FullName)
                            img.ScaleToFit(size.Width, size.Height)
                            img.SetAbsolutePosition(0, size.Height - img.ScaledHeight)
                            Dim n As Integer = st.Reader.NumberOfPages + 1
                            st.InsertPage(n, size)
                            st.GetOverContent(n).AddImage(img)
                        End If
                    Next
                End Sub)
            End Get
        End Property

        ''' <summary>Width and height in points of the visible area (crop box, rotation applied) of a page.</summary>
        Public Shared Function GetDAPageDimension(ByVal PDFPath As String, ByRef X As Integer, ByRef Y As Integer, Optional ByVal Page As Integer = 1, Optional ByVal Password As String = "") As Boolean
            Dim r As PdfReader = OpenReader(PDFPath, Password)
            If Page < 1 Or Page > r.NumberOfPages Then Return False
            Dim box As Rectangle = r.GetCropBox(Page)
            Dim turned As Boolean = r.GetPageRotation(Page) Mod 180 <> 0
            X = CInt(If(turned, box.Height, box.Width))
            Y = CInt(If(turned, box.Width, box.Height))
            Return True
        End Function

        ''' <summary>A one-page PDF showing the image, fitted and centred; the page is px by py points,
        ''' or the image's size when they are 0.</summary>
        Public Function PDFFromImage(ByVal ImageFilePath As String, Optional ByVal px As Integer = 0, Optional ByVal py As Integer = 0) As Byte()
            Dim img As Image = Image.GetInstance(ImageFilePath)
            Return BlankPDF(If(px > 0, px, img.Width), If(py > 0, py, img.Height), img)
        End Function

        ''' <summary>The names of the fonts SelectDocFont knows, in the order of their IDs.</summary>
        Public ReadOnly Property FontList As Microsoft.VisualBasic.Collection
            Get
                Dim list As New Microsoft.VisualBasic.Collection
                For Each name As String In StandardFonts
                    list.Add(name)
                Next
                Return list
            End Get
        End Property

        ''' <summary>Rewrites a PDF to OutputPDF (or in place), flattening its form when Kill_AcroForm,
        ''' and hands back its XMP metadata.</summary>
        Public Function NormalizePDF(ByVal InputPDFPath As String, Optional ByVal SelravioLicensekey As String = "", Optional ByVal InputPDFPassword As String = "", Optional ByVal Kill_AcroForm As Boolean = False, Optional ByVal OutputPDF As String = "", Optional ByRef XMPData As String = "") As Boolean
            Dim r As PdfReader = OpenReader(InputPDFPath, InputPDFPassword)
            XMPData = If(r.Metadata Is Nothing, "", Encoding.UTF8.GetString(r.Metadata))
            Dim bytes As Byte() = Stamped(r, Sub(st) st.FormFlattening = Kill_AcroForm)
            File.WriteAllBytes(If(OutputPDF <> "", OutputPDF, InputPDFPath), bytes)
            Return True
        End Function

        ''' <summary>The text of every page of a PDF (simple fonts; text in form XObjects included).</summary>
        Public Function GetDocumentContent(ByVal PDFPath As String, Optional ByVal Password As String = "") As PDFDocument
            Dim r As PdfReader = OpenReader(PDFPath, Password)
            Dim doc As New PDFDocument
            For p As Integer = 1 To r.NumberOfPages
                Dim sb As New StringBuilder
                ReadText(r.GetPageContent(p), r.GetPageN(p).GetAsDict(PdfName.RESOURCES), sb)
                doc.Pages.Add(Regex.Replace(sb.ToString, "[ ]*\n\s*", vbLf).Trim)
            Next
            Return doc
        End Function

        Private Shared Sub ReadText(ByVal Content As Byte(), ByVal Resources As PdfDictionary, ByVal sb As StringBuilder)
            Dim fonts As PdfDictionary = If(Resources Is Nothing, Nothing, Resources.GetAsDict(PdfName.FONT))
            Dim xobjects As PdfDictionary = If(Resources Is Nothing, Nothing, Resources.GetAsDict(PdfName.XOBJECT))
            Dim mac As Boolean = False
            Dim parser As New PdfContentParser(New PrTokeniser(Content))
            Dim ops As New List(Of PdfObject)
            While parser.Parse(ops).Count > 0
                Select Case ops(ops.Count - 1).ToString
                    Case "Tf"
                        Dim font As PdfDictionary = If(fonts Is Nothing, Nothing, fonts.GetAsDict(CType(ops(0), PdfName)))
                        mac = font IsNot Nothing AndAlso PdfName.MacRomanEncoding.Equals(font.GetAsName(PdfName.ENCODING))
                    Case "Tj"
                        sb.Append(Decode(ops(0), mac))
                    Case "'", """"
                        sb.Append(vbLf).Append(Decode(ops(ops.Count - 2), mac))
                    Case "TJ"
                        For Each o As PdfObject In CType(ops(0), PdfArray).ArrayList
                            If o.IsString Then sb.Append(Decode(o, mac)) Else If CType(o, PdfNumber).FloatValue < -200 Then sb.Append(" ")
                        Next
                    Case "T*", "Tm", "ET"
                        sb.Append(vbLf)
                    Case "Td", "TD"
                        If CType(ops(1), PdfNumber).FloatValue <> 0 Then sb.Append(vbLf)
                    Case "Do"
                        Dim xo As PdfObject = If(xobjects Is Nothing, Nothing, PdfReader.GetPdfObject(xobjects.Get(CType(ops(0), PdfName))))
                        If TypeOf xo Is PrStream AndAlso PdfName.FORM.Equals(CType(xo, PrStream).GetAsName(PdfName.SUBTYPE)) Then
                            Dim res As PdfDictionary = CType(xo, PrStream).GetAsDict(PdfName.RESOURCES)
                            ReadText(PdfReader.GetStreamBytes(CType(xo, PrStream)), If(res, Resources), sb)
                        End If
                End Select
            End While
        End Sub

        Private Shared Function Decode(ByVal s As PdfObject, ByVal Mac As Boolean) As String
            Return PdfEncodings.ConvertToString(CType(s, PdfString).GetBytes, If(Mac, "MacRoman", "Cp1252"))
        End Function

        ''' <summary>Writes a form INI that FormGenerator renders back: [Global] Pages, PageWidth,
        ''' PageHeight; [pageN] PageWidth, PageHeight; one numbered section per field widget with
        ''' BlockType, Name, page, left, top, width, height and the field's value.</summary>
        Public Function ImportPDF2IniFile(ByVal PDFPath As String, ByVal IniPath As String, Optional ByVal PDFPassword As String = "", Optional ByVal LicenseKey As String = "") As Boolean
            Dim r As PdfReader = OpenReader(PDFPath, PDFPassword)
            Dim ini As New StringBuilder
            Dim size As Rectangle = r.GetPageSizeWithRotation(1)
            ini.AppendLine("[Global]").AppendLine("Pages=" & r.NumberOfPages).AppendLine("PageWidth=" & CInt(size.Width)).AppendLine("PageHeight=" & CInt(size.Height))
            For p As Integer = 1 To r.NumberOfPages
                size = r.GetPageSizeWithRotation(p)
                ini.AppendLine("[page" & p & "]").AppendLine("PageWidth=" & CInt(size.Width)).AppendLine("PageHeight=" & CInt(size.Height))
            Next
            Dim af As AcroFields = r.AcroFields
            Dim section As Integer = 0
            For Each name As String In af.Fields.Keys
                Dim kind As Integer = af.GetFieldType(name)
                Dim value As String = af.GetField(name)
                Dim item As AcroFields.Item = af.GetFieldItem(name)
                Dim pos As Single() = af.GetFieldPositions(name)
                For k As Integer = 0 To item.Size - 1
                    If pos Is Nothing OrElse pos.Length < k * 5 + 5 Then Exit For
                    section += 1
                    ini.AppendLine("[" & section & "]")
                    Select Case kind
                        Case AcroFields.FIELD_TYPE_RADIOBUTTON
                            Dim onValue As String = ""
                            For Each state As String In af.GetAppearanceStates(name)
                                If state <> "Off" AndAlso item.GetWidget(k).GetAsDict(PdfName.AP).GetAsDict(PdfName.N).Contains(New PdfName(state)) Then onValue = state
                            Next
                            ini.AppendLine("BlockType=radio").AppendLine("Name=" & name & "_" & onValue).AppendLine("groupid=" & name).AppendLine("text=" & onValue)
                            If value = onValue Then ini.AppendLine("value=" & onValue)
                        Case AcroFields.FIELD_TYPE_CHECKBOX
                            ini.AppendLine("BlockType=check").AppendLine("Name=" & name)
                            If value <> "" AndAlso value <> "Off" Then ini.AppendLine("value=" & value)
                        Case AcroFields.FIELD_TYPE_COMBO, AcroFields.FIELD_TYPE_LIST
                            ini.AppendLine("BlockType=drop").AppendLine("Name=" & name).AppendLine("Choices=" & Join(af.GetListOptionDisplay(name), "|")).AppendLine("ChoiceType=" & If(kind = AcroFields.FIELD_TYPE_LIST, "1", "2")).AppendLine("value=" & value)
                        Case AcroFields.FIELD_TYPE_PUSHBUTTON
                            ini.AppendLine("BlockType=button").AppendLine("Name=" & name)
                        Case Else
                            ini.AppendLine("BlockType=Form").AppendLine("Name=" & name).AppendLine("value=" & Replace(Replace(value, vbCrLf, "@@vbcrlf@@"), vbLf, "@@vbcrlf@@"))
                            If kind = AcroFields.FIELD_TYPE_SIGNATURE Then ini.AppendLine("type=signature")
                    End Select
                    ini.AppendLine("page=" & pos(k * 5)).AppendLine("left=" & Num(pos(k * 5 + 1))).AppendLine("top=" & Num(pos(k * 5 + 4)))
                    ini.AppendLine("width=" & Num(pos(k * 5 + 3) - pos(k * 5 + 1))).AppendLine("height=" & Num(pos(k * 5 + 4) - pos(k * 5 + 2)))
                Next
            Next
            File.WriteAllText(IniPath, ini.ToString, Encoding.Unicode)
            Return True
        End Function

        Private Shared Function Num(ByVal Value As Single) As String
            Return Math.Round(Value, 2).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
#End Region

    End Class
End Namespace
