' Turns plain-text figure and table references in the target range into REF cross-reference
' fields. RefreshFigTable first maps the shown text of each existing REF field to its bookmark and
' \h switch, and records every field's result span. It then finds each shown text, and its
' space-free form, outside existing fields and outside the bookmarked caption, collecting
' positions without editing. Finally it sorts the positions and rewrites from the last match
' backwards, so earlier offsets stay valid. GetRefBookmark and NormalizeText build the map,
' QSortPairs and IsInAnyField give the span lookup, and QSortIdx orders the matches.
Option Explicit On

Imports Microsoft.Office.Interop.Word

Public Module Module9_FigTable

    ''' <summary>
    ''' Searching never edits the document, and editing runs right to left. Screen updating is off
    ''' for the whole run and restored in Finally, including the early returns when no usable REF
    ''' field or no match exists. Any exception is shown in a message box instead of being raised to
    ''' the caller.
    ''' </summary>
    Public Sub RefreshFigTable()
        Dim app As Application = Globals.ThisAddIn.Application
        Dim doc As Document = app.ActiveDocument
        Dim sel As Selection = app.Selection
        Dim saveScreenUpdating As Boolean = app.ScreenUpdating
        app.ScreenUpdating = False

        Try
            Dim targetRange As Range
            ' With only a caret and no selected text, the whole document body is processed;
            ' otherwise only the selection is.
            If sel.Type = WdSelectionType.wdSelectionIP Then
                targetRange = doc.Content
            Else
                targetRange = sel.Range
            End If

            ' 1. 收集域信息：从 REF 域代码提取书签名，从域结果提取显示文本
            ' displayToInfo: 显示文本(规范化) -> (书签名, 是否\h)
            Dim displayToInfo As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim fieldCount As Integer = doc.Fields.Count
            ' The first REF field with a given normalized shown text is kept; later fields showing
            ' the same text, compared case-insensitively, are ignored. Each value is an Object
            ' array of {bookmark name, True when the code contains \h in any case}. Results
            ' showing Word's broken-reference message, in Chinese or English, are skipped so that
            ' error text never becomes a search key.
            For Each fld As Field In doc.Fields
                If fld.Type = WdFieldType.wdFieldRef Then
                    Dim code As String = fld.Code.Text
                    Dim bmName As String = GetRefBookmark(code)
                    If Not String.IsNullOrEmpty(bmName) Then
                        Dim displayText As String = NormalizeText(fld.Result.Text)
                        If Not String.IsNullOrEmpty(displayText) AndAlso Not displayToInfo.ContainsKey(displayText) Then
                            If Not displayText.Contains("错误!未找到引用源") AndAlso _
                               Not displayText.Contains("Error! Reference source not found") Then
                                displayToInfo.Add(displayText, New Object() {bmName, InStr(1, code, "\h", vbTextCompare) > 0})
                            End If
                        End If
                    End If
                End If
            Next

            ' Without any mapping there is nothing to search for, so the routine stops after the
            ' warning.
            If displayToInfo.Count = 0 Then
                MessageBox.Show("文档中未找到可用的 REF 交叉引用域，无法建立映射。" & vbCrLf & _
                                "已修复 0 个错误域。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' 先收集所有域的结果区间（用于后续跳过域内文本）
            Dim fStarts() As Integer = New Integer() {}
            Dim fEnds() As Integer = New Integer() {}
            Dim fieldRangeCount As Integer = 0
            If fieldCount > 0 Then
                ReDim fStarts(fieldCount - 1)
                ReDim fEnds(fieldCount - 1)

                ' Fields whose Result throws are skipped, so only the first fieldRangeCount entries
                ' are valid. That count, not the array length, is what gets passed to
                ' IsInAnyField.
                For Each fld As Field In doc.Fields
                    Try
                        ' Each entry is the field's result span [Start, End), used later to tell
                        ' whether a match lies inside a field.
                        Dim s As Integer = fld.Result.Start
                        Dim e As Integer = fld.Result.End
                        fStarts(fieldRangeCount) = s
                        fEnds(fieldRangeCount) = e
                        fieldRangeCount += 1
                    Catch
                    End Try
                Next

                ' Sorting by start lets IsInAnyField binary-search, and the end array is swapped
                ' alongside so pairs stay together. With a single valid span no sort is needed,
                ' and slots beyond fieldRangeCount are never read because only that count is
                ' passed on.
                If fieldRangeCount > 1 Then
                    Array.Resize(fStarts, fieldRangeCount)
                    Array.Resize(fEnds, fieldRangeCount)
                    QSortPairs(fStarts, fEnds, 0, fieldRangeCount - 1)
                End If
            End If

            ' 构建显示文本候选集合（含去掉空格后的形式）
            Dim displayKeyBySearchText As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            ' Each key is registered under itself and under its space-free form, both pointing
            ' back to the original key, so "Figure 3" also finds "Figure3". When two keys share a
            ' form, the one added first keeps it.
            For Each key As String In displayToInfo.Keys
                If Not displayKeyBySearchText.ContainsKey(key) Then displayKeyBySearchText.Add(key, key)

                Dim stripped As String = key.Replace(" ", "")
                If Not displayKeyBySearchText.ContainsKey(stripped) Then displayKeyBySearchText.Add(stripped, key)
            Next

            ' Keys are copied to an array so the search loop can index them by position.
            Dim searchTexts(displayKeyBySearchText.Count - 1) As String
            Dim textIndex As Integer = 0
            For Each text As String In displayKeyBySearchText.Keys
                searchTexts(textIndex) = text
                textIndex += 1
            Next

            ' 3. 收集所有待替换文本的精确位置（批量操作前先记录）
            Dim allPosCount As Integer = 0
            ' Parallel arrays hold one entry per accepted match: start, end, bookmark name and \h
            ' flag. When full they grow by doubling, 1024 to 2048 and so on.
            Dim allPosCapacity As Integer = 1024
            Dim allPosStart(allPosCapacity - 1) As Integer
            Dim allPosEnd(allPosCapacity - 1) As Integer
            Dim allPosBm(allPosCapacity - 1) As String
            Dim allPosHasH(allPosCapacity - 1) As Boolean

            ' 在目标区域内搜索，避免与已有域重叠
            Dim targetSearcher As Range = doc.Range(targetRange.Start, targetRange.End)
            ' 缓存目标区域的结束位置
            Dim targetEnd As Integer = targetSearcher.End

            ' For each search text, the region is scanned left to right with a fresh range from
            ' searchStart to the region's end, because a successful Find.Execute shrinks subRange
            ' to the match itself.
            For i As Integer = 0 To displayKeyBySearchText.Count - 1
                Dim searchText As String = searchTexts(i)
                If String.IsNullOrEmpty(searchText) Then Continue For
                Dim displayText As String = displayKeyBySearchText(searchText)
                If Not displayToInfo.ContainsKey(displayText) Then Continue For
                Dim info As Object() = CType(displayToInfo(displayText), Object())
                ' The text the candidate's bookmark holds (a caption) is what the new fields show.
                Dim shownRange As Range = If(doc.Bookmarks.Exists(CStr(info(0))), doc.Bookmarks(CStr(info(0))).Range, Nothing)

                Dim searchStart As Integer = targetSearcher.Start
                While True
                    If searchStart >= targetEnd Then Exit While
                    Dim subRange As Range = doc.Range(searchStart, targetEnd)
                    With subRange.Find
                        .ClearFormatting()
                        .Text = searchText
                        .Forward = True
                        .Wrap = WdFindWrap.wdFindStop
                        .MatchCase = False
                        .MatchWholeWord = False
                        .MatchWildcards = False
                        .MatchSoundsLike = False
                        .MatchAllWordForms = False
                    End With
                    ' A failed Find means no further match lies in [searchStart, targetEnd), which
                    ' ends the scan for this text.
                    If Not subRange.Find.Execute Then Exit While
                    Dim matchStart As Integer = subRange.Start
                    Dim matchEnd As Integer = subRange.End
                    ' A match that is empty or does not end past searchStart would make no
                    ' progress, so the start moves one character forward to avoid looping forever.
                    If matchEnd <= matchStart OrElse matchEnd <= searchStart Then
                        searchStart += 1
                        Continue While
                    End If

                    ' ---- 前置修复逻辑 ----
                    Dim acceptMatch As Boolean = True
                    ' A match whose last character is a digit and that is directly followed by
                    ' another digit is part of a longer number and is rejected; for example "图 1"
                    ' found inside "图 12" sees '2' next, and both are digits, so it is not
                    ' replaced. The next character is read only when the match does not end at the
                    ' document's end.
                    If matchEnd < doc.Content.End Then
                        Dim nextRange As Range = doc.Range(matchEnd, matchEnd + 1)
                        Dim nextText As String = nextRange.Text
                        If Not String.IsNullOrEmpty(nextText) AndAlso nextText.Length = 1 Then
                            Dim nextCode As Integer = Asc(nextText)
                            If nextCode >= Asc("0") AndAlso nextCode <= Asc("9") Then
                                Dim lastChar As String = searchText.Substring(searchText.Length - 1, 1)
                                Dim lastCode As Integer = Asc(lastChar)
                                If lastCode >= Asc("0") AndAlso lastCode <= Asc("9") Then
                                    acceptMatch = False
                                End If
                            End If
                        End If
                    End If

                    ' Fix the front position
                    If matchStart > doc.Content.Start Then
                        ' A single space before the match is pulled into it, so the deletion
                        ' removes it too and the padding step decides afresh whether a space
                        ' belongs there. Only matchStart moves; matchEnd and the next search start
                        ' are unchanged.
                        Dim prevRange As Range = doc.Range(matchStart - 1, matchStart)
                        If prevRange.Text = " " Then
                            matchStart -= 1
                        End If
                    End If
                    ' ---- 前置修复逻辑结束 ----

                    If acceptMatch Then
                        ' Text already inside a field result, including the REF fields used as the
                        ' map, is not replaced again, nor is the bookmarked text (a caption) that
                        ' the new field would show.
                        If Not IsInAnyField(matchStart, fStarts, fEnds, fieldRangeCount) AndAlso
                           Not (shownRange IsNot Nothing AndAlso subRange.InRange(shownRange)) Then
                            ' All four arrays grow together so one index keeps addressing the same
                            ' match in each.
                            If allPosCount >= allPosCapacity Then
                                allPosCapacity *= 2
                                ReDim Preserve allPosStart(allPosCapacity - 1)
                                ReDim Preserve allPosEnd(allPosCapacity - 1)
                                ReDim Preserve allPosBm(allPosCapacity - 1)
                                ReDim Preserve allPosHasH(allPosCapacity - 1)
                            End If
                            allPosStart(allPosCount) = matchStart
                            allPosEnd(allPosCount) = matchEnd
                            allPosBm(allPosCount) = CStr(info(0))
                            allPosHasH(allPosCount) = CBool(info(1))
                            allPosCount += 1
                        End If
                    End If
                    ' Resuming after the match keeps matches of one text from overlapping;
                    ' different search texts can still record the same or overlapping spans.
                    searchStart = matchEnd
                End While
            Next

            ' ========== 第二阶段：从后往前统一替换（下标不会失效）==========
            If allPosCount = 0 Then
                ' Nothing was recorded, so the document is left unchanged.
                MessageBox.Show("在目标区域中未找到可替换的纯文本引用。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' 按 matchStart 排序
            Dim posIdx(allPosCount - 1) As Integer
            ' Only posIdx is reordered by start, so each sorted index still addresses all four
            ' parallel entries.
            For i As Integer = 0 To allPosCount - 1 : posIdx(i) = i : Next
            QSortIdx(allPosStart, posIdx, 0, allPosCount - 1)

            ' 从后往前利用排序后的下标进行处理
            Dim replacedCount As Integer = 0
            Dim curStart As Integer = -1
            ' Going from the highest start down means each deletion and insertion shifts only text
            ' after every position still waiting, so the recorded offsets remain valid.
            For i As Integer = allPosCount - 1 To 0 Step -1
                Dim px As Integer = posIdx(i)
                Dim matchStart As Integer = allPosStart(px)
                Dim matchEnd As Integer = allPosEnd(px)

                ' Entries sharing a start, recorded by different search texts, are handled once;
                ' equal starts sit next to each other after sorting, so comparing with the
                ' previous start is enough.
                If matchStart = curStart Then Continue For

                curStart = matchStart
                Dim subRange As Range = doc.Range(matchStart, matchEnd)

                subRange.Delete()

                ' The field text omits the REF keyword because the wdFieldRef type passed to
                ' Fields.Add supplies it; \h is kept only when the source field had it, so the new
                ' field links like the one whose text it matched.
                Dim fieldCode As String = allPosBm(px) & " \* MERGEFORMAT"

                If allPosHasH(px) Then
                    fieldCode = allPosBm(px) & " \h \* MERGEFORMAT"
                End If

                ' 确保域前有空格
                Dim needPadding As Boolean = False
                Dim fieldRange As Range
                ' After the deletion, a space is added when the character before the insertion
                ' point is not a space, non-breaking space, tab or opening bracket. For "见 图 1"
                ' the match grew to " 图 1", its deletion leaves "见" in front, so a space is
                ' inserted and the field follows it. At the document start no space is added.
                If matchStart > doc.Content.Start Then
                    Dim prevRange As Range = doc.Range(matchStart - 1, matchStart)
                    Dim prevChar As String = prevRange.Text
                    Dim openingBrackets As String = "([{（【《〈"
                    If prevChar <> " " AndAlso prevChar <> ChrW(160) AndAlso prevChar <> vbTab AndAlso Not openingBrackets.Contains(prevChar) Then
                        needPadding = True
                    End If
                End If

                If needPadding Then
                    doc.Range(matchStart, matchStart).InsertBefore(" ")
                    matchStart += 1
                End If

                fieldRange = doc.Range(matchStart, matchStart)
                ' The field goes into a collapsed range at matchStart, so no surrounding text is
                ' overwritten.
                fieldRange.Fields.Add(fieldRange, WdFieldType.wdFieldRef, fieldCode, False)
                replacedCount += 1
            Next

        Catch ex As Exception
            MessageBox.Show("刷新图表引用失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs on every path, including the early returns and a failure.
            app.ScreenUpdating = saveScreenUpdating
        End Try
    End Sub

    ' ========== 辅助函数 ==========

    ' 基于位置的域位置判断（比评估 InField 快得多，不会触发重算）
    Private Function IsInAnyField(pos As Integer, fStarts() As Integer, fEnds() As Integer, n As Integer) As Boolean
        ' Binary-searches for the last span whose start is at or before pos, then tests pos
        ' against that span's end. With spans [10,20) and [30,40), pos 35 selects the second and
        ' returns True, while pos 25 selects the first and returns False since 25 is not below 20.
        ' Only that one span is tested, and n, not the array length, bounds the search.
        If n = 0 Then Return False
        Dim lo As Integer = 0, hi As Integer = n - 1
        Dim loIdx As Integer = -1
        Do While lo <= hi
            Dim mid As Integer = (lo + hi) \ 2
            If fStarts(mid) <= pos Then
                loIdx = mid : lo = mid + 1
            Else
                hi = mid - 1
            End If
        Loop
        If loIdx >= 0 Then
            If pos < fEnds(loIdx) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Collapses whitespace to single spaces and splits into words; the first word must be REF in
    ''' any case, and the first later word that is not REF is taken, with double quotes removed. For
    ''' " REF _Ref123 \h \* MERGEFORMAT " the result is "_Ref123". Codes with fewer than two words,
    ''' a different first word or only REF words give an empty string, which the caller treats as
    ''' unusable.
    ''' </summary>
    Private Function GetRefBookmark(code As String) As String
        ' 从 REF 域完整代码中提取第一个完整的书签名
        ' 先规范化所有空白字符为单个空格
        Dim normalized As String = code
        normalized = normalized.Replace(ChrW(160), " ")
        normalized = normalized.Replace(vbTab, " ")
        normalized = normalized.Replace(vbCr, " ")
        normalized = normalized.Replace(vbLf, " ")
        Do While normalized.Contains("  ")
            normalized = normalized.Replace("  ", " ")
        Loop
        normalized = normalized.Trim

        Dim parts() As String = normalized.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' 期望格式: REF bookmarkName [\h] [\* MERGEFORMAT]
        If parts.Length < 2 Then Return ""
        If parts(0).ToUpper <> "REF" Then Return ""

        ' 跳过所有 "REF"，表示连续嵌套的 REF 域，取最内层
        Dim bmName As String = ""
        For i As Integer = 1 To parts.Length - 1
            Dim a As String = parts(i)
            If a.ToUpper <> "REF" Then
                bmName = a
                Exit For
            End If
        Next
        bmName = bmName.Replace("""", "")
        If bmName.ToUpper = "REF" OrElse bmName.Length = 0 Then Return ""

        Return bmName
    End Function

    ''' <summary>
    ''' Turns non-breaking spaces, CR, LF and tabs into spaces, collapses runs of spaces and trims,
    ''' so "Figure", a non-breaking space, a space, "3" and CR become "Figure 3". Results that
    ''' differ only in such whitespace therefore share one key.
    ''' </summary>
    Private Function NormalizeText(s As String) As String
        s = s.Replace(ChrW(160), " ")
        s = s.Replace(vbCr, " ")
        s = s.Replace(vbLf, " ")
        s = s.Replace(vbTab, " ")
        Do While s.Contains("  ")
            s = s.Replace("  ", " ")
        Loop
        Return s.Trim
    End Function

    ' 按 start 升序快速排序两个数组（保持对应关系）
    Private Sub QSortPairs(s() As Integer, e() As Integer, lo As Integer, hi As Integer)
        ' Quicksort with the middle element as pivot; every swap in s is mirrored in e so each
        ' start keeps its end. Equal starts may end up in any order.
        If lo >= hi Then Return
        Dim i As Integer = lo, j As Integer = hi, pivot As Integer = s((lo + hi) \ 2)
        Do
            Do While s(i) < pivot : i += 1 : Loop
            Do While s(j) > pivot : j -= 1 : Loop
            If i <= j Then
                Dim t As Integer = s(i) : s(i) = s(j) : s(j) = t
                Dim te As Integer = e(i) : e(i) = e(j) : e(j) = te
                i += 1 : j -= 1
            End If
        Loop While i <= j
        If lo < j Then QSortPairs(s, e, lo, j)
        If i < hi Then QSortPairs(s, e, i, hi)
    End Sub

    ' 按 keys 升序快速排序 idx 数组（保持 keys 只读不变）
    Private Sub QSortIdx(keys() As Integer, idx() As Integer, lo As Integer, hi As Integer)
        ' Same scheme as QSortPairs, but only idx is permuted and keys is read through it, so
        ' afterwards keys(idx(k)) ascends with k while keys itself is unchanged.
        If lo >= hi Then Return
        Dim i As Integer = lo, j As Integer = hi, pivot As Integer = keys(idx((lo + hi) \ 2))
        Do
            Do While keys(idx(i)) < pivot : i += 1 : Loop
            Do While keys(idx(j)) > pivot : j -= 1 : Loop
            If i <= j Then
                Dim t As Integer = idx(i) : idx(i) = idx(j) : idx(j) = t
                i += 1 : j -= 1
            End If
        Loop While i <= j
        If lo < j Then QSortIdx(keys, idx, lo, j)
        If i < hi Then QSortIdx(keys, idx, i, hi)
    End Sub

End Module
