' Reads page settings for a generated form from two INI files, a master file and a per-PDF file,
' and declares the records that hold a parsed form's pages and objects. ReadINIProperty does the
' actual lookup. Page_Width, Page_Height and PageCount each call it and then turn its string into
' an integer, falling back to a fixed default when conversion fails or the value is out of range.
' Page_Count works on its own: it opens an INI file by path and scans its numbered sections. Each
' function runs under On Error Resume Next, so failures show up only through Err.Number checks.
Namespace EldeRia

    Partial Public Class FormGenerator

        ''' <summary>
        ''' Returns the page width in points, 595 unless the INI value converts to an integer above
        ''' 10. For example, "612" gives 612, while "8" or "abc" leaves 595.
        ''' </summary>
        Private Function Page_Width(ByRef MasterIni As INIDatei, ByRef PDFIni As INIDatei, Optional ByRef Section As String = "Global") As Integer
            On Error Resume Next
            Dim PageWidth As String
            Dim retVal As Integer
            retVal = 595
            PageWidth = "595"
            ' The literal "595" is passed as the default, so a missing key still yields a usable
            ' width.
            PageWidth = ReadINIProperty(MasterIni, PDFIni, Section, "PageWidth", PageWidth)
            If PageWidth = "" Or PageWidth = Nothing Then
                PageWidth = "595"
            End If
            If Err.Number <> 0 Or retVal < 10 Then
                retVal = 595
            End If
            If PageWidth IsNot Nothing Then
                If PageWidth <> "" Then
                    ' Err is cleared so that the check below sees only a failure from this
                    ' conversion.
                    Err.Clear()
                    If CInt(PageWidth) > 10 Then
                        ' Under Resume Next, an error raised inside the If condition drops
                        ' execution into the If body, so this inner check keeps a failed CInt from
                        ' reaching the assignment.
                        If Err.Number = 0 Then
                            retVal = CInt(PageWidth)
                        End If
                    End If
                End If
            End If
            Err.Clear()

            Return retVal
            Err.Clear()
        End Function

        ''' <summary>
        ''' Returns the page height in points using the same rules as Page_Width, with 842 as the
        ''' fallback.
        ''' </summary>
        Private Function Page_Height(ByRef MasterIni As INIDatei, ByRef PDFIni As INIDatei, Optional ByRef Section As String = "Global") As Integer
            On Error Resume Next
            Dim PageHeight As String
            Dim retVal As Integer
            retVal = 842
            PageHeight = "842"
            PageHeight = ReadINIProperty(MasterIni, PDFIni, Section, "PageHeight", PageHeight)

            If PageHeight = "" Or PageHeight = Nothing Then
                PageHeight = "842"
            End If
            Err.Clear()

            If PageHeight IsNot Nothing Then
                If PageHeight <> "" Then
                    Err.Clear()
                    If CInt(PageHeight) > 10 Then
                        If Err.Number = 0 Then
                            retVal = CInt(PageHeight)
                        End If
                    End If
                End If
            End If

            ' The error check runs after the conversion here, so a CInt failure resets the height
            ' to 842 even if the body was entered.
            If Err.Number <> 0 Or retVal < 10 Then
                retVal = 842
            End If
            Err.Clear()
            Return retVal
            Err.Clear()
        End Function
        ''' <summary>
        ''' Resolves one setting, letting the PDF file override the master file. A value of the form
        ''' "[Section, Key] offset" is an indirect reference: for example, "[Layout, Margin] 10",
        ''' where Layout/Margin holds "100", resolves to "110". Without a comma, the key is
        ''' ValueName. A case-insensitive "none" maps to DefaultValue. If both files give nothing,
        ''' the Global section of each file is tried in turn.
        ''' </summary>
        Private Function ReadINIProperty(ByRef MasterIni As INIDatei, ByRef PDFIni As INIDatei, Section As String, ValueName As String, Optional ByVal DefaultValue As String = "") As String
            On Error Resume Next

            Dim PDFFormValue As String = ""
            Dim PDFFormValueOrigin As String = ""
            Dim PDFFormValueD As String = ""
            Dim ValueKey As String = ""
            Dim ExtractAmount As String = ""

            If DefaultValue Is Nothing Then
                DefaultValue = ""
            End If

            PDFIni.UseUniCode = True
            PDFIni.DoNotRetryWhenRead = True

            MasterIni.UseUniCode = True
            MasterIni.DoNotRetryWhenRead = True

            Dim PDFFormValueFormat As String
            Dim PDFFormPreliminaryValueDefault As String

            If MasterIni IsNot Nothing Then
                MasterIni.DoNotRetryWhenRead = True
                PDFFormValue = MasterIni.WertLesen(Section, ValueName, DefaultValue)
                PDFFormValueD = ""
                PDFFormValueD = Trim(PDFFormValue)
                ' This test is true only when the trimmed text starts with "[" and contains "]",
                ' which marks an indirect reference.
                If InStr(PDFFormValueD, "]") > 0 And Left(PDFFormValueD, 1) = "[" Then
                    ValueKey = ValueName
                    ExtractAmount = ""
                    ' Whatever follows the first "]" is the numeric offset. It is then cut from
                    ' the end of the text before the brackets are stripped.
                    ExtractAmount = Trim(Split(PDFFormValueD, "]")(1))
                    PDFFormValueD = Trim(Left(PDFFormValueD, Len(PDFFormValueD) - Len(ExtractAmount)))
                    PDFFormValueD = Trim(Replace(PDFFormValueD, "[", ""))
                    PDFFormValueD = Trim(Replace(PDFFormValueD, "]", ""))
                    If InStr(PDFFormValueD, ",") > 0 Then
                        ValueKey = Trim(Split(PDFFormValueD, ",")(1))
                        PDFFormValueD = Trim(Split(PDFFormValueD, ",")(0))
                    End If
                    PDFFormValue = MasterIni.WertLesen(PDFFormValueD, ValueKey, DefaultValue)
                    If Not PDFFormValue Is Nothing And Not ExtractAmount Is Nothing Then
                        If PDFFormValue <> "" And ExtractAmount <> "" Then
                            Err.Clear()
                            ' Both parts are parsed with Str2Double, summed and rounded by CInt,
                            ' which rounds halves to even. The whole number then goes back to a
                            ' string.
                            PDFFormValueFormat = CInt(PlainHelper.Str2Double(PDFFormValue) + PlainHelper.Str2Double(ExtractAmount))
                            If Not PDFFormValueFormat Is Nothing And Err.Number = 0 Then
                                If PDFFormValueFormat <> "" Then
                                    PDFFormValue = PDFFormValueFormat
                                End If
                            End If

                        End If
                    End If
                End If

            Else
                PDFFormValue = DefaultValue
            End If
            If PDFFormValue Is Nothing Then
                PDFFormValue = DefaultValue
            End If
            If LCase(Trim(PDFFormValue)) = "none" Then
                PDFFormValue = DefaultValue
            End If
            PDFFormValueD = ""
            PDFFormValueD = Trim(PDFFormValue)
            ' A value still wrapped entirely in brackets here is an unresolved reference, so it is
            ' treated as empty.
            If Right(PDFFormValueD, 1) = "]" And Left(PDFFormValueD, 1) = "[" Then
                PDFFormValue = ""
            End If
            If Trim(PDFFormValue) = "" Or PDFFormValue Is Nothing Then
                ' Only the creator and producer keys get a fixed vendor string when empty. That
                ' string is also written back to the master file under the requested section.
                If Trim(LCase(ValueName)) = "creator" Or Trim(LCase(ValueName)) = "producer" Then
                    PDFFormValue = "Selravio Limited"
                    MasterIni.WertSchreiben(Section, ValueName, PDFFormValue)
                End If
            End If

            If PDFIni IsNot Nothing Then
                PDFIni.DoNotRetryWhenRead = True
                ' The master result is passed as the default, so the PDF file wins only when it
                ' actually holds the key.
                PDFFormValueOrigin = PDFIni.WertLesen(Section, ValueName, PDFFormValue)
                PDFFormValueD = ""
                PDFFormValueD = Trim(PDFFormValueOrigin)
                If InStr(PDFFormValueD, "]") > 0 And Left(PDFFormValueD, 1) = "[" Then
                    ValueKey = ValueName
                    ExtractAmount = ""
                    ExtractAmount = Trim(Split(PDFFormValueD, "]")(1))
                    PDFFormValueD = Trim(Left(PDFFormValueD, Len(PDFFormValueD) - Len(ExtractAmount)))
                    PDFFormValueD = Trim(Replace(PDFFormValueD, "[", ""))
                    PDFFormValueD = Trim(Replace(PDFFormValueD, "]", ""))
                    If InStr(PDFFormValueD, ",") > 0 Then
                        ValueKey = Trim(Split(PDFFormValueD, ",")(1))
                        PDFFormValueD = Trim(Split(PDFFormValueD, ",")(0))
                    End If
                    PDFFormValueOrigin = PDFIni.WertLesen(PDFFormValueD, ValueKey, PDFFormValue)
                    If Not PDFFormValueOrigin Is Nothing And Not ExtractAmount Is Nothing Then
                        If PDFFormValueOrigin <> "" And ExtractAmount <> "" Then
                            Err.Clear()
                            PDFFormPreliminaryValueDefault = CInt(PlainHelper.Str2Double(PDFFormValueOrigin) + PlainHelper.Str2Double(ExtractAmount))
                            If Not PDFFormPreliminaryValueDefault Is Nothing And Err.Number = 0 Then
                                If PDFFormPreliminaryValueDefault <> "" Then
                                    PDFFormValueOrigin = PDFFormPreliminaryValueDefault
                                End If
                            End If
                        End If
                    End If

                End If
            Else
                PDFFormValueOrigin = PDFFormValue
            End If
            If PDFFormValueOrigin Is Nothing Then
                PDFFormValueOrigin = PDFFormValue
            End If
            If LCase(Trim(PDFFormValueOrigin)) = "none" Then
                PDFFormValueOrigin = DefaultValue
            End If
            PDFFormValueD = ""
            PDFFormValueD = Trim(PDFFormValueOrigin)
            If Right(PDFFormValueD, 1) = "]" And Left(PDFFormValueD, 1) = "[" Then
                PDFFormValueOrigin = ""
            End If

            ' Falls back to the Global section of the master file. This lookup passes an empty
            ' default, not DefaultValue.
            If PDFFormValueOrigin = "" Or PDFFormValueOrigin Is Nothing Then
                If MasterIni IsNot Nothing Then
                    PDFFormValueOrigin = MasterIni.WertLesen("Global", ValueName, "")
                End If
                If LCase(Trim(PDFFormValueOrigin)) = "none" Then
                    PDFFormValueOrigin = DefaultValue
                End If
            End If

            ' Falls back to the Global section of the PDF file, but only if the master Global
            ' lookup also came up empty.
            If PDFFormValueOrigin = "" Or PDFFormValueOrigin Is Nothing Then

                If PDFIni IsNot Nothing Then
                    PDFFormValueOrigin = PDFIni.WertLesen("Global", ValueName, "")
                End If
                If LCase(Trim(PDFFormValueOrigin)) = "none" Then
                    PDFFormValueOrigin = DefaultValue
                End If
            End If
            If LCase(Trim(PDFFormValueOrigin)) = "none" Then
                PDFFormValueOrigin = DefaultValue
            End If
            If PDFFormValueOrigin Is Nothing Then
                PDFFormValueOrigin = DefaultValue
            End If


            Err.Clear()

            Return PDFFormValueOrigin

            Err.Clear()

        End Function

        ''' <summary>
        ''' Takes a file path, not a loaded INI object, and returns the highest Page value found in
        ''' sections whose names are positive integers, with a minimum of 1. For example, sections
        ''' "Global", "1" and "2" holding Page=1 and Page=3 give 3.
        ''' </summary>
        Public Shared Function Page_Count(ByRef PDFIni As String)
            On Error Resume Next

            Dim retVal As Integer = 1
            If PDFIni IsNot Nothing Then
                If PDFIni <> "" Then
                    If System.IO.File.Exists(PDFIni) = True Then
                        Dim PDFIniFile As New INIDatei(PDFIni)

                        Dim Sections() As String
                        Dim Section As String
                        Dim PageNumber As String
                        Sections = PDFIniFile.SectionList
                        If Sections.Count > 0 Then
                            If Err.Number = 0 Then
                                For Each Section In Sections
                                    Err.Clear()

                                    ' Non-numeric section names such as "Global" fail CInt. The
                                    ' Err check below keeps them from being read.
                                    If CInt(Section) > 0 Then
                                        If Err.Number = 0 Then
                                            ' A missing Page key reads as "0", so that section
                                            ' does not raise the result.
                                            PageNumber = PDFIniFile.WertLesen(Section, "Page", "0")
                                            Err.Clear()

                                            If CInt(PageNumber) > 0 Then
                                                If Err.Number = 0 Then
                                                    If CInt(PageNumber) > retVal Then
                                                        retVal = CInt(PageNumber)
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()

            Return retVal

        End Function

        ''' <summary>
        ''' Returns Global/Pages as an integer of at least 1.
        ''' </summary>
        Private Function PageCount(ByRef MasterIni As INIDatei, ByRef PDFIni As INIDatei)
            On Error Resume Next

            Dim retVal As Integer = 1
            Dim tempValue As String
            tempValue = ReadINIProperty(MasterIni, PDFIni, "Global", "Pages", "")
            ' An empty or zero page count is written back as "1" into both files, so later reads
            ' agree. A negative or non-numeric value is only corrected in the return value below.
            If tempValue Is Nothing Or tempValue = "" Or tempValue = "0" Then
                MasterIni.WertSchreiben("Global", "Pages", "1")
                PDFIni.WertSchreiben("Global", "Pages", "1")
                tempValue = "1"
            End If
            Err.Clear()
            retVal = CInt(tempValue)

            If Err.Number <> 0 Or retVal < 1 Then
                retVal = 1
                Err.Clear()
            End If
            Err.Clear()

            Return retVal
            Err.Clear()

        End Function


        ''' <summary>
        ''' Pairs an object ID with its left coordinate.
        ''' </summary>
        Private Class ObjectLeft
            Public ObjectID As Integer = 0
            Public Left As Integer = 0
            Public Sub New(ByVal Object_ID As Integer, ByVal Object_Left As Integer)
                objectid = Object_ID
                left = Object_Left
            End Sub
        End Class

        ''' <summary>
        ''' Pairs an object ID with its top coordinate.
        ''' </summary>
        Private Class objecttop
            Public ObjectID As Integer = 0
            Public ObjectTop As Integer = 0
            Public Sub New(ByVal Object_ID As Integer, ByVal Object_Top As Integer)
                objectid = Object_ID
                Objecttop = Object_Top
            End Sub
        End Class

        ''' <summary>
        ''' Kinds of form element. notset (99) stands apart from the real types, so an unassigned
        ''' object is easy to detect.
        ''' </summary>
        Public Enum INIObjectType
            [text] = 0
            [textfield] = 1
            dropdown = 2
            image = 3
            line = 4
            checkbox = 5
            button = 6
            radio = 7
            notset = 99
        End Enum

        ''' <summary>
        ''' Describes one form element: its position and size, styling, content, validation settings
        ''' such as required, regex and maxchar, and the page it belongs to along with that page's
        ''' dimensions.
        ''' </summary>
        Public Structure INIObject
            Dim Title As String
            Dim Description As String
            Dim ID As String
            Dim GroupID As String
            Dim table As String
            Dim NoBRAfterHTML As Boolean
            Dim selection As String
            Dim ImagePath As String
            Dim ImageURL As String
            Dim ImageID As String
            Dim fontsize As Double
            Dim Font As String
            Dim TextColor As String
            Dim bgColor As String
            Dim bold As String
            Dim italics As String
            Dim Top As Double
            Dim Left As Double
            Dim Width As Double
            Dim Height As Double
            Dim TextContent As String
            Dim ObjectType As INIObjectType
            Dim Rendered As Boolean
            Dim checked As Boolean
            Dim justify As String
            Dim required As Boolean
            Dim regex As String
            Dim MultiLine As Boolean
            Dim page As Integer
            Dim PageWidth As Double
            Dim PageHeight As Double
            Dim maxchar As Integer
        End Structure

        ''' <summary>
        ''' One page of a form. ObjectCount accompanies the Objects array.
        ''' </summary>
        Public Structure Page
            Dim PageHeight As Integer
            Dim PageWidth As Integer
            Dim ObjectCount As Integer
            Dim PageNumber As Integer
            Dim Objects() As INIObject
        End Structure

        ''' <summary>
        ''' A whole parsed form, holding its pages and a separate PageCount.
        ''' </summary>
        Public Structure INIData
            Dim Pages() As Page
            Dim PageCount As Integer
        End Structure

    End Class

End Namespace
