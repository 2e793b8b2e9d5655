' Applies one of four preset formatting schemes to the active Word document. Each public routine
' gets the add-in's Word application and its active document. It then sets alignment, font size,
' East Asian font name and line spacing on named styles through 对样式, one lambda per property. Next
' it calls 设置西文TNR, and finally it sets portrait orientation, margins and a zero gutter through
' the document's page setup. The shared name arrays let one call reach a heading level under its
' several spellings; the routines keep no mutable state, need no call order, and each turns any
' failure into a warning dialog.
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

Partial Public Module Module8_template
    ' ============================================================
    '  预设模板——核心配置
    ' ============================================================

    ' --- 公共样式 
    Private ReadOnly TitleNames() As String = {"题目", "标题", "标题,题目"}
    ''' <summary>
    ''' Three spellings for heading level 1: without a space, with a space, and the English name.
    ''' This lets one 对样式 call carry the same setting for each of them, and H2Names to H4Names
    ''' follow the same pattern.
    ''' </summary>
    Private ReadOnly H1Names() As String = {"标题1", "标题 1", "Heading 1"}
    ''' <summary>
    ''' Levels 2 to 4 stay left-aligned in all four templates; level 1 is centred only in 格式模板报告 and
    ''' left-aligned in the other three.
    ''' </summary>
    Private ReadOnly H2Names() As String = {"标题2", "标题 2", "Heading 2"}
    ''' <summary>
    ''' Level 3 takes 黑体 in the 黑体/宋体 templates, while level 4 switches to 宋体 like body text.
    ''' </summary>
    Private ReadOnly H3Names() As String = {"标题3", "标题 3", "Heading 3"}
    Private ReadOnly H4Names() As String = {"标题4", "标题 4", "Heading 4"}
    ''' <summary>
    ''' Gathers nine other style names together with every entry of TitleNames and H1Names to
    ''' H4Names, 24 names in all.
    ''' </summary>
    Private ReadOnly WesternTargets() As String = {"正文", "正文更新", "图名", "表名", "表格", "Fig", "Table", "书目", "公式", "标题1", "标题 1", "Heading 1", "标题2", "标题 2", "Heading 2", "标题3", "标题 3", "Heading 3", "标题4", "标题 4", "Heading 4", "题目", "标题", "标题,题目"}
    ' ============================================================
    '  预设模板——模板执行
    ' ============================================================
    Public Sub 格式模板论文()
        ' An exception from any step below skips every later step and goes to the Catch. Settings
        ' already written to styles before that point remain in the document.
        Try
            ' 样式：对齐
            Dim App = Globals.ThisAddIn.Application
            ' Word raises an error when no document is open, which lands in the Catch below and
            ' shows the warning.
            Dim Doc As Word.Document = App.ActiveDocument
            '    标题段落
            对样式(Doc, TitleNames, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter)
            对样式(Doc, H1Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H2Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H3Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H4Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)

            ' 样式：字体与大小
            对样式(Doc, TitleNames, Sub(st) st.Font.Size = 16)
            对样式(Doc, H1Names, Sub(st) st.Font.Size = 15)
            对样式(Doc, H2Names, Sub(st) st.Font.Size = 14)
            对样式(Doc, H3Names, Sub(st) st.Font.Size = 13)
            对样式(Doc, H4Names, Sub(st) st.Font.Size = 12)
            对样式(Doc, {"正文更新"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"正文"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"图名"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"Fig"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"表名"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"Table"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"表格"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"图件"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"公式"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"书目"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, TitleNames, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H1Names, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H2Names, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H3Names, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H4Names, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"正文更新"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"正文"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"图名"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"表名"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"表格"}, Sub(st) st.Font.NameFarEast = "宋体")

            ' 样式：段距
            对样式(Doc, {"正文更新"}, Sub(st) st.ParagraphFormat.LineSpacing = 20)
            对样式(Doc, {"正文"}, Sub(st) st.ParagraphFormat.LineSpacing = 20)
            对样式(Doc, {"书目"}, Sub(st) st.ParagraphFormat.LineSpacing = 18)
            对样式(Doc, {"表格"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"表名"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"公式"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"图件"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H1Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H2Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H3Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H4Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)

            ' 设置西文字体为 Times New Roman
            设置西文TNR(Doc)

            ' 页面设置
            App.Selection.WholeStory()
            ' Margins are given in centimetres and converted to points at about 28.35 points per
            ' centimetre. Here 2.5 cm gives roughly 70.87 pt for top and bottom, and 2.0 cm
            ' roughly 56.69 pt for left and right, the narrowest side margins of the four
            ' templates.
            With Doc.PageSetup
                ' Line numbering is switched off whatever its prior state.
                .LineNumbering.Active = False
                .Orientation = Word.WdOrientation.wdOrientPortrait
                .TopMargin = App.CentimetersToPoints(2.5)
                .BottomMargin = App.CentimetersToPoints(2.5)
                .LeftMargin = App.CentimetersToPoints(2.0)
                .RightMargin = App.CentimetersToPoints(2.0)
                ' A zero gutter adds no binding space on top of the margins set above.
                .Gutter = App.CentimetersToPoints(0)
            End With

        Catch ex As Exception
            ' The template-specific prefix is followed by the exception's own text, so the user
            ' sees which template failed and why; no exception leaves this routine.
            MessageBox.Show("应用论文模板失败：" & ex.Message,
                            "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' Report template, using the same sequence of steps as 格式模板论文. H1 is centred and sizes are
    ''' larger: title 26, H1 16, H2 15, H3 and H4 14, body 12 pt. 书目 gets 20 pt line spacing like
    ''' the body, and the top margin is 3 cm.
    ''' </summary>
    Public Sub 格式模板报告()
        ' Same failure handling as the other templates: a failed step stops the rest and ends in a
        ' warning dialog.
        Try
            ' 样式：对齐
            Dim App = Globals.ThisAddIn.Application
            ' Doc has no declared type here, so its type is inferred from ActiveDocument.
            Dim Doc = App.ActiveDocument()
            '    标题段落居中
            对样式(Doc, TitleNames, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter)
            '    一级标题居中，其余标题左对齐
            对样式(Doc, H1Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter)
            对样式(Doc, H2Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H3Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H4Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)

            ' 样式：字体
            对样式(Doc, TitleNames, Sub(st) st.Font.Size = 26)
            对样式(Doc, H1Names, Sub(st) st.Font.Size = 16)
            对样式(Doc, H2Names, Sub(st) st.Font.Size = 15)
            对样式(Doc, H3Names, Sub(st) st.Font.Size = 14)
            对样式(Doc, H4Names, Sub(st) st.Font.Size = 14)
            对样式(Doc, {"正文更新"}, Sub(st) st.Font.Size = 12)
            对样式(Doc, {"正文"}, Sub(st) st.Font.Size = 12)
            对样式(Doc, {"图名"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"Fig"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"表名"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"Table"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"表格"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"图件"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"公式"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"书目"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, TitleNames, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H1Names, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H2Names, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H3Names, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H4Names, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"正文更新"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"正文"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"图名"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"表名"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"表格"}, Sub(st) st.Font.NameFarEast = "宋体")

            ' 样式：段距
            对样式(Doc, {"正文更新"}, Sub(st) st.ParagraphFormat.LineSpacing = 20)
            对样式(Doc, {"正文"}, Sub(st) st.ParagraphFormat.LineSpacing = 20)
            对样式(Doc, {"书目"}, Sub(st) st.ParagraphFormat.LineSpacing = 20)
            对样式(Doc, {"表格"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"表名"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"公式"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"图件"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H1Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H2Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H3Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H4Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)

            ' 设置西文字体为 Times New Roman
            设置西文TNR(Doc)

            ' 页面设置
            With Doc.PageSetup
                ' Turns off line numbering and forces portrait, the same two settings every
                ' template writes before its margins.
                .LineNumbering.Active = False
                .Orientation = Word.WdOrientation.wdOrientPortrait
                ' Top margin is 3 cm ≈ 85.04 pt; bottom, left and right are 2.5 cm ≈ 70.87 pt
                ' each.
                .TopMargin = App.CentimetersToPoints(3)
                .BottomMargin = App.CentimetersToPoints(2.5)
                .LeftMargin = App.CentimetersToPoints(2.5)
                .RightMargin = App.CentimetersToPoints(2.5)
                .Gutter = App.CentimetersToPoints(0)
            End With

        Catch ex As Exception
            ' The message names the report template, so the user can tell which preset failed.
            MessageBox.Show("应用报告模板失败：" & ex.Message,
                            "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' Official-document template that uses the 方正 _GBK families per level for East Asian text.
    ''' Headings and body are 16.5 pt, the remaining styles 14 pt, and the body line rule is set to
    ''' exact before its 30 pt value is written. It then zeroes paragraph spacing on every listed
    ''' style before the Western font and page steps.
    ''' </summary>
    Public Sub 格式模板公文()
        Try
            ' 样式：对齐
            Dim App = Globals.ThisAddIn.Application
            ' Typed explicitly as Word.Document, whereas the report and general routines let the
            ' type be inferred; both hold the active document.
            Dim Doc As Word.Document = App.ActiveDocument
            '对齐公用
            对样式(Doc, TitleNames, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter)
            对样式(Doc, H1Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H2Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H3Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H4Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)

            ' 样式：字体
            对样式(Doc, TitleNames, Sub(st) st.Font.Size = 22)
            对样式(Doc, H1Names, Sub(st) st.Font.Size = 16.5)
            对样式(Doc, H2Names, Sub(st) st.Font.Size = 16.5)
            对样式(Doc, H3Names, Sub(st) st.Font.Size = 16.5)
            对样式(Doc, H4Names, Sub(st) st.Font.Size = 16.5)
            对样式(Doc, {"正文更新"}, Sub(st) st.Font.Size = 16.5)
            对样式(Doc, {"正文"}, Sub(st) st.Font.Size = 16.5)
            对样式(Doc, {"图名"}, Sub(st) st.Font.Size = 14)
            对样式(Doc, {"Fig"}, Sub(st) st.Font.Size = 14)
            对样式(Doc, {"表名"}, Sub(st) st.Font.Size = 14)
            对样式(Doc, {"Table"}, Sub(st) st.Font.Size = 14)
            对样式(Doc, {"表格"}, Sub(st) st.Font.Size = 14)
            对样式(Doc, {"图件"}, Sub(st) st.Font.Size = 14)
            对样式(Doc, {"公式"}, Sub(st) st.Font.Size = 14)
            对样式(Doc, {"书目"}, Sub(st) st.Font.Size = 14)
            对样式(Doc, TitleNames, Sub(st) st.Font.NameFarEast = "方正小标宋_GBK")
            对样式(Doc, H1Names, Sub(st) st.Font.NameFarEast = "方正黑体_GBK")
            对样式(Doc, H2Names, Sub(st) st.Font.NameFarEast = "方正楷体_GBK")
            对样式(Doc, H3Names, Sub(st) st.Font.NameFarEast = "方正仿宋_GBK")
            对样式(Doc, H4Names, Sub(st) st.Font.NameFarEast = "方正仿宋_GBK")
            对样式(Doc, {"正文更新"}, Sub(st) st.Font.NameFarEast = "方正仿宋_GBK")
            对样式(Doc, {"正文"}, Sub(st) st.Font.NameFarEast = "方正仿宋_GBK")
            对样式(Doc, {"图名"}, Sub(st) st.Font.NameFarEast = "方正仿宋_GBK")
            对样式(Doc, {"表名"}, Sub(st) st.Font.NameFarEast = "方正仿宋_GBK")
            对样式(Doc, {"表格"}, Sub(st) st.Font.NameFarEast = "方正仿宋_GBK")

            ' 样式：段距
            对样式(Doc, {"正文更新"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceExactly)
            对样式(Doc, {"正文更新"}, Sub(st) st.ParagraphFormat.LineSpacing = 30)
            对样式(Doc, {"正文"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceExactly)
            对样式(Doc, {"正文"}, Sub(st) st.ParagraphFormat.LineSpacing = 30)
            对样式(Doc, {"书目"}, Sub(st) st.ParagraphFormat.LineSpacing = 20)
            对样式(Doc, {"表格"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"表名"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"公式"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"图件"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H1Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H2Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H3Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H4Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)

            ' 段前段后为零——公文一般不使用样式段距，而是使用直接段距，
            ' 因此把样式段距压缩到0，且防止使用直接段距时样式也产生段距
            Dim styleNames As New List(Of String)
            ' Collects 25 names: three title spellings, twelve heading spellings, then ten other
            ' styles. This lets the spacing lambda below run through a single 对样式 call rather than
            ' one per group.
            styleNames.AddRange(TitleNames)
            styleNames.AddRange(H1Names)
            styleNames.AddRange(H2Names)
            styleNames.AddRange(H3Names)
            styleNames.AddRange(H4Names)
            ' These ten names are the same set each template sizes individually above.
            styleNames.AddRange({"正文更新", "正文", "图名", "Fig", "表名", "Table", "表格", "图件", "公式", "书目"})
            对样式(Doc,
                   styleNames.ToArray,
                   Sub(st)
                       ' Turning off the Auto flags stops Word from choosing the before/after
                       ' spacing itself, so the explicit values written next are the ones the
                       ' style carries.
                       With st.ParagraphFormat
                           .SpaceBeforeAuto = False
                           .SpaceAfterAuto = False
                           ' Line-unit spacing counts in grid lines, so 0.5 is half a line; the
                           ' point values that follow are the last writes of this block.
                           .LineUnitBefore = 0.5
                           .LineUnitAfter = 0.5
                           ' Zero points before and after means the style contributes no spacing
                           ' of its own, leaving paragraph spacing to direct formatting as
                           ' described above.
                           .SpaceBefore = 0
                           .SpaceAfter = 0
                       End With
                   End Sub)

            ' 设置西文字体为 Times New Roman
            设置西文TNR(Doc)

            ' 页面设置
            With Doc.PageSetup
                .LineNumbering.Active = False
                .Orientation = Word.WdOrientation.wdOrientPortrait
                ' 3.7 cm ≈ 104.88 pt top and 3.5 cm ≈ 99.21 pt bottom give the deepest top and
                ' bottom margins of the four templates.
                .TopMargin = App.CentimetersToPoints(3.7)
                .BottomMargin = App.CentimetersToPoints(3.5)
                ' Left and right are 2.5 cm ≈ 70.87 pt each.
                .LeftMargin = App.CentimetersToPoints(2.5)
                .RightMargin = App.CentimetersToPoints(2.5)
                .Gutter = App.CentimetersToPoints(0)
            End With

        Catch ex As Exception
            ' The message names the official-document template; any failure, including one inside
            ' the spacing lambda, ends here.
            MessageBox.Show("应用公文模板失败：" & ex.Message,
                            "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' General template with the same steps and 黑体/宋体 fonts as the paper and report templates.
    ''' Title is 18 pt, H1 15, H2 14, H3 and H4 12, and body 12 pt with 20 pt line spacing; 书目 also
    ''' gets 20 pt.
    ''' </summary>
    Public Sub 格式模板常规()
        ' A failure in any style or page step below stops the remaining steps and shows the
        ' warning.
        Try
            ' 样式：对齐
            Dim App = Globals.ThisAddIn.Application
            Dim Doc = App.ActiveDocument()
            '设置标题样式段落对齐方式
            对样式(Doc, TitleNames, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter)
            对样式(Doc, H1Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H2Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H3Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)
            对样式(Doc, H4Names, Sub(st) st.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft)

            ' 样式：字体
            对样式(Doc, TitleNames, Sub(st) st.Font.Size = 18)
            对样式(Doc, H1Names, Sub(st) st.Font.Size = 15)
            对样式(Doc, H2Names, Sub(st) st.Font.Size = 14)
            对样式(Doc, H3Names, Sub(st) st.Font.Size = 12)
            对样式(Doc, H4Names, Sub(st) st.Font.Size = 12)
            对样式(Doc, {"正文更新"}, Sub(st) st.Font.Size = 12)
            对样式(Doc, {"正文"}, Sub(st) st.Font.Size = 12)
            对样式(Doc, {"图名"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"Fig"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"表名"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"Table"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"表格"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"图件"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"公式"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, {"书目"}, Sub(st) st.Font.Size = 10.5)
            对样式(Doc, TitleNames, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H1Names, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H2Names, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H3Names, Sub(st) st.Font.NameFarEast = "黑体")
            对样式(Doc, H4Names, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"正文更新"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"正文"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"图名"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"表名"}, Sub(st) st.Font.NameFarEast = "宋体")
            对样式(Doc, {"表格"}, Sub(st) st.Font.NameFarEast = "宋体")

            ' 样式：段距
            对样式(Doc, {"正文更新"}, Sub(st) st.ParagraphFormat.LineSpacing = 20)
            对样式(Doc, {"正文"}, Sub(st) st.ParagraphFormat.LineSpacing = 20)
            对样式(Doc, {"书目"}, Sub(st) st.ParagraphFormat.LineSpacing = 20)
            对样式(Doc, {"表格"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"表名"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"公式"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, {"图件"}, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H1Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H2Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H3Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)
            对样式(Doc, H4Names, Sub(st) st.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle)

            ' 设置西文字体为 Times New Roman
            设置西文TNR(Doc)

            ' 页面设置
            With Doc.PageSetup
                ' The page setup matches the report template exactly: portrait, no line numbering
                ' and no gutter.
                .LineNumbering.Active = False
                .Orientation = Word.WdOrientation.wdOrientPortrait
                ' Top 3 cm ≈ 85.04 pt; bottom, left and right 2.5 cm ≈ 70.87 pt.
                .TopMargin = App.CentimetersToPoints(3)
                .BottomMargin = App.CentimetersToPoints(2.5)
                .LeftMargin = App.CentimetersToPoints(2.5)
                .RightMargin = App.CentimetersToPoints(2.5)
                .Gutter = App.CentimetersToPoints(0)
            End With

        Catch ex As Exception
            ' Same failure handling as the other templates, with this template's name in the
            ' message.
            MessageBox.Show("应用常规模板失败：" & ex.Message,
                            "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Module
