Imports Word = Microsoft.Office.Interop.Word

Public Class PictureJobsTests
    Private Const Pictures As String =
        "<p>A<shape type=""picture"" width=""200"" height=""100""/></p>" &
        "<p>B<shape type=""picture"" width=""100"" height=""50""/></p>" &
        "<p>C<shape type=""picture"" width=""300"" height=""300""/></p>"

    Private Shared Function Size(doc As Word.Document, i As Integer) As String
        Return doc.InlineShapes(i).Width & "x" & doc.InlineShapes(i).Height
    End Function

    <Fact>
    Public Sub Pic1ToPic5_CopyPasteAndRestoreSizes()
        Dim doc = Host.OpenDoc(Pictures)
        doc.InlineShapes(1).Range.Select()
        Host.Click("pic1")
        Dim others = doc.Range(doc.InlineShapes(2).Range.Start, doc.InlineShapes(3).Range.End)
        others.Select()
        Host.Click("pic2")
        Assert.Equal("200x100", Size(doc, 2))
        Assert.Equal("200x100", Size(doc, 3))
        Host.Click("pic5")
        Assert.Equal("100x50", Size(doc, 2))
        Assert.Equal("300x300", Size(doc, 3))
        Host.Click("pic3")
        Assert.Equal("200x100", Size(doc, 2))
        Assert.Equal("100x100", Size(doc, 3))
        Host.Click("pic5")
        Host.Click("pic4")
        Assert.Equal("200x100", Size(doc, 2))
        Assert.Equal("200x200", Size(doc, 3))
        Assert.Equal("200x100", Size(doc, 1))
    End Sub

    <Fact>
    Public Sub PicButtons_WithoutPictureInSelection_Warn()
        Dim doc = Host.OpenDoc(Pictures)
        doc.Range(0, 1).Select()
        For Each id In {"pic1", "pic2", "pic3", "pic4", "pic5"}
            Assert.Contains(Host.Click(id), Function(s) s.Contains("请先选中要调整大小的图片"))
        Next
    End Sub

    <Fact>
    Public Sub Geshi2_RestoresEquationObjectsOnly()
        Dim doc = Host.OpenDoc("<p><shape type=""ole"" progid=""Equation.DSMT4"" width=""90"" height=""30"" originalwidth=""60"" originalheight=""20""/>" &
                               "<shape type=""ole"" progid=""Excel.Sheet.12"" width=""90"" height=""30"" originalwidth=""60"" originalheight=""20""/>" &
                               "<shape type=""picture"" width=""50"" height=""50"" originalwidth=""100"" originalheight=""100""/></p>")
        Dim seen = Host.Click("geshi2")
        Assert.Equal("60x20", Size(doc, 1))
        Assert.Equal("90x30", Size(doc, 2))
        Assert.Equal("50x50", Size(doc, 3))
        Assert.Contains(seen, Function(s) s.Contains("处理完成"))
    End Sub
End Class

Public Class CaptionJobsTests
    Private Shared Function Paragraphs(doc As Word.Document) As String
        Return Host.Text(doc).Replace(vbCr, "|")
    End Function

    <Fact>
    Public Sub Tizhu1_ChineseFigureCaption_AroundFirstSelectedParagraph_Centred()
        Dim doc = Host.OpenDoc("<p>示意图</p><p>下一段</p><p>末段</p>")
        Host.SelectText("示意")
        Host.Click("tizhu1")
        Assert.Equal("图示意图图名|下一段|末段|", Paragraphs(doc))
        Assert.Equal(Word.WdParagraphAlignment.wdAlignParagraphCenter, doc.Paragraphs(1).Range.ParagraphFormat.Alignment)
        Assert.Equal(Word.WdParagraphAlignment.wdAlignParagraphLeft, doc.Paragraphs(3).Range.ParagraphFormat.Alignment)
        Host.SelectText("末段")
        Host.Click("tizhu1")
        Assert.Equal("图示意图图名|下一段|图末段图名|", Paragraphs(doc))
    End Sub

    <Theory>
    <InlineData("tizhu2", "Fig ResultsFig|Next|")>
    <InlineData("tizhu3", "表Results表名|Next|")>
    <InlineData("tizhu4", "TableResultsTable|Next|")>
    <InlineData("tizhu5", "()Results公式|Next|")>
    <InlineData("tizhu21", "图Results图名|Next|")>
    <InlineData("tizhu22", "Fig ResultsFig|Next|")>
    <InlineData("tizhu23", "表Results表名|Next|")>
    <InlineData("tizhu24", "TableResultsTable|Next|")>
    <InlineData("tizhu25", "(R)esults公式|Next|")>
    Public Sub CaptionButtons_WriteTheirTexts(id As String, expected As String)
        Dim doc = Host.OpenDoc("<p>Results</p><p>Next</p>")
        doc.Range(0, 0).Select()
        Host.Click(id)
        Assert.Equal(expected, Paragraphs(doc))
        Dim centred = doc.Paragraphs(1).Range.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter
        Assert.Equal(Not (expected.StartsWith("Fig") OrElse expected.StartsWith("Table")), centred)
    End Sub
