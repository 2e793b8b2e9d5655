' Inserts caption text around the first paragraph of the selection, strips the space after a given
' word, and formats a selected table as a three-line table. All caption buttons go through
' InsertCaptionInternal. The buttons differ only in prefix, suffix and sequence text, whether that
' text goes before or after the paragraph's first character, an optional space and centering. The
' routines ending in 2 repeat the first five with the sequence text placed after the first
' character.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Module Module3_tizhu
    ''' <summary>
    ''' Within the selection's first paragraph every occurrence of str followed by a space loses
    ''' that space, case-insensitively; wdFindStop keeps the search inside the paragraph, so str
    ''' "Fig" turns "Fig 1" into "Fig1".
    ''' </summary>
    Public Sub ReplaceText(ByVal str As String)
        Dim app As Application = Globals.ThisAddIn.Application
        If app.Selection.Paragraphs.Count = 0 Then Exit Sub
        Dim rng As Range = app.Selection.Paragraphs(1).Range

        With rng.Find
            .Text = str & " "
            .Replacement.Text = str
            .Forward = True
            .Wrap = WdFindWrap.wdFindStop
            .Format = False
            .MatchCase = False
            .MatchWholeWord = False
            .Execute(Replace:=WdReplace.wdReplaceAll)
        End With
    End Sub

    ''' <summary>
    ''' 在第一段避免插入的标题侵入表格中
    ''' </summary>
    ''' <param name="strPre">标题前内容</param>
    ''' <param name="strSuf">标题后内容</param>
    ''' <param name="bBefore">是否为前置</param>
    ''' <param name="strSeq">编号</param>
    ''' <param name="bSpace">是否带空格</param>
    ''' <param name="bAlign">是否居中对齐</param>
    Private Sub InsertCaptionInternal(ByVal strPre As String, ByVal strSuf As String, ByVal bBefore As Boolean, ByVal strSeq As String, ByVal bSpace As Boolean, ByVal bAlign As Boolean)
        Dim app As Application = Globals.ThisAddIn.Application
        If app.Selection.Paragraphs.Count = 0 Then Exit Sub
        Dim r As Range, rPre As Range, rSuf As Range, rSeq As Range

        r = app.Selection.Paragraphs(1).Range
        ' rSeq holds the paragraph's original first character, captured before the prefix goes in,
        ' so sequence text and the space are placed relative to the original text rather than the
        ' prefix.
        rSeq = r.Characters(1)
        r.InsertBefore(strPre)
        rPre = r.Characters(1)
        ' The suffix goes before the paragraph mark, so it stays in the caption paragraph.
        r.Characters(r.Characters.Count).InsertBefore(strSuf)
        rSuf = r.Characters(r.Characters.Count)

        ' bBefore places strSeq before that original first character, otherwise after it. Only the
        ' 公式 variants pass a non-empty strSeq; the others insert nothing here. The Fig space goes
        ' before that character, between the prefix and the paragraph's text.
        If bBefore = True Then
            rSeq.InsertBefore(strSeq)
            '输入法无法直接输入不间断空格（需要用Ctrl+Shift+Space输入），因此需要先输入一个普通空格，再替换为不间断空格
            If bSpace = True Then rSeq.InsertBefore(" ")
        Else
            ' With 公式2 on paragraph "1¶" the prefix gives "(1¶", the suffix "(1公式¶", and ")" after
            ' the first character "(1)公式¶"; 公式 instead yields "()1公式¶".
            rSeq.InsertAfter(strSeq)
            If bSpace = True Then rSeq.InsertBefore(" ")
        End If

        ' Only 表名, 图名, 公式 and their 2 variants pass bAlign True; the Table and Fig routines leave
        ' alignment as it was.
        If bAlign Then r.ParagraphFormat.Alignment = WdParagraphAlignment.wdAlignParagraphCenter
    End Sub

    Public Sub 表名()
        ' For paragraph "1¶" this produces "表1表名¶", centered.
        InsertCaptionInternal("表", "表名", True, "", False, True)
    End Sub

    Public Sub Table()
        InsertCaptionInternal("Table", "Table", True, "", False, False)
    End Sub

    Public Sub 图名()
        InsertCaptionInternal("图", "图名", True, "", False, True)
    End Sub

    Public Sub Fig()
        ' For paragraph "1¶" this gives "Fig 1Fig¶"; Fig2_Name yields the same text because its
        ' sequence text is empty.
        InsertCaptionInternal("Fig", "Fig", True, "", True, False)
    End Sub

    Public Sub 公式()
        InsertCaptionInternal("(", "公式", True, ")", False, True)
    End Sub
    ' 表下
    Public Sub 表名2()
        InsertCaptionInternal("表", "表名", False, "", False, True)
    End Sub
    Public Sub Table2()
        InsertCaptionInternal("Table", "Table", False, "", False, False)
    End Sub
    Public Sub 图名2()
        InsertCaptionInternal("图", "图名", False, "", False, True)
    End Sub
    Public Sub Fig2_Name()
        InsertCaptionInternal("Fig", "Fig", False, "", True, False)
    End Sub
    Public Sub 公式2()
        InsertCaptionInternal("(", "公式", False, ")", False, True)
    End Sub
    Sub 三线表()
        Dim app As Application = Globals.ThisAddIn.Application
        ' The check runs outside the Try, and only the first table the selection touches is
        ' formatted.
        If app.Selection.Tables.Count = 0 Then
            MsgBox("请先选中一个表格！", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Dim tbl As Table = app.Selection.Tables(1)
        ' Clearing every border first means only the lines set below remain: top and bottom rules
        ' at 1.5 pt and a 0.75 pt line under row 1.
        Try
            ' 1. 清除所有边框
            tbl.Borders.Enable = False
            ' 2. 设置顶部粗边框
            With tbl.Borders(WdBorderType.wdBorderTop)
                .LineStyle = WdLineStyle.wdLineStyleSingle
                .LineWidth = WdLineWidth.wdLineWidth150pt
            End With
            ' 3. 设置底部粗边框
            With tbl.Borders(WdBorderType.wdBorderBottom)
                .LineStyle = WdLineStyle.wdLineStyleSingle
                .LineWidth = WdLineWidth.wdLineWidth150pt
            End With
            ' 4. 设置表头下方细线（可选）
            If tbl.Rows.Count > 1 Then
                ' A single-row table has no header-to-body split, so this middle rule is added
                ' only from two rows up.
                With tbl.Rows(1).Borders(WdBorderType.wdBorderBottom)
                    .LineStyle = WdLineStyle.wdLineStyleSingle
                    .LineWidth = WdLineWidth.wdLineWidth075pt
                End With
            End If
        Catch
        End Try
    End Sub
End Module
