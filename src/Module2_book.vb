' Creates, shows, finds and cross-references Word bookmarks through two module fields. 创建书签 and
' 选择书签 store a bookmark name in bookmarkName. 引用书签 later inserts refNumber at the selection and
' builds a REF field on that name, so one of the first two should run before referencing. 显示书签 and
' 隐藏书签 only toggle bookmark marks in the active window. Every routine swallows exceptions, so a
' failure ends it silently.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Module Module2_book
    ''' <summary>
    ''' Text that 引用书签 inserts at the selection before the REF field is built over it.
    ''' </summary>
    Public refNumber As String      ' 存储要引用的编号
    ''' <summary>
    ''' Holds the last created bookmark name. 选择书签 replaces it with the first bookmark it finds.
    ''' </summary>
    Public bookmarkName As String      ' 存储要引用的书签名
    ' 1. 创建书签
    Public Sub 创建书签()
        Try
            Dim app As Application = Globals.ThisAddIn.Application
            Dim doc As Document = app.ActiveDocument
            Dim sel As Selection = app.Selection

            ' 生成基础书签名（含时间戳）
            Dim baseName As String = "BM_" & Now.ToString("yyMMddHHmm")
            ' Static keeps the counter across calls for the life of the add-in, so names made
            ' within the same minute still differ; a counter at 2 becomes 3, giving suffix _3, or
            ' _4 if _3 already exists.
            Static num As Long = 0
            num = num + 1

            ' 确保选中有效内容
            If sel.Type = WdSelectionType.wdSelectionIP Then
                sel.Words(1).Select()
            End If

            ' 处理重名：添加后缀
            While doc.Bookmarks.Exists(baseName & "_" & num.ToString())
                num += 1
            End While
            Dim finalName As String = baseName & "_" & num.ToString()

            ' 添加书签
            doc.Bookmarks.Add(Name:=finalName, Range:=sel.Range)
            ' 更新当前书签
            bookmarkName = finalName
        Catch
            ' 忽略异常
        End Try
    End Sub

    ' 2. 引用书签
    Public Sub 引用书签()
        Try
            ' ----------初始化对象----------
            Dim app As Application = Globals.ThisAddIn.Application
            Dim doc As Document = app.ActiveDocument
            Dim sel As Selection = app.Selection

            ' --- 光标定位问题 ---
            Dim cursor1 As Range = sel.Range.Duplicate
            cursor1.Select()

            ' Selection.InsertAfter extends the selection over the inserted text, so the field
            ' below is built on a range that includes refNumber.
            sel.InsertAfter(refNumber) ' 插入文本

            ' --- 选中要插入域的文本 ---
            ' --- 选择问题 ---
            sel.MoveLeft(WdUnits.wdCharacter, 0, WdMovementType.wdExtend)
            ' 创建REF字段
            doc.Fields.Add(sel.Range, WdFieldType.wdFieldRef, bookmarkName, False)
            ' The REF field takes bookmarkName as its field text; collapsing to the start ends the
            ' extended selection at the beginning of that range.
            sel.Collapse(WdCollapseDirection.wdCollapseStart)
        Catch
            ' 忽略异常
        End Try
    End Sub

    ' 3. 显示书签
    Public Sub 显示书签()
        Try
            ' With no document open, ActiveDocument fails and the Catch leaves everything
            ' unchanged.
            Globals.ThisAddIn.Application.ActiveDocument.ActiveWindow.View.ShowBookmarks = True
        Catch
            ' 忽略异常
        End Try
    End Sub

    ' 4. 隐藏书签
    Public Sub 隐藏书签()
        Try
            Globals.ThisAddIn.Application.ActiveDocument.ActiveWindow.View.ShowBookmarks = False
        Catch
            ' 忽略异常
        End Try
    End Sub

    ' 5. 选择书签
    Public Sub 选择书签()
        Try
            Dim app As Application = Globals.ThisAddIn.Application
            Dim doc As Document = app.ActiveDocument
            Dim sel As Selection = app.Selection

            ' 1. 获取选择范围（2=相交）
            Dim selectMode As Integer = 2
            Dim selRange As Range
            ' The match tests compare bookmark bounds against a selected span, so a bare cursor is
            ' rejected with a warning.
            If sel.Type = WdSelectionType.wdSelectionIP Then
                MessageBox.Show("请先选择文本", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            Else
                selRange = sel.Range
            End If
            Dim result As String = ""
            Dim count As Integer = 0
            ' Matching names collect as vbCrLf-terminated lines in the collection's enumeration
            ' order, and count tracks how many matched.
            For Each bm As Bookmark In doc.Bookmarks
                Select Case selectMode
                    Case 1 ' 完全包含
                        If bm.Start <= selRange.Start AndAlso bm.End >= selRange.End Then
                            result = result & bm.Name & vbCrLf
                            count += 1
                        End If
                    Case 2 ' 部分相交
                        ' Both bounds are inclusive, so a bookmark that only touches the selection
                        ' counts: selection 10–20 and bookmark 5–10 give 10>=10 and 5<=20, a
                        ' match.
                        If bm.End >= selRange.Start AndAlso bm.Start <= selRange.End Then
                            result = result & bm.Name & vbCrLf
                            count += 1
                        End If
                    Case 3 ' 被选择范围包含
                        If selRange.Start <= bm.Start AndAlso selRange.End >= bm.End Then
                            result = result & bm.Name & vbCrLf
                            count += 1
                        End If
                End Select
            Next
            ' The first bookmark found is remembered; with none, the stored name is kept.
            If count > 0 Then bookmarkName = result.Substring(0, result.IndexOf(vbCrLf))
        Catch

        End Try
    End Sub
End Module
