' Turns plain citation text back into citation fields in one pass over the user's selection, all
' inside RefreshZotero. It first builds a dictionary keyed by trimmed field result and a list of
' every citation field's range. The wildcard scan then consults both and produces two
' index-aligned lists: the text ranges to replace and the field range to copy into each. Each
' replacement goes through the system clipboard, and screen updating stays off from start to
' finish.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports System.Windows.Forms

Public Module Module6_RefreshZotero
    ' Zotero“刷新引用域”功能
    ' - 仅处理用户选中的文档区域
    ' - 对选区内已存在的引用域建立 “域结果文本 -> 域前二十码范围” 的映射
    ' - 查找选区内未被域包裹、且与某个域结果文本完全匹配的圆括号文本
    ' - 将该括号串就地替换为对应域（复制→删除→粘贴→更新域）以恢复为域结构
    Public Sub RefreshZotero()
        Dim wordApp As Word.Application = Globals.ThisAddIn.Application
        ' Screen updating is turned off to hide the many edits. The Finally block turns it back on
        ' on every exit, including the early Returns below.
        wordApp.ScreenUpdating = False

        Try
            Dim sel As Word.Selection = wordApp.Selection
            ' A collapsed cursor or a non-text selection is rejected, since the scan needs a span
            ' of text.
            If sel.Type <> Word.WdSelectionType.wdSelectionNormal Then
                MessageBox.Show("请先选中需要处理的文本区域。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Dim doc As Word.Document = wordApp.ActiveDocument
            Dim selRange As Word.Range = sel.Range

            ' 1) 收集选区内已有域
            ' 映射：域结果文本(Trim后) -> 域的“前二十码”范围（起点=域前一个字符，终点=域结果尾后一个字符）
            Dim fieldHeadRangeByResultText As New Dictionary(Of String, Word.Range)(StringComparer.Ordinal)
            ' Every field's range, so bracket text inside any of them is left alone.
            Dim allHeadRanges As New List(Of Word.Range)
            Dim fld As Word.Field
            For Each fld In selRange.Fields
                Try
                    ' The prefixes below start with a space, so a field code whose text lacks that
                    ' leading space fails all three tests.
                    Dim fieldCodeText As String = fld.Code.Text
                    ' 仅处理 Zotero/EndNote/ADDIN 相关域（兼容常见标识）
                    If (fieldCodeText.StartsWith(" REF", StringComparison.Ordinal) OrElse
                        fieldCodeText.StartsWith(" ADDIN EN.CITE", StringComparison.Ordinal)) OrElse
                        fieldCodeText.StartsWith(" ADDIN ZOTERO_ITEM CSL_CITATION", StringComparison.Ordinal) Then
                        ' Only spaces are trimmed and keys compare ordinally. So a result of "
                        ' (Author et al.) " becomes the key "(Author et al.)", and found text must
                        ' equal it exactly, including case and any other whitespace.
                        Dim resultText As String = fld.Result.Text.Trim(" "c)
                        ' 取域代码起止扩展1个字符的“域前二十码”
                        Dim headRange As Word.Range = doc.Range(fld.Code.Start - 1, fld.Result.End + 1)
                        allHeadRanges.Add(headRange)
                        ' When several fields show the same text, the first one in the selection
                        ' supplies the copy, but every field still enters allHeadRanges.
                        If Not fieldHeadRangeByResultText.ContainsKey(resultText) Then
                            fieldHeadRangeByResultText.Add(resultText, headRange.Duplicate)
                        End If
                    End If
                Catch
                End Try
            Next

            If fieldHeadRangeByResultText.Count = 0 Then
                MessageBox.Show("选区内没有找到可用的引用域。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' 2) 查找选区内所有括号内容，并筛选：非域内，且文本与某个域结果文本完全一致
            Dim candidateRanges As New List(Of Word.Range)   ' 括号文本范围
            Dim matchedHeadRanges As New List(Of Word.Range) ' 对应的域“前二十码”范围

            ' 使用 Find 查找所有形如 (...) 的文本，非域代码
            Dim scanRange As Word.Range = selRange.Duplicate
            Do
                Try
                    With scanRange.Find
                        .ClearFormatting()
                        .Text = "\(*\)"          ' 圆括号通配符查找
                        .MatchWildcards = True
                        .Forward = True
                        .Wrap = WdFindWrap.wdFindStop
                    End With

                    If scanRange.Find.Execute() Then
                        Dim parenText As String = scanRange.Text
                        ' 完全匹配域结果文本
                        If fieldHeadRangeByResultText.ContainsKey(parenText) Then
                            Dim headRange = fieldHeadRangeByResultText(parenText)
                            ' 排除域内部：括号起始位置不能落在任何一个“域前二十码”范围内部
                            If Not allHeadRanges.Any(Function(h) scanRange.Start >= h.Start AndAlso scanRange.End <= h.End) Then
                                ' 保存引用（注意复制，以免查找范围移动导致失效）
                                candidateRanges.Add(scanRange.Duplicate)
                                ' Both lists gain an entry together, so index i pairs a text range
                                ' with the field range to paste there.
                                matchedHeadRanges.Add(headRange.Duplicate)
                            End If
                        End If
                        ' 继续向后查找
                        scanRange.Start = scanRange.End
                        ' The search resumes at the match's end up to the selection end; reaching
                        ' that end stops the scan.
                        If scanRange.Start >= selRange.End Then Exit Do
                        ' A successful Execute shrinks scanRange to the found text, so its end
                        ' must be pushed back to the selection end before the next search.
                        scanRange.End = selRange.End
                    Else
                        Exit Do
                    End If
                Catch
                    ' A Find error ends the scan, and the candidates already gathered are still
                    ' processed.
                    Exit Do
                End Try
            Loop

            If candidateRanges.Count = 0 Then
                MessageBox.Show("没有找到与域匹配且非域内的括号内容。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' 3) 逐个处理：复制“域前二十码”，删除原括号文本，粘贴并更新域
            Dim i As Integer
            For i = candidateRanges.Count - 1 To 0 Step -1 ' 从后往前处理，避免前移造成范围失效
                Try
                    Dim parenRangeToDelete = candidateRanges(i)   ' 需要删除的括号文本
                    Dim headRangeToCopy = matchedHeadRanges(i)    ' 用于复制的域“前二十码”

                    ' 记录插入起点
                    Dim insertStart As Integer = parenRangeToDelete.Start

                    Dim precededBySpace As Boolean = False
                    Dim charBefore As Word.Range = Nothing
                    If parenRangeToDelete.Start > 1 Then
                        Try
                            charBefore = doc.Range(parenRangeToDelete.Start - 1, parenRangeToDelete.Start)
                            If charBefore.Text = " " Then
                                precededBySpace = True
                            End If
                        Catch
                        End Try
                    End If

                    ' 复制域前二十码
                    headRangeToCopy.Copy()

                    ' 删除原括号文本
                    parenRangeToDelete.Delete()

                    ' 在插入起点放一个折叠范围，粘贴
                    Dim pastedRange As Word.Range = doc.Range(insertStart, insertStart)
                    pastedRange.Paste()

                    ' 粘贴后做一次域更新以确保结果可见
                    Dim paFld As Word.Field
                    For Each paFld In pastedRange.Fields
                        Try
                            ' Each pasted field's result is recalculated from its copied code. A
                            ' failing update is ignored, and the remaining fields are still
                            ' updated.
                            paFld.Update()
                        Catch
                        End Try
                    Next
                Catch ex As Exception
                    ' 单项失败不影响其它项继续
                    MessageBox.Show("刷新 Zotero 引用失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            Next

            ' 4) 保持画面与域可见状态一致
            If wordApp.ActiveWindow.View.ShowFieldCodes = True Then
                ' The view is switched to show field results rather than codes, and it is not
                ' switched back afterwards.
                wordApp.ActiveWindow.View.ShowFieldCodes = False
            End If

        Catch ex As Exception
            MessageBox.Show("刷新 Zotero 引用失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            wordApp.ScreenUpdating = True
        End Try
    End Sub
End Module
