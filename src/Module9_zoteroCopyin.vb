' Turns reference-list text copied to the clipboard into an RIS file on the desktop, then asks the
' shell to open it. The public entry sub reads the clipboard and splits it into lines. It passes
' each non-blank line to ParseCitationToRIS, which picks a record parser from the bracketed type
' tag ([J], [D], [C], [A], [M], [R]); with no tag, it falls back to the shape of a parenthesised
' year plus DOI text. Each record parser splits author and title with SplitAuthorsTitle, reads the
' trailing publication data with its own regex or through ParsePubInfo, and builds one RIS record
' that ends in an ER line and a blank line, using FormatAuthorsBlock, FormatAuthor and
' DetectLanguage for the AU, A2 and LA fields. A parser that cannot read a line returns an empty
' string, and the entry sub then leaves that line out. No state is shared between calls: the
' helpers work only on their arguments and ByRef outputs.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Only the entry sub is public, so the rest of the module is reached only through that one
''' command.
''' </summary>
Module Module9_zoteroCopyin

    ' ============================================================
    '   zotero复制导入：从剪贴板读取参考文献文本，解析后另存为 RIS
    '   文件到桌面
    ' ============================================================
    Public Sub zotero复制导入()
        ' Any exception below, including one from writing the file, ends in the warning box at the
        ' bottom instead of propagating to the caller.
        Try
            ' 1. 读取剪贴板，期望得到多行文本（每行一篇参考文献）
            Dim sClip As String = GetClipboardText()
            ' GetClipboardText returns an empty string rather than Nothing when there is no text
            ' or access keeps failing, and whitespace-only text is treated the same way; all of
            ' these stop here with a notice.
            If sClip Is Nothing OrElse sClip.Trim().Length = 0 Then
                MessageBox.Show("剪贴板为空，请先复制参考文献文本后再运行。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            ' 2. 按行拆分
            Dim arrLine() As String = sClip.Replace(vbCr, "").Split(vbLf)

            ' 3. 解析每行 -> RIS 文本
            Dim sbRis As New StringBuilder()
            Dim iOk As Integer = 0
            Dim iFail As Integer = 0

            ' Carriage returns are removed before the split on line feeds, so both CRLF and LF
            ' text work. Each resulting line is taken as one complete citation, so a reference
            ' wrapped over two lines is parsed as two separate lines.
            For Each lineRaw As String In arrLine
                Dim line As String = lineRaw.Trim()
                ' Blank lines are skipped and are not counted as failures.
                If line.Length = 0 Then Continue For

                ' An empty result means the line was unrecognised or its parser threw. Only
                ' non-empty records are appended, so the output holds records for the lines that
                ' parsed.
                Dim ris As String = ParseCitationToRIS(line)
                If Not String.IsNullOrEmpty(ris) Then
                    sbRis.Append(ris)
                    iOk += 1
                Else
                    ' 解析失败的行：计数
                    iFail += 1
                End If
            Next

            ' Reached when no line produced a record; no file is created in that case.
            If sbRis.Length = 0 Then
                MessageBox.Show("未能从剪贴板解析出任何记录")
                Return
            End If

            ' 4. 写入桌面 RIS 文件
            Dim sDesktop As String = GetDesktopPath()
            ' The yyyyMMdd_HHmmss stamp gives runs in different seconds different names. A run
            ' within the same second reuses the name, and File.WriteAllText replaces that file.
            Dim sFileName As String = "RIS-" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".ris"
            Dim sFullPath As String = Path.Combine(sDesktop, sFileName)
            WriteUTF8Text(sFullPath, sbRis.ToString())

            ' 5. 尝试用默认程序打开（一般是 Zotero）
            Try
                ' UseShellExecute lets the shell open the file with whatever program is associated
                ' with .ris. A failure here is swallowed because the file has already been
                ' written.
                Process.Start(New ProcessStartInfo(sFullPath) With {.UseShellExecute = True})
            Catch
                ' 忽略
            End Try

        Catch ex As Exception
            MessageBox.Show("处理失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' 从剪贴板获取文本（带重试，避免被占用）
    Private Function GetClipboardText() As String
        ' Up to five attempts are made. Only an exception, such as another process holding the
        ' clipboard, leads to a 50 ms wait and another try; a successful check that finds no text
        ' returns an empty string at once.
        For i As Integer = 0 To 4
            Try
                If Clipboard.ContainsText() Then
                    Return Clipboard.GetText()
                End If
                Return ""
            Catch
                Thread.Sleep(50)
            End Try
        Next
        ' After five failed attempts the caller gets an empty string, which it treats like an
        ' empty clipboard.
        Return ""
    End Function

    ''' <summary>
    ''' Uses the system Desktop folder; if that lookup throws, it falls back to a Desktop folder
    ''' under the user profile.
    ''' </summary>
    Private Function GetDesktopPath() As String
        Dim sPath As String
        Try
            sPath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        Catch
            sPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Desktop")
        End Try
        Return sPath
    End Function

    ' ============================================================
    '   解析单行参考文献 -> RIS 文本
    ' ============================================================
    Private Function ParseCitationToRIS(ByVal s As String) As String
        ' The tags are checked in a fixed order and the first match wins. A line holding both [J]
        ' and another tag is parsed as a journal article, and [A] wins over [M]. Any exception
        ' here gives an empty string.
        Try
            ' The regex removes a number prefix such as [12] and the spaces after it. A lone [
            ' still left at the start is dropped next, so it cannot end up in the author field.
            Dim t As String = s.Trim()
            ' 去除可能的行首序号 [1]
            t = Regex.Replace(t, "^\[\d+\]\s*", "", RegexOptions.IgnoreCase).Trim()
            ' 去除行首残留的 [
            If t.Length > 0 AndAlso t(0) = "["c Then t = t.Substring(1).Trim()

            ' 类型标记
            If t.Contains("[J]") Then Return ParseJournalRecord(t)
            If t.Contains("[D]") Then Return ParseThesisRecord(t)
            If t.Contains("[C]") Then Return ParseConferenceRecord(t)
            If t.Contains("[A]") Then Return ParseChapterRecord(t)
            If t.Contains("[M]") Then
                ' // 分隔 -> 显式章节（网址里的 :// 不算）；否则为整部专著
                If Regex.IsMatch(t, "(?<!:)//") Then Return ParseChapterRecord(t)
                Return ParseBookRecord(t)
            End If
            If t.Contains("[R]") Then Return ParseReportRecord(t)

            ' 无方括号类型标记：含括号且含 DOI 时按期刊论文处理
            If t.Contains("(") AndAlso (t.IndexOf("doi.org", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                        t.IndexOf("DOI", StringComparison.OrdinalIgnoreCase) >= 0) Then
                ' The DOI test ignores case, so a lowercase "doi:" qualifies. A line with no year
                ' in parentheses is still turned down later, by ParsePlainJournalRecord.
                Return ParsePlainJournalRecord(t)
            End If

            ' Lines with neither a known tag nor the parenthesis-plus-DOI shape are not converted.
            Return ""
        Catch
            Return ""
        End Try
    End Function

    ' ==============================
    '   期刊论文
    '   作者. 题名[J]. 刊名, 年, 卷(期): 起止页. DOI:xxx.
    ' ==============================
    Private Function ParseJournalRecord(ByVal line As String) As String
        ' Example: "Zhang S, Li W. Title[J]. Acta, 2020, 12(3): 45-50. DOI:10.1/abc." gives
        ' authors "Zhang S, Li W", title "Title", journal "Acta", year 2020, volume 12, issue 3,
        ' pages 45 to 50 and DOI "10.1/abc". With no ". " before the tag there is no author part,
        ' and the line is rejected.
        Try
            Dim idx As Integer = line.IndexOf("[J]")
            Dim sAuthors As String = line.Substring(0, idx).Trim()
            ' The +3 skips the three characters of the tag itself.
            Dim sTail As String = line.Substring(idx + 3).Trim()

            ' 作者 - 标题
            Dim author_text As String = ""
            Dim title As String = ""
            SplitAuthorsTitle(sAuthors, author_text, title)
            If author_text.Length = 0 Then Return ""

            ' The dot that normally follows the tag is dropped so the journal name does not start
            ' with it.
            If sTail.Length > 0 AndAlso sTail(0) = "."c Then sTail = sTail.Substring(1).Trim()

            ' 提取 DOI（在 [J] 后可能跟有 DOI:xxx.）
            Dim doi As String = ""
            ' Everything after the first "DOI:" marker, in any case, is taken as the DOI. The tail
            ' is cut there, so the regex below sees only journal, year, volume, issue and pages.
            Dim iDoi As Integer = sTail.IndexOf("DOI:", StringComparison.OrdinalIgnoreCase)
            If iDoi >= 0 Then
                doi = sTail.Substring(iDoi + 4).Trim()
                ' 去除末尾句号
                While doi.Length > 0 AndAlso doi(doi.Length - 1) = "."c
                    doi = doi.Substring(0, doi.Length - 1).Trim()
                End While
                sTail = sTail.Substring(0, iDoi).Trim()
            End If
            ' 去除尾部的句号
            While sTail.Length > 0 AndAlso sTail(sTail.Length - 1) = "."c
                sTail = sTail.Substring(0, sTail.Length - 1).Trim()
            End While

            ' 拆出 刊名 ; 年 ; 卷(期) ; 起止页
            Dim pat As String = "^(.*?)[,，]\s*(\d{4})\s*(?:[,，]\s*(\d+))?\s*(?:\(([\d\-]+)\))?\s*(?:[:：]\s*([\d\-\+]+))?\s*$"
            Dim journal As String = ""
            Dim year As String = ""
            Dim volume As String = ""
            Dim issue As String = ""
            Dim pages As String = ""
            ' Group 1 is the shortest text before a comma followed by a four-digit year, so "Acta,
            ' Series B, 2020" keeps "Acta, Series B" as the journal. Volume, (issue) and :pages
            ' are each optional, and both ASCII and full-width commas and colons are accepted. If
            ' the tail does not fit, for instance with no year, the whole tail becomes the journal
            ' and the other fields stay empty.
            Dim m As Match = Regex.Match(sTail, pat, RegexOptions.IgnoreCase)
            If m.Success Then
                journal = m.Groups(1).Value.Trim()
                year = m.Groups(2).Value
                volume = m.Groups(3).Value
                issue = m.Groups(4).Value
                pages = m.Groups(5).Value
            Else
                journal = sTail
            End If

            ' 页码起止
            Dim sp As String = ""
            Dim ep As String = ""
            If pages.Length > 0 Then
                ' Splitting at the last hyphen turns "45-50" into 45 and 50. A plus form such as
                ' "45+60" is split at the plus instead, and a lone number becomes the start page
                ' only. iDash > 0 means a leading hyphen is not taken as a separator.
                Dim iDash As Integer = pages.LastIndexOf("-"c)
                If iDash > 0 Then
                    sp = pages.Substring(0, iDash).Trim()
                    ep = pages.Substring(iDash + 1).Trim()
                Else
                    Dim iPlus As Integer = pages.IndexOf("+"c)
                    If iPlus > 0 Then
                        sp = pages.Substring(0, iPlus).Trim()
                        ep = pages.Substring(iPlus + 1).Trim()
                    Else
                        sp = pages
                    End If
                End If
            End If

            ' Fields are written in a fixed order, and optional ones are left out when empty. TI
            ' and T2 are always written, even when empty.
            Dim sbr As New StringBuilder()
            sbr.AppendLine("TY  - JOUR")
            ' LA becomes zh-CN if the title, journal or author text holds any CJK ideograph, and
            ' en otherwise.
            sbr.AppendLine("LA  - " & DetectLanguage(title & " " & journal & " " & author_text))
            sbr.Append(FormatAuthorsBlock(author_text, "AU  - "))
            sbr.AppendLine("TI  - " & title)
            sbr.AppendLine("T2  - " & journal)
            If year.Length > 0 Then sbr.AppendLine("PY  - " & year)
            If volume.Length > 0 Then sbr.AppendLine("VL  - " & volume)
            If issue.Length > 0 Then sbr.AppendLine("IS  - " & issue)
            If sp.Length > 0 Then sbr.AppendLine("SP  - " & sp)
            If ep.Length > 0 Then sbr.AppendLine("EP  - " & ep)
            If doi.Length > 0 Then sbr.AppendLine("DO  - " & doi)
            sbr.AppendLine("ER  - ")
            sbr.AppendLine()
            Return sbr.ToString()

        Catch
            Return ""
        End Try
    End Function

    ' ==============================
    '   学位论文
    '   作者. 题名[D]. 地点: 单位, 年.
    ' ==============================
    Private Function ParseThesisRecord(ByVal line As String) As String
        ' Uses the same author/title split as the journal parser, then hands everything after the
        ' tag to ParsePubInfo. Example: "Wang L. Study[D]. Beijing: Some University, 2019." gives
        ' CY Beijing, PB Some University and PY 2019. Any pages ParsePubInfo returns are not
        ' written, because this record has no SP or EP lines.
        Try
            Dim idx As Integer = line.IndexOf("[D]")
            Dim sAuthors As String = line.Substring(0, idx).Trim()
            Dim sTail As String = line.Substring(idx + 3).Trim()
            Dim author_text As String = ""
            Dim title As String = ""
            SplitAuthorsTitle(sAuthors, author_text, title)
            If author_text.Length = 0 Then Return ""

            If sTail.Length > 0 AndAlso sTail(0) = "."c Then sTail = sTail.Substring(1).Trim()

            Dim place As String = ""
            Dim publisher As String = ""
            Dim year As String = ""
            Dim sp As String = ""
            Dim ep As String = ""
            ParsePubInfo(sTail, place, publisher, year, sp, ep)

            Dim sbr As New StringBuilder()
            sbr.AppendLine("TY  - THES")
            sbr.AppendLine("LA  - " & DetectLanguage(title & " " & publisher & " " & author_text))
            sbr.Append(FormatAuthorsBlock(author_text, "AU  - "))
            sbr.AppendLine("TI  - " & title)
            If year.Length > 0 Then sbr.AppendLine("PY  - " & year)
            If publisher.Length > 0 Then sbr.AppendLine("PB  - " & publisher)
            If place.Length > 0 Then sbr.AppendLine("CY  - " & place)
            sbr.AppendLine("ER  - ")
            sbr.AppendLine()
            Return sbr.ToString()
        Catch
            Return ""
        End Try
    End Function

    ' ==============================
    '   会议论文
    '   作者. 题名[C]//会议名. 地点: 出版单位, 年: 起止页.
    ' ==============================
    Private Function ParseConferenceRecord(ByVal line As String) As String
        ' The tail normally looks like "//Proc Conf. Beijing: Pub, 2019: 1-5.". It starts with a
        ' slash, so the leading-dot removal below changes nothing in that case.
        Try
            Dim idx As Integer = line.IndexOf("[C]")
            Dim sAuthors As String = line.Substring(0, idx).Trim()
            Dim sTail As String = line.Substring(idx + 3).Trim()
            Dim author_text As String = ""
            Dim title As String = ""
            SplitAuthorsTitle(sAuthors, author_text, title)
            If author_text.Length = 0 Then Return ""

            If sTail.Length > 0 AndAlso sTail(0) = "."c Then sTail = sTail.Substring(1).Trim()

            ' 使用 // 分隔会议名和发表信息
            Dim idx_sep As Integer = sTail.IndexOf("//")
            ' Only the text after the first // is used. With no //, the whole tail is used, so a
            ' conference name written without the separator is still read.
            Dim meetingInfo As String = If(idx_sep >= 0, sTail.Substring(idx_sep + 2).Trim(), sTail)

            ' 解析会议名和发表地（可能没有//分隔）
            Dim conferenceName As String = ""
            Dim place As String = ""
            Dim publisher As String = ""
            Dim year As String = ""
            Dim sp As String = ""
            Dim ep As String = ""

            ' 完整版: "会议名. 地点: 出版单位, 年: 起止页"
            Dim idx_dot As Integer = meetingInfo.IndexOf(". ")
            ' A ". " divides the conference name from place, publisher, year and pages. Example:
            ' "Proc Conf. Beijing: Pub, 2019: 1-5." gives name "Proc Conf", place Beijing,
            ' publisher Pub, year 2019 and pages 1 to 5. Without ". " the short form is tried.
            If idx_dot > 0 Then
                conferenceName = meetingInfo.Substring(0, idx_dot).Trim()
                Dim pub_info As String = meetingInfo.Substring(idx_dot + 2).Trim()
                ParsePubInfo(pub_info, place, publisher, year, sp, ep)
            Else
                ' 简单版: "会议名, 年: 起止页"
                Dim pattern As String = "^(.+?)\s*[,，]\s*(\d{4})\s*(?:[:：]\s*(\d+)\s*[-–—]\s*(\d+))?\s*\.?$"
                ' Short form example: "Proc Conf, 2019: 1-5" gives the name, year 2019 and pages 1
                ' and 5. The page range is optional and accepts a hyphen, en dash or em dash.
                Dim m As Match = Regex.Match(meetingInfo, pattern, RegexOptions.IgnoreCase)
                If m.Success Then
                    conferenceName = m.Groups(1).Value.Trim()
                    year = m.Groups(2).Value
                    sp = m.Groups(3).Value
                    ep = m.Groups(4).Value
                Else
                    ' When neither form fits, ParsePubInfo takes the text apart. The text becomes
                    ' the conference name only if that found no place, publisher or year.
                    ParsePubInfo(meetingInfo, place, publisher, year, sp, ep)
                    If place.Length = 0 AndAlso publisher.Length = 0 AndAlso year.Length = 0 Then
                        conferenceName = meetingInfo
                    End If
                End If
            End If

            Dim sbr As New StringBuilder()
            sbr.AppendLine("TY  - CPAPER")
            sbr.AppendLine("LA  - " & DetectLanguage(title & " " & conferenceName & " " & author_text))
            sbr.Append(FormatAuthorsBlock(author_text, "AU  - "))
            sbr.AppendLine("TI  - " & title)
            If conferenceName.Length > 0 Then sbr.AppendLine("T2  - " & conferenceName)
            If year.Length > 0 Then sbr.AppendLine("PY  - " & year)
            If publisher.Length > 0 Then sbr.AppendLine("PB  - " & publisher)
            If place.Length > 0 Then sbr.AppendLine("CY  - " & place)
            If sp.Length > 0 Then sbr.AppendLine("SP  - " & sp)
            If ep.Length > 0 Then sbr.AppendLine("EP  - " & ep)
            sbr.AppendLine("ER  - ")
            sbr.AppendLine()
            Return sbr.ToString()
        Catch
            Return ""
        End Try
    End Function


    ' ==============================
    '   专著（整本书，没有子章节）
    '   作者. 书名[M]. 地点: 出版社, 年.
    ' ==============================
    Private Function ParseBookRecord(ByVal line As String) As String
        ' Example: "Li W. Book[M]. Beijing: Pub, 2010." gives title Book, place Beijing, publisher
        ' Pub and year 2010. Unlike the thesis record, any pages ParsePubInfo finds are written as
        ' SP and EP.
        Try
            Dim idx As Integer = line.IndexOf("[M]")
            Dim sAuthors As String = line.Substring(0, idx).Trim()
            Dim sTail As String = line.Substring(idx + 3).Trim()
            Dim author_text As String = ""
            Dim title As String = ""
            SplitAuthorsTitle(sAuthors, author_text, title)
            If author_text.Length = 0 Then Return ""

            If sTail.Length > 0 AndAlso sTail(0) = "."c Then sTail = sTail.Substring(1).Trim()

            Dim place As String = ""
            Dim publisher As String = ""
            Dim year As String = ""
            Dim sp As String = ""
            Dim ep As String = ""
            ParsePubInfo(sTail, place, publisher, year, sp, ep)

            Dim sbr As New StringBuilder()
            sbr.AppendLine("TY  - BOOK")
            sbr.AppendLine("LA  - " & DetectLanguage(title & " " & publisher & " " & author_text))
            sbr.Append(FormatAuthorsBlock(author_text, "AU  - "))
            sbr.AppendLine("TI  - " & title)
            If year.Length > 0 Then sbr.AppendLine("PY  - " & year)
            If publisher.Length > 0 Then sbr.AppendLine("PB  - " & publisher)
            If place.Length > 0 Then sbr.AppendLine("CY  - " & place)
            If sp.Length > 0 Then sbr.AppendLine("SP  - " & sp)
            If ep.Length > 0 Then sbr.AppendLine("EP  - " & ep)
            sbr.AppendLine("ER  - ")
            sbr.AppendLine()
            Return sbr.ToString()
        Catch
            Return ""
        End Try
    End Function

    ' ==============================
    '   专著中的析出文献
    '   作者. 章名[A]//专著名[M]. 地点: 出版社, 年: 起止页.
    '   或: 作者. 章名[M]//专著名[M]. 地点: 出版社, 年: 起止页.
    ' ==============================
    Private Function ParseChapterRecord(ByVal line As String) As String
        ' Splits at the first //. The part before it holds the chapter's author, title and tag,
        ' and the part after it the containing book and its publication data. A line without // is
        ' rejected.
        Try
            Dim idx_sep As Integer = line.IndexOf("//")
            If idx_sep < 0 Then Return ""
            Dim sFirst As String = line.Substring(0, idx_sep).Trim()
            Dim sTail As String = line.Substring(idx_sep + 2).Trim()

            ' 拆第一段: 章标题 + [A]/[M]
            Dim chapterTitle As String = ""
            Dim chapterAuthors As String = ""
            ' A trailing [A] or [M] is stripped from the first part before the author/title split;
            ' a first part that does not end in such a tag is split as it is. A chapter with no
            ' author before its first ". " is rejected.
            Dim pat As String = "^(.+?)\[(?:A|M)\]\s*$"
            Dim m As Match = Regex.Match(sFirst, pat, RegexOptions.IgnoreCase)
            If m.Success Then
                SplitAuthorsTitle(m.Groups(1).Value, chapterAuthors, chapterTitle)
            Else
                SplitAuthorsTitle(sFirst, chapterAuthors, chapterTitle)
            End If
            If chapterAuthors.Length = 0 Then Return ""

            ' 第二段: 专著名[M]. 地点: 出版社, 年: 起止页.
            Dim bookTitle As String = ""
            Dim bookAuthors As String = ""
            ' Text before "[M]" in the second segment holds the book's authors and title. Text
            ' after it is the publication info. Example: "Li W. Book[M]. Beijing: Pub, 2010: 5-9."
            ' gives bookPart "Li W. Book", and pubPart becomes "Beijing: Pub, 2010: 5-9." once the
            ' leading dot is removed.
            Dim idx_M As Integer = sTail.IndexOf("[M]")
            Dim bookPart As String
            Dim pubPart As String
            If idx_M >= 0 Then
                bookPart = sTail.Substring(0, idx_M).Trim()
                pubPart = sTail.Substring(idx_M + 3).Trim()
            Else
                '  兜底: "专著名. 地点..."
                Dim dot As Integer = sTail.IndexOf(". ")
                ' Fallback when the book part has no [M]: the first ". " separates the book text
                ' from the publication data. Without one, the whole rest is the book and there is
                ' no publication data.
                If dot > 0 Then
                    bookPart = sTail.Substring(0, dot).Trim()
                    pubPart = sTail.Substring(dot + 2).Trim()
                Else
                    bookPart = sTail
                    pubPart = ""
                End If
            End If

            ' 拆 bookPart -> 作者 + title
            Dim idx_book_dot As Integer = bookPart.IndexOf(". ")
            ' The first ". " separates book authors from book title. Without it, the whole part is
            ' the title and no A2 lines are written.
            If idx_book_dot > 0 Then
                bookAuthors = bookPart.Substring(0, idx_book_dot).Trim()
                bookTitle = bookPart.Substring(idx_book_dot + 2).Trim()
            Else
                bookTitle = bookPart
            End If

            ' pubPart usually starts with the dot that followed [M], and that dot must be removed
            ' before ParsePubInfo reads the text.
            If pubPart.Length > 0 AndAlso pubPart(0) = "."c Then pubPart = pubPart.Substring(1).Trim()

            Dim place As String = ""
            Dim publisher As String = ""
            Dim year As String = ""
            Dim sp As String = ""
            Dim ep As String = ""
            ParsePubInfo(pubPart, place, publisher, year, sp, ep)

            Dim sbr As New StringBuilder()
            sbr.AppendLine("TY  - CHAP")
            sbr.AppendLine("LA  - " & DetectLanguage(chapterTitle & " " & bookTitle & " " & chapterAuthors))
            sbr.Append(FormatAuthorsBlock(chapterAuthors, "AU  - "))
            sbr.AppendLine("TI  - " & chapterTitle)
            If bookTitle.Length > 0 Then sbr.AppendLine("T2  - " & bookTitle)
            ' Book authors or editors become A2 lines, one per comma-separated name, formatted the
            ' same way as the chapter authors.
            If bookAuthors.Length > 0 Then
                sbr.Append(FormatAuthorsBlock(bookAuthors, "A2  - "))
            End If
            If year.Length > 0 Then sbr.AppendLine("PY  - " & year)
            If publisher.Length > 0 Then sbr.AppendLine("PB  - " & publisher)
            If place.Length > 0 Then sbr.AppendLine("CY  - " & place)
            If sp.Length > 0 Then sbr.AppendLine("SP  - " & sp)
            If ep.Length > 0 Then sbr.AppendLine("EP  - " & ep)
            sbr.AppendLine("ER  - ")
            sbr.AppendLine()
            Return sbr.ToString()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other tagged parsers, this one keeps a report that has no authors: the whole text
    ''' before [R] becomes its title. Besides title and authors, only a date in parentheses after
    ''' the tag is kept; place and publisher text after the tag is not read.
    ''' </summary>
    Private Function ParseReportRecord(ByVal line As String) As String
        Try
            Dim idx_R As Integer = line.IndexOf("[R]")
            Dim sAuthors As String = line.Substring(0, idx_R).Trim()
            Dim sTail As String = line.Substring(idx_R + 3).Trim()

            ' 作者. 报告名[R]. 地点: 单位，年份.
            ' 无作者时整段作为报告名
            Dim author_text As String = ""
            Dim title As String = ""

            Call SplitAuthorsTitle(sAuthors, author_text, title)

            ' With no author, FormatAuthorsBlock below receives an empty string and writes no AU
            ' line.
            If author_text.Length = 0 Then
                author_text = ""
                title = sAuthors
            End If

            ' 提取日期（[R]后面括号中的年月日）
            Dim rep_date As String = ""
            ' Accepts four digits, then one or two, then one or two, separated by hyphens or
            ' slashes inside parentheses. The captured text, without the parentheses, is written
            ' as DA unchanged.
            Dim m As Match = Regex.Match(sTail, "\((\d{4}[-/]\d{1,2}[-/]\d{1,2})\)", RegexOptions.IgnoreCase)
            If m.Success Then rep_date = m.Groups(1).Value

            Dim sbr As New StringBuilder()
            sbr.AppendLine("TY  - RPRT")
            sbr.AppendLine("LA  - " & DetectLanguage(title & " " & author_text))
            sbr.Append(FormatAuthorsBlock(author_text, "AU  - "))
            sbr.AppendLine("TI  - " & title)
            If rep_date.Length > 0 Then sbr.AppendLine("DA  - " & rep_date)
            sbr.AppendLine("ER  - ")
            sbr.AppendLine()
            Return sbr.ToString()
        Catch
            Return ""
        End Try
    End Function

    ' ==============================
    '   未标注 [J] 的期刊论文记录（带 DOI）
    '   作者 (年). 题名. 刊名. doi.org/10.xxx
    ' ==============================
    Private Function ParsePlainJournalRecord(ByVal line As String) As String
        ' Expected shape: authors (year). title. journal. followed by a DOI link or a "DOI:"
        ' value. Example: "Smith J, Doe A (2020). Deep Study. Some Journal. DOI: 10.1/x" gives DOI
        ' "10.1/x", authors "Smith J, Doe A", year 2020, title "Deep Study" and journal "Some
        ' Journal".
        Try
            ' 1. 查找并提取DOI链接
            Dim doi As String = ""
            ' The link form, with or without its scheme, is tried first. Replace with count 1 removes
            ' only the first link from the line, so it cannot end up in the title or journal.
            Dim doiPattern As String = "((?:https?://)?(?:dx\.)?doi\.org/[^\s]+)"
            ' A matched link is stored whole in DO, with its scheme and host, not reduced to the
            ' bare identifier.
            Dim m_doi As Match = Regex.Match(line, doiPattern, RegexOptions.IgnoreCase)
            If m_doi.Success Then
                doi = m_doi.Groups(1).Value
                ' 从line中移除DOI链接
                line = New Regex(doiPattern, RegexOptions.IgnoreCase).Replace(line, "", 1).Trim()
            Else
                ' 尝试匹配DOI:xxx格式
                Dim doiPattern2 As String = "DOI\s*[:：]\s*([^\s]+)"
                ' Fallback for a "DOI" label with an ASCII or full-width colon. The value runs up
                ' to the next whitespace, and only the first such label is removed from the line.
                Dim m_doi2 As Match = Regex.Match(line, doiPattern2, RegexOptions.IgnoreCase)
                If m_doi2.Success Then
                    doi = m_doi2.Groups(1).Value
                    line = New Regex(doiPattern2, RegexOptions.IgnoreCase).Replace(line, "", 1).Trim()
                End If
            End If
            ' 去除DOI末尾的句号和逗号
            While doi.Length > 0 AndAlso (doi(doi.Length - 1) = "."c OrElse doi(doi.Length - 1) = ","c)
                ' Because the DOI match runs up to whitespace, it takes in sentence punctuation;
                ' trailing dots and commas are cut, so "10.1/x." becomes "10.1/x".
                doi = doi.Substring(0, doi.Length - 1).Trim()
            End While

            ' 2. 查找年份模式：作者 (年份) ...
            Dim year As String = ""
            Dim pat As String = "^(.*?)\s*\((\d{4})\)\.?\s*"
            ' The authors are everything before the first four-digit year in parentheses. That
            ' match, plus a following dot and spaces, is then cut from the line. A line without
            ' such a year returns empty and gives no record.
            Dim m As Match = Regex.Match(line, pat, RegexOptions.IgnoreCase)
            Dim author_text As String = ""
            If m.Success Then
                author_text = m.Groups(1).Value.Trim()
                year = m.Groups(2).Value
                line = line.Substring(m.Value.Length).Trim()
            Else
                Return ""
            End If

            ' 3. 剩余部分格式：题名. 刊名
            ' 去除末尾句号
            While line.Length > 0 AndAlso line(line.Length - 1) = "."c
                line = line.Substring(0, line.Length - 1).Trim()
            End While

            ' 以最后一个 ". " 分割：题名. 刊名
            Dim title As String = ""
            Dim journal As String = ""
            ' The last ". " is used, so a title that contains ". " stays whole as long as the
            ' journal name has none. For example, "Part A. Part B. Some Journal" gives title "Part
            ' A. Part B".
            Dim idx As Integer = line.LastIndexOf(". ")
            If idx > 0 Then
                ' 最后一个"."之前的为题，之后的为刊名
                title = line.Substring(0, idx).Trim()
                journal = line.Substring(idx + 2).Trim()
            Else
                ' 无法分割，全部作为题名
                title = line.Trim()
                journal = ""
            End If

            Dim sbr As New StringBuilder()
            sbr.AppendLine("TY  - JOUR")
            sbr.AppendLine("LA  - " & DetectLanguage(title & " " & journal & " " & author_text))
            sbr.Append(FormatAuthorsBlock(author_text, "AU  - "))
            sbr.AppendLine("TI  - " & title)
            If journal.Length > 0 Then sbr.AppendLine("T2  - " & journal)
            If year.Length > 0 Then sbr.AppendLine("PY  - " & year)
            If doi.Length > 0 Then sbr.AppendLine("DO  - " & doi)
            sbr.AppendLine("ER  - ")
            sbr.AppendLine()
            Return sbr.ToString()
        Catch
            Return ""
        End Try
    End Function

    ' ============================================================
    '   工具函数
    ' ============================================================

    ' 把 "作者. 标题" 拆分为 (作者, 标题)
    Private Sub SplitAuthorsTitle(ByVal s As String, ByRef authors As String, ByRef title As String)
        ' Only the first ". " counts, so "Smith J. A study. Part 2" gives authors "Smith J" and
        ' title "A study. Part 2". With no ". " the authors come back empty, which every caller
        ' except the report parser treats as a rejected line.
        Dim idx As Integer = s.IndexOf(". ")
        If idx < 0 Then
            authors = ""
            title = s.Trim()
        Else
            authors = s.Substring(0, idx).Trim()
            title = s.Substring(idx + 2).Trim()
        End If
    End Sub

    ' 把作者串按中英文逗号拆开，逐个输出为多行
    Private Function FormatAuthorsBlock(ByVal authors As String, ByVal prefix As String) As String
        Dim sbr As New StringBuilder()
        ' Full-width commas are turned into ASCII ones first, so "Wang，Li" yields two lines. Empty
        ' pieces from doubled or trailing commas are skipped, and an empty author string yields an
        ' empty block.
        Dim arr() As String = authors.Replace("，", ",").Split(","c)
        For Each p As String In arr
            Dim a As String = p.Trim()
            If a.Length > 0 Then
                sbr.Append(prefix).AppendLine(FormatAuthor(a))
            End If
        Next
        Return sbr.ToString()
    End Function

    ' 将英文作者改为 "姓, 名"（末尾的单字母缩写视为名）
    ' 中文作者按原样保留
    ' et al. / 等：中文时输出“等”，否则输出“et al.”
    Private Function FormatAuthor(ByVal a As String) As String
        ' Every entry from FormatAuthorsBlock comes here one name at a time. A name is checked for
        ' an et al. marker first, then for Chinese, and only the remaining Western names are
        ' reordered.
        a = a.Trim()
        If a.Length = 0 Then Return ""

        ' 处理 et al. / 等 的替换
        If IsEtAl(a) Then
            ' The marker's own script decides the output: a bare "等" stays "等", and any Latin
            ' spelling becomes "et al.".
            If ContainsChinese(a) Then Return "等" Else Return "et al."
        End If

        ' 中文作者按原样保留
        If ContainsChinese(a) Then Return a

        ' 英文作者，分隔成多个部分
        Dim parts() As String = a.Split(" "c)
        ' 清理空部分
        Dim list As New List(Of String)
        For Each p As String In parts
            Dim t As String = p.Trim()
            If t.Length > 0 Then list.Add(t)
        Next
        ' Reached only if splitting on spaces leaves nothing, which the trimmed non-empty input
        ' above prevents in practice.
        If list.Count = 0 Then Return a
        Dim count = list.Count
        Dim sur_ind As Integer
        Dim sur_name As String
        Dim give_name As String

        ' 处理最后一个部分的名字缩写
        Dim last_part = list(count - 1).Replace(".", "")
        ' Trailing initials are counted backwards, and the first word that is not a single letter
        ' once dots are removed ends the surname. Example: for "Smith J A" the parts are Smith, J,
        ' A, sur_ind falls from 2 to 0, and the result is "Smith, J A".
        If last_part.Length = 1 Then ' 表示是缩写
            sur_ind = count - 1
            For i = count - 1 To 0 Step -1
                ' Dots are removed only for this length test; the output keeps the original forms,
                ' so "Smith J." returns "Smith, J.".
                If list(i).Replace(".", "").Length = 1 Then
                    sur_ind = sur_ind - 1
                Else
                    Exit For
                End If
            Next
        Else
            ' When the last word is not an initial, only the first word is the surname: "Smith
            ' John" gives "Smith, John".
            sur_ind = 0
        End If

        ' 读取姓
        sur_name = ""
        For i = 0 To sur_ind
            If sur_name.Length > 0 Then sur_name = sur_name & " "
            sur_name = sur_name & list(i)
        Next

        ' 读取名
        give_name = ""
        For i = sur_ind + 1 To count - 1
            If give_name.Length > 0 Then give_name = give_name & " "
            give_name = give_name & list(i)
        Next

        ' A one-word name is returned without a comma.
        If give_name.Length > 0 Then
            Return sur_name & ", " & give_name
        End If
        Return sur_name
    End Function

    ' 从"地点: 出版社, 年: 起止页"这样的结尾解析
    Private Sub ParsePubInfo(ByVal tail As String,
                             ByRef place As String, ByRef publisher As String,
                             ByRef year As String, ByRef sp As String, ByRef ep As String)
        ' All outputs are reset first, so the callers' variables never keep stale values. The text
        ' is then read from its end: trailing punctuation, then pages, then year, and finally
        ' place and publisher.
        place = "" : publisher = "" : year = "" : sp = "" : ep = ""
        tail = tail.Trim()

        ' 尾部摘掉末尾的句号/逗号
        While tail.Length > 0
            Select Case tail(tail.Length - 1)
                Case "."c, "，"c, ","c, "。"c
                    tail = tail.Substring(0, tail.Length - 1).Trim()
                Case Else
                    Exit While
            End Select
        End While
        If tail.Length = 0 Then Return

        ' 先尝试取页码段： ": 572-579"
        Dim pat_page As String = "[:：]\s*(\d+)\s*[-–—]\s*(\d+(?:\+\d+)?)\s*$"
        ' A page range must follow a colon at the very end. The end page may carry a "+n" part, so
        ' ": 12-15+20" gives 12 and "15+20". The matched text is cut off, so the year check below
        ' sees the end of what remains.
        Dim m As Match = Regex.Match(tail, pat_page, RegexOptions.IgnoreCase)
        If m.Success Then
            sp = m.Groups(1).Value
            ep = m.Groups(2).Value
            tail = tail.Substring(0, tail.Length - m.Value.Length).Trim()
        Else
            ' A single page after a colon is taken as the start page only.
            Dim pat_page2 As String = "[:：]\s*(\d+)\s*$"
            Dim m2 As Match = Regex.Match(tail, pat_page2, RegexOptions.IgnoreCase)
            If m2.Success Then
                sp = m2.Groups(1).Value
                tail = tail.Substring(0, tail.Length - m2.Value.Length).Trim()
            End If
        End If

        ' 尾部摘掉末尾的句号/逗号
        While tail.Length > 0
            Select Case tail(tail.Length - 1)
                Case "."c, "，"c, ","c
                    tail = tail.Substring(0, tail.Length - 1).Trim()
                Case Else
                    Exit While
            End Select
        End While

        ' 取末尾年份(形如 2023)
        Dim pat_year As String = "(19|20)\d{2}\s*$"
        ' Because tail is trimmed, a match at the end means its last four characters are the year.
        ' Example: "Beijing: Pub, 2010" gives year 2010 and, after the comma is stripped, leaves
        ' "Beijing: Pub".
        Dim m3 As Match = Regex.Match(tail, pat_year, RegexOptions.IgnoreCase)
        If m3.Success Then
            year = tail.Substring(tail.Length - 4)
            tail = tail.Substring(0, tail.Length - 4).Trim()
            ' 摘掉年份前的逗号
            While tail.Length > 0
                Select Case tail(tail.Length - 1)
                    Case ","c, "，"c, "."c
                        tail = tail.Substring(0, tail.Length - 1).Trim()
                    Case Else
                        Exit While
                End Select
            End While
        Else
            ' 年份不在末尾，尝试在任意位置抓 4 位年份
            Dim m4 As Match = Regex.Match(tail, "(19|20)\d{2}", RegexOptions.IgnoreCase)
            ' Fallback: the first 19xx or 20xx anywhere in the text is used. Replace removes every
            ' occurrence of that text from the tail, so "Pub 2010 edition" leaves "Pub  edition".
            If m4.Success Then
                year = m4.Value
                tail = tail.Replace(year, "").Trim()
                While tail.Length > 0
                    Select Case tail(tail.Length - 1)
                        Case ","c, "，"c, "."c
                            tail = tail.Substring(0, tail.Length - 1).Trim()
                        Case Else
                            Exit While
                    End Select
                End While
            End If
        End If

        ' 剩余部分：地点: 出版社  /  纯出版社
        If tail.Length > 0 Then
            ' The ASCII colon is searched first, then the full-width one. Text before the colon is
            ' the place and text after it the publisher; without a colon, all of it is the
            ' publisher.
            Dim iColon As Integer = tail.IndexOf(":"c)
            If iColon < 0 Then iColon = tail.IndexOf("："c)
            If iColon >= 0 Then
                place = tail.Substring(0, iColon).Trim()
                publisher = tail.Substring(iColon + 1).Trim()
            Else
                publisher = tail.Trim()
            End If
        End If
    End Sub


    ' ============================================================
    '   语言检测（RIS 的 LA 字段）：
    '   zh-CN：中文文献
    '   en:    英文文献
    ' ============================================================

    Private Function IsEtAl(ByVal a As String) As Boolean
        ' Dots are removed and the text is lowercased, so "et al.", "Et Al" and "etal" all match,
        ' as does a bare "等".
        Dim t As String = a.Replace(".", "").Trim().ToLowerInvariant()
        Return (t = "et al" OrElse t = "etal" OrElse t = "等")
    End Function

    Private Function DetectLanguage(ByVal sample As String) As String
        ' One CJK ideograph anywhere in the sample is enough to make the record zh-CN.
        If ContainsChinese(sample) Then Return "zh-CN"
        Return "en"
    End Function

    Private Function ContainsChinese(ByVal s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        ' The class covers the ideographs from U+4E00 to U+9FA5, so full-width punctuation on its
        ' own does not count as Chinese.
        Return Regex.IsMatch(s, "[一-龥]")
    End Function

    ' ============================================================
    '   写 UTF-8 BOM 文件 （以便被 Zotero 正确识别）
    ' ============================================================
    Private Sub WriteUTF8Text(ByVal filePath As String, ByVal content As String)
        ' UTF8Encoding(True) writes the byte order mark. File.WriteAllText creates the file or
        ' overwrites an existing one in a single call.
        File.WriteAllText(filePath, content, New UTF8Encoding(True))
    End Sub


End Module
