' Word add-in commands that act on the active document or on the current selection. They colour
' inserted revisions and citation fields, recolour text the user types in, delete paragraphs that
' contain a keyword, export a PDF to the desktop, convert punctuation and strip spaces, reset
' inline object scaling, shade table rows and lowercase text. Each command fetches the running
' Word application from Globals.ThisAddIn and works on its own, with no shared state between
' calls. Commands that need a selection first reject a bare insertion point. Most failures are
' either shown in a message box or silently swallowed by an outer Try. IsMathType is a helper used
' only by the MathType size reset.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Core
Imports System.IO
''' <summary>
''' The module has no fields, and its Subs carry no access modifier, which makes them Public, so
''' other code in the project can call each command directly.
''' </summary>
Public Module Module5_txt

    ''' <summary>
    ''' Walks every revision in the active document and turns only insertions red. Deletions and
    ''' formatting revisions are left as they are.
    ''' </summary>
    Sub 修订标红()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            ' ActiveDocument throws when no document is open; the outer Catch then shows the
            ' warning message instead.
            Dim doc As Document = app.ActiveDocument

            ' 遍历文档中的修订记录
            For Each rev As Revision In doc.Revisions
                ' The per-revision Try keeps one unreadable revision from ending the loop and
                ' suppressing the completion message.
                Try
                    ' 只有在插入修订时才处理
                    If rev.Type = WdRevisionType.wdRevisionInsert Then
                        ' 将插入的文本标红
                        rev.Range.Font.Color = WdColor.wdColorRed
                    End If
                Catch
                    ' 跳过处理失败的修订
                End Try
            Next

            ' This message appears even when some revisions were skipped by the inner Catch.
            MessageBox.Show("完成！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("处理失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    ''' <summary>
    ''' Deletes every paragraph that contains the typed keyword, but only while matches stay inside
    ''' the range the user selected beforehand.
    ''' </summary>
    Sub 删除关键字所在段落()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim sel As Word.Selection = app.Selection

            ' 提示用户输入关键字
            Dim keyword As String = InputBox("请先选中需要处理的范围，然后输入要处理的关键字:", "删除关键字所在段落")

            ' 检查用户是否点击取消或输入空字符串
            If String.IsNullOrEmpty(keyword) Then
                ' InputBox returns an empty string on Cancel, so cancelling and submitting an
                ' empty box both end here.
                Exit Sub
            End If

            ' 设置查找文本
            Dim scope As Word.Range = sel.Range
            ' scope must be read before the first Execute, because each successful Execute moves
            ' the selection onto the match and the original bounds would be lost.
            sel.Find.Text = keyword
            ' Word keeps the last find's options, so the keyword is set to match literally, in any
            ' case, without wrapping.
            sel.Find.Wrap = WdFindWrap.wdFindStop
            sel.Find.MatchCase = False
            sel.Find.MatchWildcards = False
            ' Each successful Execute moves the selection onto the match, so Paragraphs(1) is the
            ' paragraph holding it. A match outside the user's selection ends the loop.
            Do While sel.Find.Execute() AndAlso sel.InRange(scope)
                ' 删除包含关键字的段落
                sel.Paragraphs(1).Range.Delete()
            Loop

        Catch ex As Exception
            MessageBox.Show("处理失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    ''' <summary>
    ''' Colours cross-reference (REF), EndNote and Zotero citation fields blue throughout the
    ''' document by selecting each matching field and setting the selection's font colour. The
    ''' selection is left on the last field coloured.
    ''' </summary>
    Sub 引用标蓝_整个文档()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim doc As Document = app.ActiveDocument
            ' 遍历文档中的所有域
            For i As Integer = 1 To doc.Fields.Count
                Try
                    Dim field As Field = doc.Fields(i)
                    Dim fieldCode As String = field.Code.Text

                    ' Field code text is compared by prefix, including its leading space. For
                    ' example, " REF _Ref123 \h " gives Left(…, 4) = " REF" and matches. A code
                    ' shorter than the prefix is returned whole by Left and so cannot match.
                    If Left(fieldCode, 4) = " REF" OrElse Left(fieldCode, 14) = " ADDIN EN.CITE" OrElse Left(fieldCode, 31) = " ADDIN ZOTERO_ITEM CSL_CITATION" Then

                        ' Unlike the selection-range variant, this selects the whole field rather
                        ' than just its result.
                        field.Select()
                        ' 将文本颜色改为蓝色
                        app.Selection.Font.Color = WdColor.wdColorBlue
                    End If
                Catch
                    ' 跳过处理失败的域
                End Try
            Next

            MessageBox.Show("完成！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch
            ' 错误处理
        End Try
    End Sub

    ''' <summary>
    ''' Same test as the whole-document version, but only for fields inside the selection, and only
    ''' each field's displayed result is coloured.
    ''' </summary>
    Sub 引用标蓝_选择范围()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim sel As Word.Selection = app.Selection
            ' 检查是否选中了文字
            If sel.Type = Word.WdSelectionType.wdSelectionIP Then
                ' 如果没有选中文字，提示用户
                MessageBox.Show("请先选中要处理的文字区域！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 获取选中的范围
            Dim rng As Word.Range = sel.Range

            ' 遍历选中区域的所有域
            For i As Integer = 1 To rng.Fields.Count
                Try
                    Dim field As Field = rng.Fields(i)
                    Dim fieldCode As String = field.Code.Text

                    If Left(fieldCode, 4) = " REF" OrElse Left(fieldCode, 14) = " ADDIN EN.CITE" OrElse Left(fieldCode, 31) = " ADDIN ZOTERO_ITEM CSL_CITATION" Then

                        ' Selecting the result moves the user's selection, which is why rng is
                        ' re-selected after the loop.
                        field.Result.Select()

                        ' 将文本颜色改为蓝色
                        app.Selection.Font.Color = WdColor.wdColorBlue
                    End If
                Catch
                    ' 错误处理，跳过不处理的部分
                End Try
            Next
            ' Restores the original selection once all fields are processed.
            rng.Select()
        Catch
            ' 错误处理
        End Try
    End Sub
    ''' <summary>
    ''' Whole-document variant limited to Zotero citation fields. It shows no completion message,
    ''' and errors are swallowed silently.
    ''' </summary>
    Sub 文献引用标蓝_整个文档()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim doc As Document = app.ActiveDocument
            ' 遍历文档中的所有域
            For i As Integer = 1 To doc.Fields.Count
                Try
                    Dim field As Field = doc.Fields(i)

                    If Left(field.Code.Text, 31) = " ADDIN ZOTERO_ITEM CSL_CITATION" Then

                        field.Select()
                        ' 将文本颜色改为蓝色
                        app.Selection.Font.Color = WdColor.wdColorBlue
                    End If
                Catch
                    ' 跳过处理失败的域
                End Try
            Next

        Catch
            ' 错误处理
        End Try
    End Sub

    ''' <summary>
    ''' Selection-range variant limited to Zotero citation fields; the user's selection is restored
    ''' at the end.
    ''' </summary>
    Sub 文献引用标蓝_选择范围()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim sel As Word.Selection = app.Selection
            ' 检查是否选中了文字
            If sel.Type = Word.WdSelectionType.wdSelectionIP Then
                ' 如果没有选中文字，提示用户
                MessageBox.Show("请先选中要处理的文字区域！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 获取选中的范围
            Dim rng As Word.Range = sel.Range

            ' 遍历选中区域的所有域
            For i As Integer = 1 To rng.Fields.Count
                Try
                    Dim field As Field = rng.Fields(i)

                    ' Only the 31-character Zotero prefix is tested, so REF and EndNote fields are
                    ' left uncoloured here.
                    If Left(field.Code.Text, 31) = " ADDIN ZOTERO_ITEM CSL_CITATION" Then

                        field.Result.Select()

                        ' 将文本颜色改为蓝色
                        app.Selection.Font.Color = WdColor.wdColorBlue
                    End If
                Catch
                    ' 错误处理，跳过不处理的部分
                End Try
            Next
            rng.Select()
        Catch
            ' 错误处理
        End Try
    End Sub
    ''' <summary>
    ''' Launches the MathType executable from a fixed install path.
    ''' </summary>
    Sub StartMathType()

        Try
            ' 指定文件路径（根据实际路径修改）
            Dim filePath As String = "C:\Program Files (x86)\MathType\MathType.exe"


            ' Shell returns without waiting for the program. A missing file throws, which leads to
            ' the warning below.
            Shell(filePath, vbNormalFocus)
        Catch ex As Exception
            MessageBox.Show("无法启动程序！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' Colours every case-insensitive, literal occurrence of the typed text red, but only where the
    ''' match ends within the selected range.
    ''' </summary>
    Sub 指定文字标红()
        ' 提示用户输入想要标红的文本
        Dim targetText As String = InputBox("请输入需要标红的文本：", "文档标红工具")
        ' The text is requested before the selection is checked, so the user is prompted even when
        ' nothing is selected.
        If String.IsNullOrEmpty(targetText) Then
            Exit Sub
        End If

        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim sel As Word.Selection = app.Selection

            ' 检查是否选中了文字
            If sel.Type = Word.WdSelectionType.wdSelectionIP Then
                MessageBox.Show("请先选中需要处理的文字区域！", "文档标红工具", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 获取选中的范围
            Dim rng As Word.Range = sel.Range
            Dim rangeStart As Integer = rng.Start
            Dim rangeEnd As Integer = rng.End
            Dim doc As Word.Document = app.ActiveDocument
            ' A separate Range over the same span is searched. Find then moves this Range object,
            ' while the user's visible selection stays where it is.
            Dim selectedRange As Word.Range = doc.Range(rangeStart, rangeEnd)

            ' Screen redraw is turned off during the loop; the Finally below turns it back on even
            ' if Find throws.
            app.ScreenUpdating = False
            Try
                ' 在选定范围内执行查找
                With selectedRange.Find
                    ' Clears format criteria left over from an earlier search so that only the
                    ' text is matched.
                    .ClearFormatting()
                    .Text = targetText

                    .Forward = True
                    .Wrap = WdFindWrap.wdFindStop
                    .Format = False
                    .MatchCase = False
                    .MatchWholeWord = False
                    .MatchWildcards = False


                    ' Each successful Execute redefines selectedRange as the match.
                    While .Execute()
                        ' wdFindStop allows the search to run on to the end of the document, so
                        ' matches past the original end are cut off here. Example: with a
                        ' selection of 100–200, a match at 195–203 has End 203 > 200, so it is
                        ' left uncoloured and the loop stops.
                        If selectedRange.End > rangeEnd Then Exit While
                        selectedRange.Font.Color = WdColor.wdColorRed
                        ' Collapsing to the end of the match makes the next Execute search onward
                        ' from there instead of within the match just found.
                        selectedRange.Collapse(WdCollapseDirection.wdCollapseEnd)
                    End While

                End With
            Finally
                app.ScreenUpdating = True
            End Try
        Catch
            ' 错误处理
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of the red command that sets matches inside the selection to black; the same
    ''' end-of-range cut-off applies.
    ''' </summary>
    Sub 指定文字黑色()
        ' 提示用户输入想要标黑的文本
        Dim targetText As String = InputBox("请输入需要标黑的文本：", "文档标黑工具")
        If String.IsNullOrEmpty(targetText) Then
            Exit Sub
        End If

        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim sel As Word.Selection = app.Selection

            ' 检查是否选中了文字
            If sel.Type = Word.WdSelectionType.wdSelectionIP Then
                MessageBox.Show("请先选中需要处理的文字区域！", "文档标黑工具", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 获取选中的范围
            Dim rng As Word.Range = sel.Range
            Dim rangeStart As Integer = rng.Start
            Dim rangeEnd As Integer = rng.End
            Dim doc As Word.Document = app.ActiveDocument
            Dim selectedRange As Word.Range = doc.Range(rangeStart, rangeEnd)

            app.ScreenUpdating = False
            Try
                ' 在选定范围内执行查找
                With selectedRange.Find
                    .ClearFormatting()
                    .Text = targetText

                    .Forward = True
                    .Wrap = WdFindWrap.wdFindStop
                    .Format = False
                    .MatchCase = False
                    .MatchWholeWord = False
                    .MatchWildcards = False

                    While .Execute()
                        ' Stops at the first match extending past the original selection end.
                        If selectedRange.End > rangeEnd Then Exit While
                        selectedRange.Font.Color = WdColor.wdColorBlack ''黑色
                        selectedRange.Collapse(WdCollapseDirection.wdCollapseEnd)
                    End While

                End With
            Finally
                app.ScreenUpdating = True
            End Try
        Catch
            ' 错误处理
        End Try
    End Sub
    ''' <summary>
    ''' Exports the whole document to the desktop as a PDF named after the document, then opens it.
    ''' The export also creates heading bookmarks, keeps document properties, adds structure tags
    ''' and bitmaps missing fonts. From/To (1, 1) are not used because the range is the whole
    ''' document. If the export throws, control goes straight to the outer Catch and the temporary
    ''' white background stays in place.
    ''' </summary>
    Sub savetopdf()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim doc As Word.Document = app.ActiveDocument

            ' 获取文档名称（不含扩展名）
            Dim pdfFileName As String
            ' Only the part after the last dot is stripped. Example: "report.v2.docx" has its last
            ' dot at position 10, which gives "report.v2". A name with no dot is used whole.
            Dim dotPos As Integer = InStrRev(doc.Name, ".")
            If dotPos > 0 Then
                pdfFileName = Left(doc.Name, dotPos - 1)
            Else
                pdfFileName = doc.Name
            End If

            ' 构建保存路径（保存到桌面）
            Dim desktopPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            Dim pdfFilePath As String = Path.Combine(desktopPath, pdfFileName & ".pdf")

            ' 尝试在导出时带上背景（使底色一起导出）
            Dim originalFillColor As Integer = 0
            Dim originalVisible As MsoTriState = MsoTriState.msoFalse
            ' Set only after both reads succeed. A failure before that point also skips the white
            ' fill, because the reads and the writes share one Try.
            Dim fillCaptured As Boolean = False
            Try
                originalFillColor = doc.Background.Fill.ForeColor.RGB
                originalVisible = doc.Background.Fill.Visible
                fillCaptured = True

                ' A visible, solid white page fill is applied for the export.
                doc.Background.Fill.Visible = MsoTriState.msoTrue
                doc.Background.Fill.Solid()
                doc.Background.Fill.ForeColor.RGB = RGB(255, 255, 255)
            Catch
                ' 忽略读取原始底色失败的情况
            End Try


            ' 直接导出 PDF（函数会覆盖同名文件）
            doc.ExportAsFixedFormat(pdfFilePath, WdExportFormat.wdExportFormatPDF, True, WdExportOptimizeFor.wdExportOptimizeForPrint, WdExportRange.wdExportAllDocument, 1, 1, WdExportItem.wdExportDocumentContent, True, True, WdExportCreateBookmarks.wdExportCreateHeadingBookmarks, True, True, False)


            Try
                ' The captured colour and visibility are put back; after a failed capture the
                ' fill is hidden.
                If fillCaptured Then
                    doc.Background.Fill.ForeColor.RGB = originalFillColor
                    doc.Background.Fill.Visible = originalVisible
                Else
                    doc.Background.Fill.Visible = MsoTriState.msoFalse
                End If
            Catch
                ' 忽略恢复失败
            End Try

        Catch ex As Exception
            MessageBox.Show("导出 PDF 失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' Within the selection, converts ASCII commas, colons, semicolons, question marks, exclamation
    ''' marks, parentheses and braces to full-width forms, then removes spaces. Replacements stay
    ''' inside the selected range and do not wrap.
    ''' </summary>
    Sub 删除选中文本中所有空格()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim sel As Word.Selection = app.Selection

            ' 检查是否选中了文字
            If sel.Type = Word.WdSelectionType.wdSelectionIP Then
                MessageBox.Show("请先选中要替换的文本！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' 获取选中的范围
            Dim rng As Word.Range = sel.Range

            ' 在选定范围内执行替换操作，将英文标点替换为中文标点
            With rng.Find
                .ClearFormatting()
                .Replacement.ClearFormatting()
                ' With wildcards off, characters such as "?", "(" and "{" are matched literally.
                .MatchWildcards = False
                .Forward = True
                .Wrap = WdFindWrap.wdFindStop

                ' 替换逗号、冒号、分号
                .Execute(FindText:=",", ReplaceWith:="，", Replace:=WdReplace.wdReplaceAll)
                .Execute(FindText:=":", ReplaceWith:="：", Replace:=WdReplace.wdReplaceAll)
                .Execute(FindText:=";", ReplaceWith:="；", Replace:=WdReplace.wdReplaceAll)

                ' 替换问号
                .Execute(FindText:="?", ReplaceWith:="？", Replace:=WdReplace.wdReplaceAll)

                ' 替换感叹号
                .Execute(FindText:="!", ReplaceWith:="！", Replace:=WdReplace.wdReplaceAll)

                ' 替换括号
                .Execute(FindText:="(", ReplaceWith:="（", Replace:=WdReplace.wdReplaceAll)
                .Execute(FindText:=")", ReplaceWith:="）", Replace:=WdReplace.wdReplaceAll)
                .Execute(FindText:="{", ReplaceWith:="｛", Replace:=WdReplace.wdReplaceAll)
                .Execute(FindText:="}", ReplaceWith:="｝", Replace:=WdReplace.wdReplaceAll)

                ' 替换空格
                .Execute(FindText:=" ", ReplaceWith:="", Replace:=WdReplace.wdReplaceAll)
                .Execute(FindText:="  ", ReplaceWith:="", Replace:=WdReplace.wdReplaceAll)
                .Execute(FindText:="   ", ReplaceWith:="", Replace:=WdReplace.wdReplaceAll)
                .Execute(FindText:="    ", ReplaceWith:="", Replace:=WdReplace.wdReplaceAll)

            End With
            ' The selection is re-applied over rng after the replacements.
            rng.Select()
        Catch
            ' 错误处理
        End Try
    End Sub
    ''' <summary>
    ''' Resets each inline object in the selection to 100% of its original width and height, then
    ''' sets the font position of the selected text to 0 so that raised or lowered text returns to
    ''' the baseline.
    ''' </summary>
    Sub 文中公式设置位置为标准()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim sel As Word.Selection = app.Selection


            Dim inlineShapes As Word.InlineShapes = sel.InlineShapes
            ' When no inline shape is selected, the command stops before the font position is
            ' touched.
            If inlineShapes Is Nothing OrElse inlineShapes.Count = 0 Then
                MessageBox.Show("请先选中要调整大小的图片！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            For i = 1 To inlineShapes.Count
                Try
                    Dim inlineShape As Word.InlineShape = inlineShapes(i)
                    ' The aspect-ratio lock is cleared so that width and height can each be set to
                    ' 100% on their own, undoing any uneven stretch.
                    inlineShape.LockAspectRatio = MsoTriState.msoFalse
                    inlineShape.ScaleWidth = 100
                    inlineShape.ScaleHeight = 100
                Catch

                End Try
            Next

            If sel.Type = Word.WdSelectionType.wdSelectionIP Then
                MessageBox.Show("请先选择一些文字。", "提示")
                Exit Sub
            End If

            ' Position is a vertical offset in points, so 0 puts the text, inline objects
            ' included, back on the baseline.
            sel.Font.Position = 0

        Catch

        End Try


    End Sub

    ''' <summary>
    ''' Shades the rows of the first table in the selection in alternating white and light grey,
    ''' starting at row 2; row 1 is left unchanged.
    ''' </summary>
    Sub 交替填充表格底纹高级版()

        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim sel As Word.Selection = app.Selection
            Dim startrow As Integer = 2
            Dim color1 As Integer = RGB(240, 240, 240)
            Dim color2 As Integer = RGB(255, 255, 255)

            ' 检查选择是否位于表格内（取所选区域的第一个表格）
            If sel.Tables.Count > 0 Then
                ' Only the first table touched by the selection is shaded, even when the selection
                ' spans several tables.
                Dim tbl As Word.Table = sel.Tables(1)
                For i As Integer = startrow To tbl.Rows.Count
                    Try
                        ' The parity is counted from startrow. Row 2 gives 0 Mod 2 = 0, so it is
                        ' white; row 3 is light grey and row 4 is white again. A one-row table
                        ' runs no iterations.
                        If (i - startrow) Mod 2 = 0 Then
                            tbl.Rows(i).Shading.BackgroundPatternColor = color2
                        Else
                            tbl.Rows(i).Shading.BackgroundPatternColor = color1
                        End If
                    Catch

                    End Try
                Next
            Else
                ' 如果选中范围内没有表格，则跳过
                Exit Sub
            End If


        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Lowercases the selected text through the Range's Case property; an insertion point is
    ''' rejected with a message.
    ''' </summary>
    Sub 英文变成小写()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim sel As Word.Selection = app.Selection

            ' 检查是否有选中文本
            If sel.Type = Word.WdSelectionType.wdSelectionIP Then
                MessageBox.Show("请先选中要转换的文本", "提示")
                Exit Sub
            End If

            ' 将选中文本转换为小写
            sel.Range.Case = Word.WdCharacterCase.wdLowerCase
        Catch
            ' 错误处理
        End Try
    End Sub
    ''' <summary>
    ''' Resets every embedded or linked OLE inline object that IsMathType recognises to 100% scale
    ''' across the whole document. Pictures and all other inline shape types are left untouched.
    ''' </summary>
    Sub 全文Mathtype公式还原大小()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim doc As Word.Document = app.ActiveDocument

            ' There is no per-shape Try here, so one shape that throws ends the loop and shows the
            ' failure message.
            For Each inlineShape As Word.InlineShape In doc.InlineShapes
                Select Case inlineShape.Type
                    Case Word.WdInlineShapeType.wdInlineShapeEmbeddedOLEObject,
                     Word.WdInlineShapeType.wdInlineShapeLinkedOLEObject
                        ' Unlike the selection command above, the aspect-ratio lock is not cleared
                        ' before the scales are set.
                        If IsMathType(inlineShape) Then
                            inlineShape.ScaleWidth = 100
                            inlineShape.ScaleHeight = 100
                        End If

                    Case Word.WdInlineShapeType.wdInlineShapePicture,
                     Word.WdInlineShapeType.wdInlineShapeLinkedPicture
                        ' 图片不作缩放

                End Select
            Next

            MessageBox.Show("处理完成", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show("处理失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' Decides whether an inline shape is an equation object: the OLE ProgID is tested first, then
    ''' ClassType, each against "*Equation*" and "*MathType*" patterns. For example, a ProgID of
    ''' "Equation.DSMT4" matches on the first test.
    ''' </summary>
    Private Function IsMathType(ByVal iShp As Word.InlineShape) As Boolean
        Try
            ' 检查是否为OLE对象
            If iShp.OLEFormat Is Nothing Then Return False

            ' 获取对象类型
            Dim progId As String = iShp.OLEFormat.ProgID


            ' 检查对象类型
            If Not String.IsNullOrEmpty(progId) Then
                ' 优先检查ProgId
                If progId Like "*Equation*" OrElse
               progId Like "*MathType*" OrElse
               progId = "Equation.3" OrElse
               progId = "Equation.DSMT4" Then
                    Return True
                End If
            End If

            ' 其次检查类型名称
            Dim className As String = iShp.OLEFormat.ClassType
            ' The ClassType check is reached only when the ProgID is empty or did not match.
            If Not String.IsNullOrEmpty(className) Then
                If className Like "*Equation*" OrElse
               className Like "*MathType*" Then
                    Return True
                End If
            End If

        Catch
            ' 捕获不同版本MathType的异常
        End Try
        ' Reached when neither name matched or when reading the OLE format threw an exception.
        Return False
    End Function
End Module
