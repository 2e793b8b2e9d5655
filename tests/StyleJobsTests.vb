' Tests the add-in's style and template commands on Word documents built from markup. Lines turns
' every paragraph into "style:text", so one assertion checks the styling and text of a whole
' document. templeinput creates the add-in's styles and heading list template, and most tests
' click it before the style1 to style6 passes, which assign those styles. The template tests read
' template files from a shared folder. DialogWatcher collects the dialog texts shown while a call
' runs. Saved gives an XML form of the document for checking list links.
Imports Word = Microsoft.Office.Interop.Word

Public Class StyleJobsTests
    ''' <summary>
    ''' Thesis holds numbered headings, a body paragraph with a stale REF field, floating figure
    ''' shapes, figure and table captions, a table, an inline equation and a numbered display
    ''' equation. The REF's target bookmark comes last.
    ''' </summary>
    Private Const Thesis As String =
        "<p style=""标题 1"">第一章 绪论</p>" &
        "<p style=""标题 2"">1.1 研究背景</p>" &
        "<p style=""标题 3"">（2）研究内容</p>" &
        "<p style=""标题 4"">1.1.1.1 细节</p>" &
        "<p>正文段落，见<field code="" REF _Ref9 \h "">旧结果</field>。</p>" &
        "<p><shape type=""picture"" width=""200"" height=""100"" floating=""true""/><shape type=""ole"" progid=""Equation.DSMT4"" classtype=""Equation.DSMT4"" width=""90"" height=""30"" floating=""true""/></p>" &
        "<p>图1.1 结果示意</p>" &
        "<p>表 2 数据表</p>" &
        "<table><tr><td>名称</td><td>数值</td></tr></table>" &
        "<p>损失函数定义为<shape type=""ole"" progid=""Equation.DSMT4"" classtype=""Equation.DSMT4"" width=""90"" height=""30""/>，其中</p>" &
        "<p><shape type=""ole"" progid=""Equation.DSMT4"" classtype=""Equation.DSMT4"" width=""90"" height=""30""/>" & vbTab & "(3)</p>" &
        "<p>图 5 第二幅图</p>" &
        "<p><bookmark name=""_Ref9"">新结果</bookmark></p>"

    ''' <summary>
    ''' Paragraph.Style comes back from interop as an Object, so it is cast to read the localized
    ''' name that the Chinese style names match.
    ''' </summary>
    Private Shared Function StyleOf(p As Word.Paragraph) As String
        Return DirectCast(p.Style, Word.Style).NameLocal
    End Function

    Private Shared Function Lines(doc As Word.Document) As List(Of String)
        ' TrimEnd removes the paragraph mark so the expected strings can leave it out.
        Return doc.Paragraphs.Cast(Of Word.Paragraph)().Select(Function(p) StyleOf(p) & ":" & p.Range.Text.TrimEnd(ChrW(13))).ToList()
    End Function

    <Fact>
    Public Sub Templeinput_MakesTheAddInStyles_HeadingsLinkedToTheListTemplate()
        Dim doc = Host.OpenDoc("<p>正文</p>")
        Host.Click("templeinput")
        ' Sixteen styles are expected, including Word's built-in heading and normal names as well
        ' as the add-in's own.
        For Each name In {"正文更新", "标题 1", "标题 2", "标题 3", "标题 4", "题目", "书目", "其他", "正文", "表名", "表格", "公式", "图件", "图名", "Fig", "Table"}
            Assert.NotNull(doc.Styles(name))
        Next
        Dim h2 = doc.Styles("标题 2")
        Assert.Equal("黑体", h2.Font.NameFarEast)
        Assert.Equal(Word.WdOutlineLevel.wdOutlineLevel2, h2.ParagraphFormat.OutlineLevel)
        Assert.Equal("正文更新", h2.NextParagraphStyle)
        ' Exactly one list template may exist. Its level 3 is linked to "标题 3" and numbered like
        ' "1.1.1".
        Dim lt = doc.ListTemplates.Cast(Of Word.ListTemplate)().Single()
        Assert.Equal("标题多级列表", lt.Name)
        Assert.Equal("标题 3", lt.ListLevels(3).LinkedStyle)
        Assert.Equal("%1.%2.%3", lt.ListLevels(3).NumberFormat)
        ' The body style's first-line indent is measured in character units, here two characters.
        Assert.Equal(2.0F, doc.Styles("正文更新").ParagraphFormat.CharacterUnitFirstLineIndent)
        Assert.Equal(Word.WdParagraphAlignment.wdAlignParagraphRight, doc.Styles("公式").ParagraphFormat.Alignment)
    End Sub

    <Fact>
    Public Sub OneSuper_FormatsAThesis()
        Dim doc = Host.OpenDoc(Thesis)
        Dim seen = Host.Click("OneSuper")
        ' The headings lose their number prefixes. The REF now shows "新结果". ChrW(1) marks each
        ' inline object. The captions are renumbered in order: "图1.1" becomes "图1", "表 2" becomes
        ' "表1" and "图 5" becomes "图2".
        Assert.Equal({"标题 1:绪论", "标题 2:研究背景", "标题 3:研究内容", "标题 4:细节",
                      "正文更新:正文段落，见新结果。", "图件:" & ChrW(1) & ChrW(1), "图名:图1 结果示意", "表名:表1 数据表",
                      "表格:名称", "表格:数值", "正文更新:损失函数定义为" & ChrW(1) & "，其中", "公式:()" & vbTab & ChrW(1) & vbTab & "公式", "图名:图2 第二幅图", "正文更新:新结果"}, Lines(doc))
        ' After the run, doc.Shapes holds exactly one shape, and it is an embedded OLE object.
        Assert.Equal(Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject, doc.Shapes.Cast(Of Word.Shape)().Single().Type)
        ' Fields(1) is the body REF field, so the first figure and table captions' SEQ fields are
        ' Fields(2) and Fields(3).
        Assert.Contains("SEQ 图 \* ARABIC", doc.Fields(2).Code.Text)
        Assert.Contains("SEQ 表 \* ARABIC", doc.Fields(3).Code.Text)
        Assert.Contains(seen, Function(s) s.Contains("匹配完成。用时："))
    End Sub

    <Fact>
    Public Sub Style6_WithoutTheAddInStyles_KeepsStylesTheDocumentLacks()
        ' Without templeinput the document has no "正文更新" style, so the body keeps "正文". The
        ' heading still loses its "1 " prefix.
        Dim doc = Host.OpenDoc("<p style=""标题 1"">1 引言</p><p>正文</p>")
        Host.Click("style6")
        Assert.Equal({"标题 1:引言", "正文:正文"}, Lines(doc))
    End Sub

    <Fact>
    Public Sub Style1ToStyle5_EachPassAlone()
        Dim doc = Host.OpenDoc(Thesis)
        Host.Click("templeinput")
        Assert.Contains(Host.Click("style1"), Function(s) s.Contains("完成"))
        Assert.Equal("标题 1:绪论", Lines(doc)(0))
        ' style1 only handles headings, so the caption still has its body style and its original
        ' "图1.1" text until style5 runs.
        Assert.Equal("正文更新:图1.1 结果示意", Lines(doc)(6))
        Host.Click("style2")
        Assert.Equal("表格:名称", Lines(doc)(8))
        Host.Click("style3")
        Assert.Equal("图件:" & ChrW(1) & ChrW(1), Lines(doc)(5))
        Host.Click("style4")
        ' The inline equation sits inside running text and stays body text. Only the display
        ' equation with a tab and "(3)" becomes "公式".
        Assert.Equal("正文更新:损失函数定义为" & ChrW(1) & "，其中", Lines(doc)(10))
        Assert.StartsWith("公式:", Lines(doc)(11))
        Host.Click("style5")
        ' style5 renumbers the captions without touching the equation paragraphs that style4
        ' already set.
        Assert.Equal("正文更新:损失函数定义为" & ChrW(1) & "，其中", Lines(doc)(10))
        Assert.Equal("图名:图1 结果示意", Lines(doc)(6))
        Assert.Equal("表名:表1 数据表", Lines(doc)(7))
    End Sub

    <Fact>
    Public Sub Style6_TurnsDirectOutlineLevelsIntoHeadingStyles()
        ' Outline level 2 maps to "标题 2" and the "2.3" prefix is stripped. Level 10 is Word's
        ' body-text level and maps to the body style.
        Dim doc = Host.OpenDoc("<p OutlineLevel=""2"">2.3 方法</p><p OutlineLevel=""10"">说明</p>")
        Host.Click("templeinput")
        Host.Click("style6")
        Assert.Equal({"标题 2:方法", "正文更新:说明"}, Lines(doc))
    End Sub

    <Theory>
    <InlineData("第十二章 总结", "总结")>
    <InlineData("第3节　小结", "小结")>
    <InlineData("(1) 问题", "问题")>
    <InlineData("（2.1）问题", "问题")>
    <InlineData("3）问题", "问题")>
    <InlineData("2.1.3. 实验", "实验")>
    <InlineData("一、 研究背景", "研究背景")>
    <InlineData("研究 背景", "研究 背景")>
    <InlineData("2020年工作总结", "2020年工作总结")>
    <InlineData(" 前导空格", " 前导空格")>
    <InlineData("无编号标题", "无编号标题")>
    Public Sub HeadingNumbers_AreRemoved_WithSpaceFallback(heading As String, expected As String)
        Dim doc = Host.OpenDoc("<p style=""标题 1"">" & heading & "</p>")
        Host.Click("style1")
        Assert.Equal(expected, doc.Paragraphs(1).Range.Text.TrimEnd(ChrW(13)))
    End Sub

    <Theory>
    <InlineData("图1.1 结果", "图名:图1 结果")>
    <InlineData("图 2-3　结果", "图名:图1 结果")>
    <InlineData("Table 4 Data", "Table:Table1 Data")>
    <InlineData("Fig 7 Plot", "Fig:Fig1 Plot")>
    <InlineData("图示说明", "正文:图示说明")>
    Public Sub CaptionPrefixes_AreReplacedByLabelAndSeqField(caption As String, expected As String)
        Dim doc = Host.OpenDoc("<p>" & caption & "</p>")
        Host.Click("templeinput")
        Host.Click("style5")
        Assert.Equal(expected, Lines(doc)(0))
    End Sub

    <Theory>
    <InlineData("<shape type=""ole"" progid=""Equation.3"" classtype=""Equation.3""/>" & vbTab & "(2-1)", True)>
    <InlineData("<shape type=""ole"" progid=""x"" classtype=""MathType.Document""/>" & vbTab & "(2-1)", True)>
    <InlineData("<shape type=""ole"" progid=""x"" classtype=""DSMT4""/>" & vbTab & "(2-1)", True)>
    <InlineData("<shape type=""picture"" alt=""MathType 6.0 Equation""/>" & vbTab & "(2-1)", True)>
    <InlineData("<shape type=""ole"" progid=""Excel.Sheet"" classtype=""Excel.Sheet""/>", False)>
    <InlineData("<shape type=""picture""/>", False)>
    <InlineData("<shape type=""ole"" progid=""Equation.3"" classtype=""Equation.3""/> （3.2）", True)>
    <InlineData("<shape type=""ole"" progid=""Equation.3"" classtype=""Equation.3""/>(1)(2)", False)>
    Public Sub Style4_TakesParagraphsHoldingAnEquationAndAtMostAnOldNumber(content As String, isEquation As Boolean)
        Dim doc = Host.OpenDoc("<p>" & content & "</p>")
        Host.Click("templeinput")
        Host.Click("style4")
        Assert.Equal(If(isEquation, "公式", "正文"), StyleOf(doc.Paragraphs(1)))
    End Sub
End Class

Public Class TemplateJobsTests
    Private Const Folder As String = "C:\Users\Public\EZFormat"

    <Theory>
    <InlineData("temple1", 15.0F, 20.0F)>
    <InlineData("temple2", 16.5F, 30.0F)>
    <InlineData("temple3", 16.0F, 20.0F)>
    Public Sub Temple_CopiesStylesFromTheBuiltInTemplate(id As String, h1Size As Single, bodyLine As Single)
        Dim doc = Host.OpenDoc("<p>正文</p>")
        Host.Click(id)
        Assert.Equal(h1Size, doc.Styles("标题 1").Font.Size)
        Assert.Equal(bodyLine, doc.Styles("正文更新").ParagraphFormat.LineSpacing)
        Assert.NotNull(doc.Styles("图件"))
        Dim x = XDocument.Parse(Saved(doc))
        For Each level In {1, 2, 3, 4}
            Dim st = x.Descendants("style").Single(Function(e) e.Attribute("name").Value = "标题 " & level)
            Assert.Equal("标题多级列表", st.Attribute("ListTemplate").Value)
        Next
        Dim lt = x.Descendants("list").Single(Function(e) e.Attribute("name").Value = "标题多级列表")
        ' Levels are indexed from zero, so element 1 is the second level, whose format has the
        ' form "1.1".
        Assert.Equal("%1.%2", lt.Elements("level")(1).Attribute("NumberFormat").Value)
    End Sub

    <Fact>
    Public Sub TemplateNames_BareNameGetsDotm_DotxKept_MissingFileReported()
        Dim doc = Host.OpenDoc("<p>正文</p>")
        ' Copying a .dotm file under a .dotx name checks that a given .dotx extension is kept.
        File.Copy(Path.Combine(Folder, "报告.dotm"), Path.Combine(Folder, "自定义.dotx"), True)
        Using New DialogWatcher()
            ' The leading and trailing spaces around the name must be ignored for the file to be
            ' found.
            EZFormat.Module4_style.载入内置模板(" 自定义.dotx ")
        End Using
        Assert.Equal(16.0F, doc.Styles("标题 1").Font.Size)
        Dim seen As List(Of String)
        Using w As New DialogWatcher()
            EZFormat.Module4_style.载入内置模板("论文.docx")
            seen = w.Seen
        End Using
        ' A name ending in .docx is not kept as it is. ".dotm" is appended, and the missing-file
        ' message shows the full path that was tried.
        Assert.Contains(seen, Function(s) s.Contains("找不到指定的模板文件：" & Path.Combine(Folder, "论文.docx.dotm")))
    End Sub

    <Fact>
    Public Sub Temple_WithoutOpenDocument_Warns()
        ' The opened document is closed straight away, so temple1 runs with that document closed
        ' and must warn.
        Host.OpenDoc("<p>正文</p>").Close()
        Assert.Contains(Host.Click("temple1"), Function(s) s.Contains("请先打开一个文档"))
    End Sub

    <Fact>
    Public Sub TempleNew_CopiesStylesFromTheChosenFile_CancelChangesNothing()
        Dim doc = Host.OpenDoc("<p>正文</p>")
        Host.Click("templeNew", cancel:=True)
        ' Word throws COMException when a style name is not in the document, so this proves that
        ' cancelling the dialog copied nothing.
        Assert.Throws(Of Runtime.InteropServices.COMException)(Function() doc.Styles("图件"))
        Host.Click("templeNew", file:=Path.GetFullPath(Path.Combine(Folder, "公文.dotm")))
        Assert.Equal(22.0F, doc.Styles("题目").Font.Size)
    End Sub
End Class
