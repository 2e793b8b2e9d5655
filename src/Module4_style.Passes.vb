Partial Module Module4_style

    ''' <summary>
    ''' 文档有该样式时才应用到段落，没有则不做改动。
    ''' </summary>
    Private Sub ApplyStyleWithCheck(para As Word.Paragraph, styleName As String)
        Dim st As Word.Style
        ' Any exception from the lookup, not only a missing style, leaves the paragraph unchanged;
        ' the assignment sits outside the Try, so a failure while applying the style still
        ' propagates.
        Try
            st = Globals.ThisAddIn.Application.ActiveDocument.Styles(styleName)
        Catch
            Exit Sub
        End Try
        para.Style = st
    End Sub

    ''' <summary>
    ''' 公式段落：含公式（IsMathTypeShape），公式之外只有空格、Tab，至多还有一个早先的括号编号，
    ''' 如 (1)、(2-1)、（3.2）。句中嵌有公式的段落不算。
    ''' </summary>
    Private Function IsEquationParagraph(para As Word.Paragraph) As Boolean
        Dim doc As Word.Document = Globals.ThisAddIn.Application.ActiveDocument
        Dim r As Word.Range = para.Range
        ' Only the first MathType shape is tested, because the loop returns as soon as it reaches
        ' one.
        For Each shp As Word.InlineShape In r.InlineShapes
            If IsMathTypeShape(shp) Then
                ' The text on either side of the shape, joined together; para.Range ends with the
                ' paragraph mark, which TrimEnd strips before the match.
                Dim rest As String = doc.Range(r.Start, shp.Range.Start).Text & doc.Range(shp.Range.End, r.End).Text
                ' Example: a formula followed by a Tab and “(2-1)” leaves the Tab, “(2-1)” and the
                ' paragraph mark; once the mark is trimmed this matches. Text such as “其中 ” beside
                ' the formula fails. Half- and full-width brackets may mix, as in “(3.2）”.
                Return System.Text.RegularExpressions.Regex.IsMatch(rest.TrimEnd(vbCr(0)), "^[ \t]*([(（]\d+([.\-]\d+)*[)）])?[ \t]*$")
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' 公式段落（IsEquationParagraph）应用“公式”样式。
    ''' </summary>
    Public Sub 样式公式(para As Word.Paragraph)
        If IsEquationParagraph(para) Then ApplyStyleWithCheck(para, "公式")
    End Sub

    ''' <summary>
    ''' 每个表格的段落应用“表格”样式。
    ''' </summary>
    Public Sub 遍历所有表格()
        Dim doc As Word.Document = Globals.ThisAddIn.Application.ActiveDocument
        For Each tbl As Word.Table In doc.Tables
            For Each para As Word.Paragraph In tbl.Range.Paragraphs
                ApplyStyleWithCheck(para, "表格")
            Next
        Next
    End Sub

    ''' <summary>
    ''' 浮动图片转为嵌入型，再给每张图片所在段落应用“图件”样式。
    ''' </summary>
    Public Sub 遍历样式图片()
        Dim doc As Word.Document = Globals.ThisAddIn.Application.ActiveDocument
        ' Counting down from the last shape keeps the remaining indices valid, since a shape
        ' converted to inline leaves doc.Shapes.
        For i As Integer = doc.Shapes.Count To 1 Step -1
            Dim shp As Word.Shape = doc.Shapes(i)
            If shp.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then shp.ConvertToInlineShape()
        Next
        For Each ils As Word.InlineShape In doc.InlineShapes
            If ils.Type = Word.WdInlineShapeType.wdInlineShapePicture OrElse ils.Type = Word.WdInlineShapeType.wdInlineShapeLinkedPicture Then
                ApplyStyleWithCheck(ils.Range.Paragraphs(1), "图件")
            End If
        Next
    End Sub

    ''' <summary>
    ''' 图名、表名（图/表/Fig/Table 开头并带编号的段落）应用题注样式，删去手写编号后改为“标签 + SEQ 域”；
    ''' 公式段落交给 公式自动编号过程。
    ''' </summary>
    Public Sub 图表公式编号()
        Dim doc As Word.Document = Globals.ThisAddIn.Application.ActiveDocument
        Dim labels() As String = {"图", "表", "Fig", "Table"}
        Dim captionStyles() As String = {"图名", "表名", "Fig", "Table"}
        For k As Integer = 0 To labels.Length - 1
            Dim paras As New List(Of Word.Paragraph)
            For Each para As Word.Paragraph In doc.Paragraphs
                ' The label must come after optional leading whitespace, followed by an optional
                ' dot, spaces and then a digit. “图3-1 流程” and “Fig. 2” match. “图表说明” and “fig 2”
                ' do not, because case counts.
                If System.Text.RegularExpressions.Regex.IsMatch(para.Range.Text, "^\s*" & labels(k) & "\.?\s*\d") Then paras.Add(para)
            Next
            For Each para As Word.Paragraph In paras
                ApplyStyleWithCheck(para, captionStyles(k))
            Next
            ProcessCaptionPrefix(doc, paras, labels(k))
            For Each para As Word.Paragraph In paras
                ' The duplicate is collapsed to the paragraph start so para.Range stays as it is.
                ' InsertBefore grows r over the label, and collapsing to its end puts the SEQ
                ' field right after it. For 图, the result is “图” followed by a field showing 1, 2,
                ' … in document order.
                Dim r As Word.Range = para.Range.Duplicate
                r.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                r.InsertBefore(labels(k))
                r.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                doc.Fields.Add(r, Word.WdFieldType.wdFieldEmpty, "SEQ " & labels(k) & " \* ARABIC", False)
            Next
        Next

        Dim equations As New List(Of Word.Paragraph)
        For Each para As Word.Paragraph In doc.Paragraphs
            If IsEquationParagraph(para) Then equations.Add(para)
        Next
        For Each para As Word.Paragraph In equations
            公式自动编号过程(para)
        Next
    End Sub

End Module
