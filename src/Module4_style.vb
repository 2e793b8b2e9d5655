' Provides the add-in's style commands. Whole-document passes walk every paragraph and apply a
' heading or body style by outline level. Headings then lose any leading typed numbers, and the
' full pass goes on to call 遍历样式图片, 遍历所有表格 and 图表公式编号. Two commands import styles from a template
' file, and helpers lay out equation paragraphs and remove caption prefixes. Most commands get the
' active document from Globals.ThisAddIn.Application, switch ScreenUpdating and
' UpdateFieldsAtPrint off around their edits, and restore them in a Finally block. Heading cleanup
' and caption-prefix removal both match a regex against the paragraph text without its paragraph
' mark, then delete that many characters from the start of the paragraph's range.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports System.Text.RegularExpressions

Partial Module Module4_style

    '调用样式 - 综合排版主命令按钮
    Public Sub 超极全文格式匹配()
        ' 获取当前活跃的应用程序和文档
        Dim app As Microsoft.Office.Interop.Word.Application = Globals.ThisAddIn.Application
        Dim doc As Microsoft.Office.Interop.Word.Document = app.ActiveDocument
        ' 记录运行开始时间
        Dim startTime As Double = DateAndTime.Timer
        ' 关闭屏幕刷新以提高性能
        app.ScreenUpdating = False
        ' The print option is saved before being switched off so the Finally block can put back
        ' the user's own setting rather than forcing True.
        Dim previousUpdateFieldsAtPrint As Boolean = app.Options.UpdateFieldsAtPrint
        app.Options.UpdateFieldsAtPrint = False

        ' failed is how the Finally block learns that an exception escaped any step below,
        ' including the three helper calls after the paragraph loop.
        Dim failed As Boolean = False
        '任何排版要包括所有内容：文档、正文标题、摘要、正文
        '应用样式
        Try
            ' Each paragraph is routed by its outline level; levels 5 to 9 match no Case and keep
            ' their current style and numbering.
            For Each para As Microsoft.Office.Interop.Word.Paragraph In doc.Paragraphs
                Dim paraRange As Range = para.Range
                ' 应用相应样式
                Select Case paraRange.ParagraphFormat.OutlineLevel
                    Case WdOutlineLevel.wdOutlineLevel1
                        ' Heading levels get the style first, then 大纲清理多余编号过程 strips typed
                        ' numbering such as "1.2 " from the start of the text.
                        ApplyStyleWithCheck(para, "标题 1")
                        大纲清理多余编号过程(para)
                    Case WdOutlineLevel.wdOutlineLevel2
                        ApplyStyleWithCheck(para, "标题 2")
                        大纲清理多余编号过程(para)
                    Case WdOutlineLevel.wdOutlineLevel3
                        ApplyStyleWithCheck(para, "标题 3")
                        大纲清理多余编号过程(para)
                    Case WdOutlineLevel.wdOutlineLevel4
                        ApplyStyleWithCheck(para, "标题 4")
                        大纲清理多余编号过程(para)
                    Case WdOutlineLevel.wdOutlineLevelBodyText
                        ' Body text also goes through 样式公式 here; 样式清理匹配 runs the same loop without
                        ' that call.
                        ApplyStyleWithCheck(para, "正文更新")
                        样式公式(para)
                End Select
                ' 释放资源，防止引用累积
                paraRange = Nothing
            Next

            '遍历图片，处理文字环绕，应用“图片”样式
            遍历样式图片()
            '遍历表格
            遍历所有表格()

            '图表公式
            图表公式编号()

            ' 更新字段（如页码）
            Try
                ' Fields are updated last, after every helper has finished editing; a failure here
                ' is swallowed so it cannot mark the whole run as failed.
                doc.Fields.Update()
            Catch
            End Try
        Catch ex As Exception
            failed = True
            MsgBox("匹配过程中出错: " & ex.Message)
        Finally
            ' 恢复 Word 应用程序的设置
            app.ScreenUpdating = True
            ' Screen updating is set back to True, the print option to its value before the run.
            app.Options.UpdateFieldsAtPrint = previousUpdateFieldsAtPrint
            ' 计算运行时间并显示提示
            Dim elapsedTime As Double = DateAndTime.Timer - startTime
            ' The completion message is left out after an error message.
            If Not failed Then MsgBox("匹配完成。用时：" & Format(elapsedTime, "0.0") & " 秒")
        End Try
    End Sub

    '载入内置模板
    Public Sub 载入内置模板(zhiding As String)
        Dim app As Word.Application = Globals.ThisAddIn.Application
        Dim doc As Word.Document = Nothing
        Try
            ' ActiveDocument throws when no document is open; the empty Catch leaves doc as
            ' Nothing so the check below reports it.
            doc = app.ActiveDocument
        Catch
        End Try

        If doc Is Nothing Then
            MessageBox.Show("请先打开一个文档！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(zhiding) Then
            MessageBox.Show("未指定模板名称！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim templateName As String = zhiding.Trim()
        Dim fullPath As String

        ' A rooted path is used as given, even without an extension. Anything else is a file name
        ' in the fixed shared template folder, with ".dotm" appended unless it already ends in
        ' .dotm or .dotx, ignoring case. Example: "论文" becomes 论文.dotm in that folder, while
        ' "论文.DOTX" keeps its own extension.
        If System.IO.Path.IsPathRooted(templateName) Then
            fullPath = templateName
        Else
            If Not templateName.EndsWith(".dotm", StringComparison.OrdinalIgnoreCase) AndAlso _
               Not templateName.EndsWith(".dotx", StringComparison.OrdinalIgnoreCase) Then
                templateName &= ".dotm"
            End If
            fullPath = System.IO.Path.Combine("C:\Users\Public\EZFormat", templateName)
        End If

        ' Checked before any Word setting is changed, so this early exit leaves nothing to
        ' restore.
        If Not System.IO.File.Exists(fullPath) Then
            MessageBox.Show("找不到指定的模板文件：" & fullPath, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        app.ScreenUpdating = False
        Dim previousUpdateFieldsAtPrint As Boolean = app.Options.UpdateFieldsAtPrint
        app.Options.UpdateFieldsAtPrint = False

        Try
            ' CopyStylesFromTemplate copies the template's style definitions into the document,
            ' replacing styles of the same name. Errors are shown to the user and both settings
            ' are still restored.
            doc.CopyStylesFromTemplate(fullPath)
        Catch ex As Exception
            MessageBox.Show("导入出错: " & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            app.ScreenUpdating = True
            app.Options.UpdateFieldsAtPrint = previousUpdateFieldsAtPrint
        End Try
    End Sub
    Public Sub 载入我的模板()
        Dim app As Word.Application = Globals.ThisAddIn.Application
        Dim doc As Word.Document = Nothing
        Try
            doc = app.ActiveDocument
        Catch
        End Try

        If doc Is Nothing Then
            MessageBox.Show("请先打开一个文档！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim ofd As New OpenFileDialog()
        ofd.Title = "请选择要导入样式的模板文件"
        ofd.Filter = "Word 模板文件 (*.dotm;*.dotx)|*.dotm;*.dotx|所有文件 (*.*)|*.*"
        ofd.Multiselect = False

        ' The dialog runs before any Word setting is touched, so cancelling exits with nothing to
        ' restore.
        If ofd.ShowDialog() <> DialogResult.OK Then Exit Sub

        Dim templatePath As String = ofd.FileName

        app.ScreenUpdating = False
        Dim previousUpdateFieldsAtPrint As Boolean = app.Options.UpdateFieldsAtPrint
        app.Options.UpdateFieldsAtPrint = False

        Try
            If System.IO.File.Exists(templatePath) Then
                doc.CopyStylesFromTemplate(templatePath)
            Else
                MessageBox.Show("找不到所选的模板文件：" & templatePath, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("导入出错: " & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            app.ScreenUpdating = True
            app.Options.UpdateFieldsAtPrint = previousUpdateFieldsAtPrint
        End Try
    End Sub
    '调用样式 - 综合排版主命令按钮
    Public Sub 样式清理匹配()
        ' 获取当前活跃的应用程序和文档
        Dim app As Microsoft.Office.Interop.Word.Application = Globals.ThisAddIn.Application
        Dim doc As Microsoft.Office.Interop.Word.Document = app.ActiveDocument
        ' 记录运行开始时间
        Dim startTime As Double = DateAndTime.Timer
        ' 关闭屏幕刷新以提高性能
        app.ScreenUpdating = False
        Dim previousUpdateFieldsAtPrint As Boolean = app.Options.UpdateFieldsAtPrint
        app.Options.UpdateFieldsAtPrint = False

        '任何排版要包括所有内容：文档、正文标题、摘要、正文
        '应用样式
        Try
            ' Same outline-level loop as 超极全文格式匹配, but nothing runs after the loop and no
            ' completion message is shown; only errors reach the user.
            For Each para As Microsoft.Office.Interop.Word.Paragraph In doc.Paragraphs
                Dim paraRange As Range = para.Range
                ' 应用相应样式
                Select Case paraRange.ParagraphFormat.OutlineLevel
                    Case WdOutlineLevel.wdOutlineLevel1
                        ApplyStyleWithCheck(para, "标题 1")
                        大纲清理多余编号过程(para)
                    Case WdOutlineLevel.wdOutlineLevel2
                        ApplyStyleWithCheck(para, "标题 2")
                        大纲清理多余编号过程(para)
                    Case WdOutlineLevel.wdOutlineLevel3
                        ApplyStyleWithCheck(para, "标题 3")
                        大纲清理多余编号过程(para)
                    Case WdOutlineLevel.wdOutlineLevel4
                        ApplyStyleWithCheck(para, "标题 4")
                        大纲清理多余编号过程(para)
                    Case WdOutlineLevel.wdOutlineLevelBodyText
                        ApplyStyleWithCheck(para, "正文更新")
                End Select
                ' 释放资源，防止引用累积
                paraRange = Nothing
            Next

        Catch ex As Exception
            MsgBox("匹配过程中出错: " & ex.Message)
        Finally
            ' 恢复 Word 应用程序的设置
            app.ScreenUpdating = True
            app.Options.UpdateFieldsAtPrint = previousUpdateFieldsAtPrint
        End Try
    End Sub
    '获取文本显示宽度（中文=2，英文=1）
    '输入：文字 s，输出：视觉宽度
    Private Function GetDisplayWidth(s As String) As Integer
        Dim w As Integer = 0
        For Each ch As Char In s
            Dim code As Integer = AscW(ch)
            ' 强制转为正整数
            If code < 0 Then code += 65536

            ' 判断是否为中日韩汉字
            Dim isChinese As Boolean =
            (code >= 19968 AndAlso code <= 40959) OrElse
                 (code >= 13312 AndAlso code <= 19903) OrElse
          (code >= 12288 AndAlso code <= 12351) OrElse
                 (code >= 65280 AndAlso code <= 65519) OrElse
                (code >= 131072 AndAlso code <= 173791)
            If isChinese Then
                w += 2    ' 汉字宽度2
            Else
                w += 1    ' 英文/数字宽度1
            End If
        Next
        Return w
    End Function

    ' 处理前缀为“图1.1”这种带编号的前缀：识别到则整体删除，然后在段首插入空格
    Private Sub ProcessCaptionPrefix(doc As Microsoft.Office.Interop.Word.Document,
                             paras As List(Of Microsoft.Office.Interop.Word.Paragraph),
                             prefixStr As String)
        '从后往前处理各段落，删去识别到的前缀，并在段首插入空格分隔
        For i As Integer = paras.Count - 1 To 0 Step -1
            ' Paragraphs are visited last to first so that edits in one paragraph do not shift the
            ' character offsets of those still to be processed.
            Dim p As Microsoft.Office.Interop.Word.Paragraph = paras(i)
            Dim rng As Range = Nothing
            Try
                ' 1. 复制段落，正确去掉段末标记
                rng = p.Range.Duplicate
                ' The guard stops an empty range from moving its end before its start; trimming
                ' one character drops the paragraph mark so the regex sees only the text.
                If rng.End > rng.Start Then
                    rng.MoveEnd(WdUnits.wdCharacter, -1)  ' 关键！排除段落标记
                End If
                Dim txt As String = rng.Text
                If String.IsNullOrEmpty(txt) Then Continue For

                ' ==============================================
                ' 2. 连续匹配：数字、点、横杠、空格、“图/表 + 编号 + 数字”
                ' ==============================================
                Dim fullPrefixPattern As String =
                  "^(" & prefixStr & "|[\d\.\-\s\u3000]*)+"  ' 允许连续出现

                ' The group may repeat, so prefixStr and runs of digits, dots, hyphens and spaces
                ' are removed together in any order. Example with prefixStr "图": "图1.1 结果" matches
                ' "图1.1 " (5 characters), leaving "结果" before the space is added.
                Dim prefixMatch = System.Text.RegularExpressions.Regex.Match(txt, fullPrefixPattern)
                ' The second alternative can match nothing, so text without a prefix still
                ' succeeds with length 0; the length test leaves such paragraphs unchanged apart
                ' from the leading space.
                If prefixMatch.Success AndAlso prefixMatch.Length > 0 Then
                    Dim deleteLen As Integer = prefixMatch.Length
                    ' 精确选中前缀范围并删除
                    Dim prefixRng As Range = p.Range.Duplicate
                    ' The match is anchored at index 0, which is also p.Range.Start, so Start +
                    ' Length covers exactly the matched prefix.
                    prefixRng.End = prefixRng.Start + deleteLen
                    Try
                        ' Unlinking first turns any field in the prefix into its plain result text
                        ' so Delete removes it like ordinary characters; if unlinking fails the
                        ' delete still runs.
                        prefixRng.Fields.Unlink()
                    Catch
                    End Try
                    prefixRng.Delete()
                End If

                ' 段首插入空格
                Dim t As Range = p.Range.Duplicate
                t.Collapse(WdCollapseDirection.wdCollapseStart)
                t.Text = " "

            Catch ex As Exception
                ' An error affects only the current paragraph; it goes to debug output and the
                ' loop moves on.
                System.Diagnostics.Debug.WriteLine("处理前缀出错: " & ex.Message)
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Acts on the first inline shape that IsMathTypeShape accepts and does nothing if there is
    ''' none. All other text in the paragraph is deleted, a tab is put on each side of the equation,
    ''' the selection is left just before the paragraph mark, and then 公式 is called.
    ''' </summary>
    Sub 公式自动编号过程(para As Word.Paragraph)
        Dim app As Word.Application = Globals.ThisAddIn.Application
        Dim doc As Word.Document = app.ActiveDocument
        Dim shp As Word.InlineShape = Nothing

        '检查仅有内联公式或内联图片，防止浮动
        '公式
        For Each shape As Word.InlineShape In para.Range.InlineShapes
            If IsMathTypeShape(shape) Then
                shp = shape
                Exit For
            End If
        Next
        If shp Is Nothing Then
            Exit Sub
        End If

        '现在单独只有一个公式 内联形状shp，可以随便插入
        '处理公式：分离段落文本，插入 Tab，重新加载公式
        app.ScreenUpdating = False
        app.Options.UpdateFieldsAtPrint = False
        Try

            ' ============== 第一步：分离公式 ==============
            ' 删除公式前后的文字
            Dim shpRng As Range = shp.Range.Duplicate
            ' 公式段落后面 断开
            Dim extraText As String = ""
            If para.Range.End > para.Range.Start Then
                ' The last character is checked so the paragraph mark stays out of the deletion;
                ' deleting it would merge this paragraph with the next.
                extraText = doc.Range(para.Range.End - 1, para.Range.End).Text
            End If
            Dim newEnd As Integer = If(extraText = vbCr, para.Range.End - 1, para.Range.End)

            ' The text after the equation is deleted before the text in front of it, so
            ' shpRng.Start is still a correct offset for the second delete. Example: a paragraph
            ' starting at 100 holds "ab", the equation at 102–103, then "cd" and the mark at 105.
            ' newEnd is 105, so 103–105 is deleted, then 100–102, leaving the equation and the
            ' mark.
            If newEnd > shpRng.End Then doc.Range(shpRng.End, newEnd).Delete()

            ' 公式段落前面的文字断开
            If shpRng.Start > para.Range.Start Then doc.Range(para.Range.Start, shpRng.Start).Delete()

            ' 到目前已成功 分离 公式前后的文字

            ' ============== 第二步：在公式前后插入 Tab ==============
            shpRng = shp.Range.Duplicate
            '在公式前加Tab
            doc.Range(shpRng.Start, shpRng.Start).InsertBefore(vbTab)

            '在公式后加Tab
            shpRng = shp.Range.Duplicate
            ' shp.Range is read again after each insertion so each tab is placed from the
            ' equation's current position, not from a range taken before the edit.
            doc.Range(shpRng.End, shpRng.End).InsertBefore(vbTab)

            '定位到段落末尾（段落标记之前）
            extraText = ""
            If para.Range.End > para.Range.Start Then
                extraText = doc.Range(para.Range.End - 1, para.Range.End).Text
            End If
            ' Recomputed because the tabs changed para.Range; the insertion point ends up after
            ' the trailing tab and before the paragraph mark.
            newEnd = If(extraText = vbCr, para.Range.End - 1, para.Range.End)
            doc.Range(newEnd, newEnd).Select()

            '完成公式的位置等编排后，重新加载公式
            公式()

        Catch ex As Exception
            MsgBox("公式编号出错: " & ex.Message)
        End Try
    End Sub
    '按大纲等级，同时为1到4级，识别并删除多余序号
    '支持 中文数字、阿拉伯数字、带括号/不带括号序号
    Public Sub 大纲清理多余编号过程(para As Word.Paragraph)
        Dim rng As Word.Range = para.Range
        Dim paraText As String
        ' rng is its own Range object, so shrinking it to drop the paragraph mark does not change
        ' the range used for the deletion below.
        If rng.End > rng.Start Then rng.MoveEnd(WdUnits.wdCharacter, -1)
        paraText = rng.Text
        If String.IsNullOrEmpty(paraText) Then Exit Sub

        '  \s*开头如果有空格等，先删除
        ' 定位完整序号后（因为有的有嵌套序号），连同紧跟的空格、Tab或全角空格一起删除
        Dim pattern As String =
        "^\s*(?:" &
       "(?:第[一二三四五六七八九十百千万\d]+[章节篇部分])" & "|" &
          "(?:\(\d+(?:\.\d+)*\))" & "|" &
       "(?:（\d+(?:\.\d+)*）)" & "|" &
       "(?:\d+(?:\.\d+)*）)" & "|" &
     "(?:\d+(?:(?:\.\d+)+\.?|\.|(?=[ \t\u3000]))))" & "[ \t\u3000]*"
        ' After optional leading whitespace, the pattern tries in turn: 第 plus Chinese or Arabic
        ' numerals plus one of 章, 节, 篇, 部, 分; dotted numbers in half- or full-width brackets such
        ' as (1) or （2.1）; a dotted number closed by a full-width bracket such as 3）; or a bare
        ' number followed by dotted parts (1.2 or 1.2.), one dot (1.), or a space, tab or U+3000.
        ' Example: "1.2.3\tMethods" loses "1.2.3\t"; "2021年" is not matched.
        Dim numMatch As Match = Regex.Match(paraText, pattern, RegexOptions.IgnoreCase)

        ' A recognised number ends the method, so the fallback below never removes a second token.
        ' A failed delete is ignored so one paragraph cannot abort the caller's loop.
        If numMatch.Success AndAlso numMatch.Length > 0 Then
            Dim deleteRng As Word.Range = para.Range.Duplicate
            deleteRng.End = deleteRng.Start + numMatch.Length
            Try
                deleteRng.Delete()
            Catch
            End Try
            Exit Sub
        End If

        '兜底处理：有空格就删除到第一个空格为止
        Dim spaceIndex As Integer = paraText.IndexOf(" "c)
        ' Fallback when no number is recognised: a first word made only of numerals, brackets
        ' and 、 or dots is deleted up to and including the first half-width space, so "一、 绪论"
        ' becomes "绪论" and "研究 背景" stays. A space at position 0 does not count, and a heading
        ' without a space is left unchanged.
        If spaceIndex > 0 AndAlso Regex.IsMatch(paraText.Substring(0, spaceIndex), "^[\d一二三四五六七八九十百千万零〇()（）、.．]+$") Then
            Dim deleteRng As Word.Range = para.Range.Duplicate
            deleteRng.End = deleteRng.Start + spaceIndex + 1
            Try
                deleteRng.Delete()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Any one of three tests is enough. The first is an OLE shape (embedded, control or linked)
    ''' whose ClassType contains one of the listed equation markers. The second is an attached field
    ''' whose code contains "Equation" or "EQ ". The third is alternative text containing a listed
    ''' marker. Any exception while testing gives False.
    ''' </summary>
    Private Function IsMathTypeShape(shp As Word.InlineShape) As Boolean
        Try
            If shp.Type = WdInlineShapeType.wdInlineShapeEmbeddedOLEObject OrElse
           shp.Type = WdInlineShapeType.wdInlineShapeOLEControlObject OrElse
           shp.Type = WdInlineShapeType.wdInlineShapeLinkedOLEObject Then
                Dim clsType As String = shp.OLEFormat.ClassType
                If clsType.Contains("Equation") OrElse clsType.Contains("MathType") OrElse clsType.Contains("DSMT") Then
                    Return True
                End If
            End If
            Dim isField As Boolean = False
            ' An exception from reading Field counts as no field, so the alternative-text test
            ' still runs.
            Try
                Dim f As Word.Field = shp.Field
                If f IsNot Nothing Then isField = True
            Catch
                isField = False
            End Try
            If isField Then
                Dim codeText As String = shp.Field.Code.Text
                If codeText.Contains("Equation") OrElse codeText.Contains("EQ ") Then
                    Return True
                End If
            End If
            Dim altText As String = shp.AlternativeText
            If Not String.IsNullOrEmpty(altText) AndAlso
           (altText.Contains("MathType") OrElse altText.Contains("Equation")) Then
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 对文档中的所有段落应用公式样式
    ''' </summary>
    Public Sub 公式样式匹配()
        Dim app As Word.Application = Globals.ThisAddIn.Application
        Dim doc As Word.Document = Nothing
        ' ActiveDocument throws when no document is open; doc then stays Nothing.
        Try
            doc = app.ActiveDocument
        Catch
        End Try
        If doc Is Nothing Then
            MsgBox("请先打开一个 Word 文档！", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' The earlier ScreenUpdating value is restored rather than True, so a caller that has
        ' already turned updating off keeps it off.
        Dim previousScreenUpdating As Boolean = app.ScreenUpdating
        ' 标记原始屏幕更新状态
        app.ScreenUpdating = False
        Try

            ' An exception from 样式公式 on any paragraph ends the whole loop; it appears only in
            ' debug output and the user sees no message.
            For Each para As Word.Paragraph In doc.Paragraphs
                样式公式(para)
            Next
        Catch ex As Exception
            Debug.WriteLine("公式匹配出错: " & ex.Message)
        Finally
            app.ScreenUpdating = previousScreenUpdating
        End Try
    End Sub

End Module
