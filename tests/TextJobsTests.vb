Imports Microsoft.Office.Core
Imports Word = Microsoft.Office.Interop.Word

Public Class PageJobsTests
    ''' <summary>
    ''' Clicking "color2" must do three things: turn on a solid fill in this green, switch the
    ''' window to print view, and show backgrounds. The test checks the view settings alongside the
    ''' fill. After that, "color1" must hide the fill again.
    ''' </summary>
    <Fact>
    Public Sub Color2_GreenBackgroundInPrintView_Color1_HidesIt()
        Dim doc = Host.OpenDoc("<p>正文</p>")
        Host.Click("color2")
        Assert.Equal(MsoTriState.msoTrue, doc.Background.Fill.Visible)
        Assert.Equal(RGB(204, 232, 204), doc.Background.Fill.ForeColor.RGB)
        Assert.True(doc.ActiveWindow.View.DisplayBackgrounds)
        Assert.Equal(Word.WdViewType.wdPrintView, doc.ActiveWindow.View.Type)
        ' The document is saved to the temp folder and the raw file text is searched. The
        ' background's visibility flag (-1), solid style and RGB value must therefore appear as
        ' written attributes, not just on screen.
        Dim saved = Path.Combine(Path.GetTempPath(), "color2.xml")
        doc.SaveAs2(saved)
        Assert.Contains("<background Visible=""-1"" Solid=""True"" RGB=""" & RGB(204, 232, 204) & """", File.ReadAllText(saved))
        Host.Click("color1")
        Assert.Equal(MsoTriState.msoFalse, doc.Background.Fill.Visible)
    End Sub

    ''' <summary>
    ''' The order hides first and then shows. That way the final assertions prove "other1" turns
    ''' both spelling and grammar marks back on, rather than passing on whatever state the document
    ''' opened with.
    ''' </summary>
    <Fact>
    Public Sub Other1_ShowsProofingMarks_Other2_HidesThem()
        Dim doc = Host.OpenDoc("<p>正文</p>")
        Host.Click("other2")
        Assert.False(doc.ShowSpellingErrors)
        Assert.False(doc.ShowGrammaticalErrors)
        Host.Click("other1")
        Assert.True(doc.ShowSpellingErrors)
        Assert.True(doc.ShowGrammaticalErrors)
    End Sub

    ''' <summary>
    ''' Builds a path on the current user's desktop, which is where the topdf tests expect the
    ''' exported PDF to land.
    ''' </summary>
    Private Shared Function Desktop(name As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), name)
    End Function

    ''' <summary>
    ''' Only the last extension of "Report.v2.docx" is replaced, giving "Report.v2.pdf". The page
    ''' must be drawn with a white fill ("1 1 1 rg" sets the fill colour to RGB 1,1,1 in PDF
    ''' content). Afterwards the green background must be back on the document.
    ''' </summary>
    <Fact>
    Public Sub Topdf_WritesPdfNamedWithoutLastExtension_WithWhiteBackground_ThenRestoresGreen()
        Dim doc = Host.OpenDoc("<p>Report text</p>", "Report.v2.docx")
        Host.Click("color2")
        Dim pdf = Desktop("Report.v2.pdf")
        ' Deleting any earlier export first means the read below can only see the file this click
        ' produced.
        If File.Exists(pdf) Then File.Delete(pdf)
        Host.Click("topdf")
        Dim content = File.ReadAllText(pdf)
        Assert.StartsWith("%PDF-", content)
        Assert.Contains("1 1 1 rg", content)
        Assert.Contains("(Report text) Tj", content)
        Assert.Equal(MsoTriState.msoTrue, doc.Background.Fill.Visible)
        Assert.Equal(RGB(204, 232, 204), doc.Background.Fill.ForeColor.RGB)
    End Sub

    ''' <summary>
    ''' A name with no dot is used whole, so "笔记" becomes "笔记.pdf". With the fill colour set to 0
    ''' (black), the background ends up hidden after export instead of being restored.
    ''' </summary>
    <Fact>
    Public Sub Topdf_NameWithoutDot_UsedWhole_BlackBackgroundIsHiddenAfterwards()
        Dim doc = Host.OpenDoc("<p>x</p>", "笔记")
        doc.Background.Fill.ForeColor.RGB = 0
        Host.Click("topdf")
        Assert.True(File.Exists(Desktop("笔记.pdf")))
        Assert.Equal(MsoTriState.msoFalse, doc.Background.Fill.Visible)
    End Sub
End Class

''' <summary>
''' Each button is driven through Host. Tests search the strings returned by Host.Click for expected
''' prompt text. Most cases check that the work stays inside the current selection.
''' </summary>
Public Class TextJobsTests
    ''' <summary>
    ''' Only the inserted revision turns red. The deleted revision and the plain text keep automatic
    ''' colour, and the returned messages must include "完成".
    ''' </summary>
    <Fact>
    Public Sub Txt1_ColoursOnlyInsertedRevisionsRed()
        Dim doc = Host.OpenDoc("<p>旧<ins>新插入的</ins><del>删去的</del>尾</p>")
        Dim seen = Host.Click("txt1")
        Assert.Equal(Word.WdColor.wdColorRed, RangeOf("新插入的").Font.Color)
        Assert.Equal(Word.WdColor.wdColorAutomatic, RangeOf("删去的").Font.Color)
        Assert.Equal(Word.WdColor.wdColorAutomatic, RangeOf("旧").Font.Color)
        Assert.Contains(seen, Function(s) s.Contains("完成"))
    End Sub

    ''' <summary>
    ''' The target appears four times, and only the second and third lie inside the selection.
    ''' Occurrences one and four staying automatic shows the colouring does not spill outside it.
    ''' </summary>
    <Fact>
    Public Sub Txt3_ColoursHitsInsideTheSelectionOnly()
        Dim doc = Host.OpenDoc("<p>目标在前。选区里有目标和目标。目标在后</p>")
        Host.SelectText("选区里有目标和目标。")
        Host.Click("txt3", input:="目标")
        Assert.Equal(Word.WdColor.wdColorAutomatic, RangeOf("目标", 1).Font.Color)
        Assert.Equal(Word.WdColor.wdColorRed, RangeOf("目标", 2).Font.Color)
        Assert.Equal(Word.WdColor.wdColorRed, RangeOf("目标", 3).Font.Color)
        Assert.Equal(Word.WdColor.wdColorAutomatic, RangeOf("目标", 4).Font.Color)
    End Sub

    ''' <summary>
    ''' Range 0–5 covers "abc a". The hit at 0–3 is inside and turns red. The hit at 4–7 starts
    ''' inside but ends past 5, so it is left uncoloured.
    ''' </summary>
    <Fact>
    Public Sub Txt3_HitRunningPastTheSelectionEnd_StaysUncoloured()
        Dim doc = Host.OpenDoc("<p>abc abc</p>")
        doc.Range(0, 5).Select()
        Host.Click("txt3", input:="abc")
        Assert.Equal(Word.WdColor.wdColorRed, doc.Range(0, 3).Font.Color)
        Assert.Equal(Word.WdColor.wdColorAutomatic, doc.Range(4, 7).Font.Color)
    End Sub

    ''' <summary>
    ''' Three calls run on one document. An empty answer leaves the red text unchanged. "红字"
    ''' blackens only the hit inside 0–2, so 2–4 stays red. A collapsed selection at 1 must produce
    ''' the warning.
    ''' </summary>
    <Fact>
    Public Sub Txt4_BlackensHits_EmptyAnswerChangesNothing_InsertionPointWarns()
        Dim doc = Host.OpenDoc("<p><r Color=""255"">红字红字</r></p>")
        doc.Range(0, 2).Select()
        Host.Click("txt4", input:="")
        Assert.Equal(Word.WdColor.wdColorRed, doc.Range(0, 4).Font.Color)
        Host.Click("txt4", input:="红字")
        Assert.Equal(Word.WdColor.wdColorBlack, doc.Range(0, 2).Font.Color)
        Assert.Equal(Word.WdColor.wdColorRed, doc.Range(2, 4).Font.Color)
        doc.Range(1, 1).Select()
        Dim seen = Host.Click("txt4", input:="红字")
        Assert.Contains(seen, Function(s) s.Contains("请先选中需要处理的文字区域"))
    End Sub

    ''' <summary>
    ''' Wildcard matching is left switched on beforehand, and the literal result must still come
    ''' out. Comma, colon, semicolon, question and exclamation marks and brackets become full-width,
    ''' and spaces disappear. The unselected second paragraph keeps "keep, this".
    ''' </summary>
    <Fact>
    Public Sub Txt5_FullWidthPunctuationAndNoSpaces_InSelectionOnly()
        Dim doc = Host.OpenDoc("<p>a, b: c; d? e! (f) {g}</p><p>keep, this</p>")
        Host.SelectText("a, b: c; d? e! (f) {g}")
        doc.Content.Find.MatchWildcards = True
        Host.Click("txt5")
        Assert.Equal("a，b：c；d？e！（f）｛g｝" & vbCr & "keep, this" & vbCr, Host.Text())
    End Sub

    ''' <summary>
    ''' The module routine is called directly, and DialogWatcher answers its prompt with "删". Range
    ''' 0–8 spans "删 一" and "删 二" with their paragraph marks, four characters each. So "删 三", which
    ''' lies after the selection, survives.
    ''' </summary>
    <Fact>
    Public Sub DeleteKeywordParagraphs_OnlyInsideTheSelection()
        Dim doc = Host.OpenDoc("<p>删 一</p><p>删 二</p><p>留</p><p>删 三</p>")
        doc.Range(0, 8).Select()
        Using New DialogWatcher With {.Input = "删"}
            EZFormat.Module5_txt.删除关键字所在段落()
        End Using
        Assert.Equal("留" & vbCr & "删 三" & vbCr, Host.Text())
    End Sub

    ''' <summary>
    ''' Only the selected "ABC" is lowercased. A collapsed selection gives the warning instead.
    ''' </summary>
    <Fact>
    Public Sub Smallabc_LowercasesSelection_InsertionPointWarns()
        Dim doc = Host.OpenDoc("<p>ABC DEF</p>")
        doc.Range(0, 3).Select()
        Host.Click("smallabc")
        Assert.Equal("abc DEF" & vbCr, Host.Text())
        doc.Range(1, 1).Select()
        Assert.Contains(Host.Click("smallabc"), Function(s) s.Contains("请先选中要转换的文本"))
    End Sub

    ''' <summary>
    ''' Font1 on the whole document replaces the Arial Latin font with Times New Roman, and the
    ''' saved output must no longer name Arial. On a fresh copy, Font2 sets the East Asian font to
    ''' 宋体, and Font3 then sets the Latin name without undoing it.
    ''' </summary>
    <Fact>
    Public Sub FontButtons_SetTheNamesTheCodeSets()
        Dim runs = "<p><r NameAscii=""Arial"">中文abc</r></p>"
        Dim doc = Host.OpenDoc(runs)
        Host.SelectText("all")
        Host.Click("Font1")
        Assert.Equal("Times New Roman", doc.Content.Font.NameAscii)
        Assert.DoesNotContain("Arial", Saved(doc))
        doc = Host.OpenDoc(runs)
        doc.Range(0, 5).Select()
        Host.Click("Font2")
        Assert.Equal("宋体", doc.Range(0, 5).Font.NameFarEast)
        Host.Click("Font3")
        Assert.Equal("Times New Roman", doc.Range(0, 5).Font.Name)
        Assert.Equal("宋体", doc.Range(0, 5).Font.NameFarEast)
        Assert.DoesNotContain("Arial", Saved(doc))
    End Sub

    ''' <summary>
    ''' With everything selected, geshi1 shrinks the OLE object from 90×30 back to its original
    ''' 60×20. It also resets the raised first character's position to 0. A collapsed selection must
    ''' produce the picture warning.
    ''' </summary>
    <Fact>
    Public Sub Geshi1_ResetsSelectedObjectsAndBaseline_NothingSelectedWarns()
        Dim doc = Host.OpenDoc("<p><r Position=""3"">前</r><shape type=""ole"" progid=""Equation.DSMT4"" width=""90"" height=""30"" originalwidth=""60"" originalheight=""20""/>后</p>")
        Host.SelectText("all")
        Host.Click("geshi1")
        Dim shp = doc.InlineShapes(1)
        Assert.Equal(60.0F, shp.Width)
        Assert.Equal(20.0F, shp.Height)
        Assert.Equal(0, doc.Range(0, 1).Font.Position)
        doc.Range(0, 0).Select()
        Assert.Contains(Host.Click("geshi1"), Function(s) s.Contains("请先选中要调整大小的图片"))
    End Sub
End Class