End Class

Public Class TableJobsTests
    Private Const Grid As String = "<borders><border type=""-1"" LineStyle=""1""/><border type=""-2"" LineStyle=""1""/><border type=""-3"" LineStyle=""1""/>" &
        "<border type=""-4"" LineStyle=""1""/><border type=""-5"" LineStyle=""1""/><border type=""-6"" LineStyle=""1""/></borders>"
    Private Const TableDoc As String = "<p>前</p><table>" & Grid & "<tr><td>h1</td><td>h2</td></tr><tr><borders><border type=""-3"" LineStyle=""1""/></borders><td>a</td><td>1</td></tr><tr><td>b</td><td>2</td></tr><tr><td>c</td><td>3</td></tr><tr><td>d</td><td>4</td></tr></table><p>后</p>"

    <Fact>
    Public Sub Shanxianbiao_ThreeLineBorders_NoTableWarns()
        Dim doc = Host.OpenDoc(TableDoc)
        Host.SelectText("a")
        Host.Click("shanxianbiao")
        Dim t = doc.Tables(1)
        For Each type In {-2, -4, -5, -6}
            Assert.Equal(Word.WdLineStyle.wdLineStyleNone, t.Borders(CType(type, Word.WdBorderType)).LineStyle)
        Next
        Assert.Equal(Word.WdLineStyle.wdLineStyleNone, t.Rows(2).Borders(Word.WdBorderType.wdBorderBottom).LineStyle)
        Assert.Equal(Word.WdLineStyle.wdLineStyleSingle, t.Borders(Word.WdBorderType.wdBorderTop).LineStyle)
        Assert.Equal(Word.WdLineWidth.wdLineWidth150pt, t.Borders(Word.WdBorderType.wdBorderTop).LineWidth)
        Assert.Equal(Word.WdLineWidth.wdLineWidth150pt, t.Borders(Word.WdBorderType.wdBorderBottom).LineWidth)
        Assert.Equal(Word.WdLineWidth.wdLineWidth075pt, t.Rows(1).Borders(Word.WdBorderType.wdBorderBottom).LineWidth)
        Host.SelectText("前")
        Assert.Contains(Host.Click("shanxianbiao"), Function(s) s.Contains("请先选中一个表格"))
    End Sub

    <Fact>
    Public Sub Tablecolor_ShadesRowsFromTheSecondAlternately()
        Dim doc = Host.OpenDoc(TableDoc)
        Host.SelectText("h1")
        Host.Click("Tablecolor")
        Dim rows = doc.Tables(1).Rows
        Assert.Equal(Word.WdColor.wdColorAutomatic, rows(1).Shading.BackgroundPatternColor)
        Assert.Equal(RGB(255, 255, 255), CInt(rows(2).Shading.BackgroundPatternColor))
        Assert.Equal(RGB(240, 240, 240), CInt(rows(3).Shading.BackgroundPatternColor))
        Assert.Equal(RGB(255, 255, 255), CInt(rows(4).Shading.BackgroundPatternColor))
        Assert.Equal(RGB(240, 240, 240), CInt(rows(5).Shading.BackgroundPatternColor))
    End Sub
End Class
