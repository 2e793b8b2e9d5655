' Stand-in for Word's file handling: loads and saves the document model in a small UTF-8 XML
' format (see DESIGN.md), and writes a small PDF for ExportAsFixedFormat.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml.Linq

Namespace Microsoft.Office.Interop.Word

    Friend Module DocumentFile
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Private Function ToValue(s As String) As Object
            Dim d As Double
            If Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return d
            If s = "True" Then Return True
            If s = "False" Then Return False
            Return s
        End Function

        Private Sub ReadAttributes(el As XElement, target As Dictionary(Of String, Object), Optional prefix As String = "", Optional skip As String() = Nothing)
            For Each a As XAttribute In el.Attributes()
                Dim key As String = a.Name.LocalName
                If skip IsNot Nothing AndAlso skip.Contains(key) Then Continue For
                If prefix <> "" Then
                    If Not key.StartsWith(prefix) Then Continue For
                    key = key.Substring(prefix.Length)
                ElseIf key.Contains("."c) Then
                    Continue For
                End If
                target(key) = ToValue(a.Value)
            Next
        End Sub

        Private Sub WriteAttributes(el As XElement, source As Dictionary(Of String, Object), Optional prefix As String = "")
            For Each kv In source
                el.SetAttributeValue(prefix & kv.Key, Convert.ToString(kv.Value, Inv))
            Next
        End Sub

        ' ------------------------------------------------------------------ load

        Public Function Load(path As String) As Document
            Dim root As XElement
            Using reader As New StreamReader(path, Encoding.UTF8)
                root = XDocument.Load(reader, LoadOptions.PreserveWhitespace).Root
            End Using
            Dim d As New Document()
            ' Name and Path come from the file's own attributes when these are present, so they
            ' can differ from where the file was opened. In Word, Document.Name is always the
            ' file's name and Document.Path its folder.
            d.Name = If(root.Attribute("name")?.Value, IO.Path.GetFileName(path))
            d.Path = If(root.Attribute("path")?.Value, "")
            Dim marks As New Dictionary(Of String, Integer)
            For Each el As XElement In root.Elements()
                Select Case el.Name.LocalName
                    Case "p" : ReadParagraph(d, el, marks)
                    Case "table" : ReadTable(d, el, marks)
                    Case "styles"
                        For Each se As XElement In el.Elements("style")
                            Dim st As Style = d.Styles.GetOrAdd(se.Attribute("name").Value)
                            ReadAttributes(se, st.Font.Values, "font.")
                            ReadAttributes(se, st.ParagraphFormat.Values, "para.")
                            ReadAttributes(se, st.Settings.Values, "", {"name"})
                        Next
                    Case "lists"
                        For Each le As XElement In el.Elements("list")
                            Dim lt As ListTemplate = d.ListTemplates.Add(True, le.Attribute("name")?.Value)
                            Dim i As Integer = 0
                            For Each lv As XElement In le.Elements("level")
                                ReadAttributes(lv, lt.ListLevels.Levels(i).Values)
                                ReadAttributes(lv, lt.ListLevels.Levels(i).Font.Values, "font.")
                                i += 1
                            Next
                        Next
                    Case "view" : ReadAttributes(el, d.ActiveWindow.View.Values)
                    Case "background" : ReadAttributes(el, d.Background.Fill.Values)
                    Case "proofing" : ReadAttributes(el, d.Proofing.Values)
                    Case "pagesetup" : ReadAttributes(el, d.PageSetup.Values)
                End Select
            Next
            If d.Chars.Count = 0 OrElse d.Chars(d.Chars.Count - 1).Para Is Nothing Then
                d.Chars.Add(New CharItem With {.Ch = vbCr, .Para = New ParaData()})
            End If
            Return d
        End Function

        Private Function ReadParagraph(d As Document, el As XElement, marks As Dictionary(Of String, Integer)) As CharItem
            ReadInline(d, el, Nothing, 0, marks)
            Dim pd As New ParaData With {.Style = If(el.Attribute("style")?.Value, "正文")}
            ReadAttributes(el, pd.Format, "", {"style"})
            Dim mark As New CharItem With {.Ch = vbCr, .Para = pd}
            d.Chars.Add(mark)
            Return mark
        End Function

        Private Sub ReadBorders(el As XElement, b As Borders)
            If el Is Nothing Then Return
            For Each be As XElement In el.Elements("border")
                ReadAttributes(be, b(CType(CInt(be.Attribute("type").Value), WdBorderType)).Values, "", {"type"})
            Next
        End Sub

        Private Sub ReadTable(d As Document, el As XElement, marks As Dictionary(Of String, Integer))
            Dim t As New Table(d)
            ReadBorders(el.Element("borders"), t.Borders)
            For Each tr As XElement In el.Elements("tr")
                Dim row As New Row()
                ReadBorders(tr.Element("borders"), row.Borders)
                If tr.Attribute("shading") IsNot Nothing Then row.Shading.BackgroundPatternColor = CType(CInt(tr.Attribute("shading").Value), WdColor)
                t.RowList.Add(row)
                Dim cols As Integer = 0
                For Each td As XElement In tr.Elements("td")
                    t.Cells.Add(ReadParagraph(d, td, marks))
                    cols += 1
                Next
                If t.Columns = 0 Then t.Columns = cols
            Next
            If t.Cells.Count > 0 Then d.TableList.Add(t)
        End Sub

        Private Sub ReadInline(d As Document, el As XElement, font As Dictionary(Of String, Object), rev As Integer, marks As Dictionary(Of String, Integer))
            For Each node As XNode In el.Nodes()
                If TypeOf node Is XText Then
                    For Each ch As Char In DirectCast(node, XText).Value.Replace(vbCrLf, "").Replace(vbLf, "")
                        d.Chars.Add(New CharItem With {.Ch = ch, .Rev = rev, .Font = If(font Is Nothing, Nothing, New Dictionary(Of String, Object)(font))})
                    Next
                    Continue For
                End If
                Dim e As XElement = TryCast(node, XElement)
                If e Is Nothing Then Continue For
                Select Case e.Name.LocalName
                    Case "r"
                        Dim f As New Dictionary(Of String, Object)
                        If font IsNot Nothing Then f = New Dictionary(Of String, Object)(font)
                        ReadAttributes(e, f)
                        ReadInline(d, e, f, rev, marks)
                    Case "ins" : ReadInline(d, e, font, 1, marks)
                    Case "del" : ReadInline(d, e, font, 2, marks)
                    Case "field"
                        AddText(d, Document.FieldBegin & e.Attribute("code").Value & Document.FieldSep, font, rev)
                        ReadInline(d, e, font, rev, marks)
                        AddText(d, Document.FieldEnd, font, rev)
                    Case "bookmark"
                        Dim s As Integer = d.Chars.Count
                        ReadInline(d, e, font, rev, marks)
                        d.Bookmarks.Add(e.Attribute("name").Value, New Range(d, s, d.Chars.Count))
                    Case "bookmarkStart"
                        marks(e.Attribute("name").Value) = d.Chars.Count
                    Case "bookmarkEnd"
                        Dim name As String = e.Attribute("name").Value
                        If marks.ContainsKey(name) Then d.Bookmarks.Add(name, New Range(d, marks(name), d.Chars.Count))
                    Case "shape"
                        Dim a As Func(Of String, String, String) = Function(n, dflt) If(e.Attribute(n)?.Value, dflt)
                        Dim w As Single = CSng(Double.Parse(a("width", "100"), Inv)), h As Single = CSng(Double.Parse(a("height", "100"), Inv))
                        Dim sh As New InlineShape(d, w, h, CSng(Double.Parse(a("originalwidth", CStr(w)), Inv)), CSng(Double.Parse(a("originalheight", CStr(h)), Inv)))
                        If a("type", "picture") = "ole" Then
                            sh.Type = WdInlineShapeType.wdInlineShapeEmbeddedOLEObject
                            sh.OLEFormat = New OLEFormat With {.ProgID = a("progid", ""), .ClassType = a("classtype", a("progid", ""))}
                        End If
                        sh.AlternativeText = a("alt", "")
                        sh.Floating = a("floating", "false") = "true"
                        If a("lock", "false") = "true" Then sh.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                        Dim c As New CharItem With {.Ch = Document.ShapeChar, .Shape = sh, .Rev = rev}
                        sh.Item = c
                        d.Chars.Add(c)
                End Select
            Next
        End Sub

        Private Sub AddText(d As Document, text As String, font As Dictionary(Of String, Object), rev As Integer)
            For Each ch As Char In text
                d.Chars.Add(New CharItem With {.Ch = ch, .Rev = rev, .Font = If(font Is Nothing, Nothing, New Dictionary(Of String, Object)(font))})
            Next
        End Sub

        ' ------------------------------------------------------------------ save

        Public Sub Save(d As Document, path As String)
            Dim root As New XElement("document", New XAttribute("name", d.Name), New XAttribute("path", d.Path))
            Dim add As Action(Of XElement) = Sub(x)
                                                 root.Add(New XText(vbLf & "  "), x)
                                             End Sub
            Dim styles As New XElement("styles")
            For Each st As Style In d.Styles.List
                Dim se As New XElement("style", New XAttribute("name", st.NameLocal))
                WriteAttributes(se, st.Settings.Values)
                WriteAttributes(se, st.Font.Values, "font.")
                WriteAttributes(se, st.ParagraphFormat.Values, "para.")
                styles.Add(New XText(vbLf & "    "), se)
            Next
            styles.Add(New XText(vbLf & "  "))
            add(styles)
            If d.ListTemplates.Count > 0 Then
                Dim lists As New XElement("lists")
                For Each lt As ListTemplate In d.ListTemplates.List
                    Dim le As New XElement("list", New XAttribute("name", lt.Name))
                    For Each lv As ListLevel In lt.ListLevels.Levels
                        Dim x As New XElement("level")
                        WriteAttributes(x, lv.Values)
                        WriteAttributes(x, lv.Font.Values, "font.")
                        le.Add(x)
                    Next
                    lists.Add(le)
                Next
                add(lists)
            End If
            For Each pair In {Tuple.Create("view", CType(d.ActiveWindow.View, FormatHolder)), Tuple.Create("background", CType(d.Background.Fill, FormatHolder)),
                              Tuple.Create("proofing", d.Proofing), Tuple.Create("pagesetup", CType(d.PageSetup, FormatHolder))}
                If pair.Item2.Values.Count = 0 Then Continue For
                Dim x As New XElement(pair.Item1)
                WriteAttributes(x, pair.Item2.Values)
                add(x)
            Next

            Dim spans As List(Of FieldSpan) = d.FieldSpans()
            Dim i As Integer = 0
            While i < d.Chars.Count
                Dim mark As CharItem = d.MarkOf(i)
                Dim table As Table = d.TableList.FirstOrDefault(Function(t) t.Cells.Contains(mark))
                If table IsNot Nothing Then
                    Dim te As New XElement("table", WriteBorders(table.Borders))
                    Dim c As Integer = 0
                    For Each row As Row In table.RowList
                        Dim tr As New XElement("tr", WriteBorders(row.Borders))
                        If row.Shading.BackgroundPatternColor <> WdColor.wdColorAutomatic Then tr.SetAttributeValue("shading", CInt(row.Shading.BackgroundPatternColor))
                        For k As Integer = 1 To Math.Max(1, table.Columns)
                            If c >= table.Cells.Count Then Exit For
                            Dim cm As Integer = d.Chars.IndexOf(table.Cells(c))
                            tr.Add(WriteParagraph(d, "td", d.ParaStart(cm), cm, spans))
                            c += 1
                        Next
                        te.Add(tr)
                    Next
                    add(te)
                    i = d.Chars.IndexOf(table.Cells(table.Cells.Count - 1)) + 1
                    Continue While
                End If
                Dim m As Integer = d.Chars.IndexOf(mark)
                add(WriteParagraph(d, "p", i, m, spans))
                i = m + 1
            End While
            root.Add(New XText(vbLf))
            Using w As New StreamWriter(path, False, New UTF8Encoding(False))
                w.Write(root.ToString(SaveOptions.DisableFormatting))
                w.Write(vbLf)
            End Using
        End Sub

        Private Function WriteBorders(b As Borders) As XElement
            If b.Items.Count = 0 Then Return Nothing
            Dim x As New XElement("borders")
            For Each kv In b.Items
                Dim be As New XElement("border", New XAttribute("type", kv.Key))
                WriteAttributes(be, kv.Value.Values)
                x.Add(be)
            Next
            Return x
        End Function

        Private Function FontKey(c As CharItem) As String
            If c.Font Is Nothing OrElse c.Font.Count = 0 Then Return c.Rev.ToString()
            Return c.Rev & "|" & String.Join("|", c.Font.OrderBy(Function(k) k.Key).Select(Function(k) k.Key & "=" & Convert.ToString(k.Value, Inv)))
        End Function

        Private Function WriteParagraph(d As Document, tag As String, s As Integer, m As Integer, spans As List(Of FieldSpan)) As XElement
            Dim pe As New XElement(tag)
            Dim mark As CharItem = d.Chars(m)
            pe.SetAttributeValue("style", mark.Para.Style)
            WriteAttributes(pe, mark.Para.Format)
            Dim stack As New Stack(Of XElement)
            stack.Push(pe)
            Dim run As XElement = Nothing
            Dim runKey As String = Nothing
            Dim i As Integer = s
            While i <= m
                For Each bm As Bookmark In d.BookmarkList
                    If bm.Start = i Then stack.Peek().Add(New XElement("bookmarkStart", New XAttribute("name", bm.Name))) : run = Nothing
                    If bm.End = i Then stack.Peek().Add(New XElement("bookmarkEnd", New XAttribute("name", bm.Name))) : run = Nothing
                Next
                If i = m Then Exit While
                Dim c As CharItem = d.Chars(i)
                If c.Ch = Document.FieldBegin AndAlso spans.Any(Function(x) x.Begin = i) Then
                    Dim at As Integer = i
                    Dim sp As FieldSpan = spans.FirstOrDefault(Function(x) x.Begin = at)
                    Dim fe As New XElement("field", New XAttribute("code", New String(d.Chars.GetRange(i + 1, sp.Sep - i - 1).Select(Function(x) x.Ch).ToArray())))
                    stack.Peek().Add(fe)
                    stack.Push(fe)
                    run = Nothing
                    i = sp.Sep + 1
                    Continue While
                End If
                If c.Ch = Document.FieldEnd Then
                    If stack.Count > 1 Then stack.Pop()
                    run = Nothing
                ElseIf c.Shape IsNot Nothing Then
                    Dim sh As InlineShape = c.Shape
                    Dim se As New XElement("shape", New XAttribute("type", If(sh.OLEFormat Is Nothing, "picture", "ole")),
                        New XAttribute("width", sh.Width.ToString(Inv)), New XAttribute("height", sh.Height.ToString(Inv)),
                        New XAttribute("originalwidth", sh.OriginalWidth.ToString(Inv)), New XAttribute("originalheight", sh.OriginalHeight.ToString(Inv)))
                    If sh.OLEFormat IsNot Nothing Then se.Add(New XAttribute("progid", sh.OLEFormat.ProgID), New XAttribute("classtype", sh.OLEFormat.ClassType))
                    If sh.AlternativeText <> "" Then se.Add(New XAttribute("alt", sh.AlternativeText))
                    If sh.Floating Then se.Add(New XAttribute("floating", "true"))
                    If sh.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue Then se.Add(New XAttribute("lock", "true"))
                    stack.Peek().Add(se)
                    run = Nothing
                ElseIf c.Ch <> Document.FieldSep Then
                    Dim key As String = FontKey(c)
                    If run Is Nothing OrElse key <> runKey Then
                        run = New XElement("r")
                        If c.Font IsNot Nothing Then WriteAttributes(run, c.Font)
                        runKey = key
                        Dim holder As XElement = run
                        If c.Rev <> 0 Then holder = New XElement(If(c.Rev = 1, "ins", "del"), run)
                        stack.Peek().Add(holder)
                    End If
                    run.Add(c.Ch.ToString())
                End If
                i += 1
            End While
            ' Runs without formatting are written as plain text.
            For Each r As XElement In pe.Descendants("r").Where(Function(x) Not x.HasAttributes).ToList()
                r.ReplaceWith(r.Nodes())
            Next
            Return pe
        End Function
    End Module

    ''' <summary>Writes a one-page PDF: the page background (when shown) and the document's text.</summary>
    Friend Module PdfWriter
        Private Function Hex16(s As String) As String
            Dim sb As New StringBuilder("<FEFF")
            For Each b As Byte In Encoding.BigEndianUnicode.GetBytes(s)
                sb.Append(b.ToString("X2"))
            Next
            Return sb.Append(">").ToString()
        End Function

        ''' <summary>
        ''' The page is always 595 by 842 points, with 11-point Helvetica text starting at 50,800.
        ''' The document's page setup, margins, fonts, paragraph formatting and shapes play no part,
        ''' unlike Word's PDF export, which lays the page out from them.
        ''' </summary>
        Public Sub Write(path As String, title As String, text As String, backgroundRgb As Integer)
            Dim content As New StringBuilder()
            If backgroundRgb >= 0 Then
                Dim r As Double = (backgroundRgb And &HFF) / 255.0, g As Double = ((backgroundRgb >> 8) And &HFF) / 255.0, b As Double = ((backgroundRgb >> 16) And &HFF) / 255.0
                content.AppendFormat(CultureInfo.InvariantCulture, "{0:0.###} {1:0.###} {2:0.###} rg 0 0 595 842 re f" & vbLf, r, g, b)
            End If
            content.Append("BT /F1 11 Tf 14 TL 50 800 Td" & vbLf)
            For Each line As String In text.Split(New Char() {ChrW(13)})
                Dim ascii As New StringBuilder()
                For Each ch As Char In line
                    If ch = "("c OrElse ch = ")"c OrElse ch = "\"c Then ascii.Append("\"c)
                    ' Every character outside printable ASCII (codes 32 to 126) is drawn as "?",
                    ' so Chinese text prints as a row of question marks. Word's export draws each
                    ' character in its font.
                    ascii.Append(If(AscW(ch) >= 32 AndAlso AscW(ch) < 127, ch, "?"c))
                Next
                content.Append("(" & ascii.ToString() & ") Tj T*" & vbLf)
            Next
            content.Append("ET")
            ' The Subject entry carries the whole document text as UTF-16 with a byte-order mark,
            ' whereas Word's export fills Subject from the document's Subject property.
            Dim objects As New List(Of String) From {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                "<< /Length " & Encoding.ASCII.GetByteCount(content.ToString()) & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
                "<< /Title " & Hex16(title) & " /Subject " & Hex16(text) & " >>"}
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For k As Integer = 0 To objects.Count - 1
                offsets.Add(Encoding.ASCII.GetByteCount(pdf.ToString()))
                pdf.Append((k + 1) & " 0 obj" & vbLf & objects(k) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = Encoding.ASCII.GetByteCount(pdf.ToString())
            pdf.Append("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o As Integer In offsets
                pdf.Append(o.ToString("D10") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Count + 1) & " /Root 1 0 R /Info 6 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            File.WriteAllText(path, pdf.ToString(), Encoding.ASCII)
        End Sub
    End Module
End Namespace
