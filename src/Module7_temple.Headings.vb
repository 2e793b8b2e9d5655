Partial Friend Module Module7_temple

    ''' <summary>
    ''' 标题 1 到 标题 4：黑体加粗、左对齐、单倍行距，大纲级别 1-4，链接到标题多级列表。
    ''' </summary>
    Public Sub 创建或更新标题1(doc As Word.Document, app As Word.Application)
        创建或更新标题(doc, app, 1, 16)
    End Sub

    Public Sub 创建或更新标题2(doc As Word.Document, app As Word.Application)
        创建或更新标题(doc, app, 2, 15)
    End Sub

    Public Sub 创建或更新标题3(doc As Word.Document, app As Word.Application)
        创建或更新标题(doc, app, 3, 14)
    End Sub

    Public Sub 创建或更新标题4(doc As Word.Document, app As Word.Application)
        创建或更新标题(doc, app, 4, 12)
    End Sub

    ''' <summary>
    ''' Shared body of the four wrappers above, which pass 16, 15, 14 and 12 pt for levels 1 to 4.
    ''' </summary>
    Private Sub 创建或更新标题(doc As Word.Document, app As Word.Application, level As Integer, sizeInPoints As Single)
        ' Level 2 gives the name “标题 2”; when the document lacks that style, it is created as a
        ' paragraph style.
        Dim styleObj As Word.Style = GetOrCreateStyle(doc, "标题 " & level)
        ' With no base style, the settings below are not combined with inherited ones; a failure
        ' to clear it is ignored.
        SetNoBase(doc, styleObj)

        ApplyHeiFonts(styleObj, sizeInPoints)
        styleObj.Font.Bold = True
        With styleObj.ParagraphFormat
            .Alignment = Word.WdParagraphAlignment.wdAlignParagraphLeft
            .LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle
            .WidowControl = True
            .KeepWithNext = True
            ' Word's wdOutlineLevel1 to wdOutlineLevel4 have the values 1 to 4, so the cast maps
            ' heading level n to outline level n.
            .OutlineLevel = CType(level, Word.WdOutlineLevel)
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True
        ' Levels 1 to 4 get priorities 12 to 15, which orders the headings one after another in
        ' the style lists.
        styleObj.Priority = 11 + level

        ' If the document has no “正文更新” style, SetNextTo swallows the error and the next-paragraph
        ' style stays as it was.
        SetNextTo(doc, styleObj, "正文更新")
        LinkHeading(doc, app, styleObj, level)
    End Sub

    ''' <summary>
    ''' 正文：宋体小四，首行缩进 2 字符，1.5 倍行距。
    ''' </summary>
    Public Sub 创建或更新正文(doc As Word.Document, app As Word.Application)
        Dim styleObj As Word.Style = GetOrCreateStyle(doc, "正文")
        ' 12 pt is the 小四 size.
        ApplySongFonts(styleObj, 12)
        With styleObj.ParagraphFormat
            .Alignment = Word.WdParagraphAlignment.wdAlignParagraphJustify
            .LineSpacingRule = Word.WdLineSpacing.wdLineSpace1pt5
            .WidowControl = True
            .CharacterUnitFirstLineIndent = 2
        End With
        styleObj.QuickStyle = True
    End Sub

    ''' <summary>
    ''' 取得文档中的样式，没有则新建段落样式。
    ''' </summary>
    Private Function GetOrCreateStyle(doc As Word.Document, styleName As String) As Word.Style
        ' Any failure of the lookup, not just a missing name, leads to Add; an error thrown by Add
        ' itself is not caught.
        Try
            Return doc.Styles(styleName)
        Catch
            Return doc.Styles.Add(styleName, Word.WdStyleType.wdStyleTypeParagraph)
        End Try
    End Function

    Private Sub SetNoBase(doc As Word.Document, styleObj As Word.Style)
        Try
            ' An empty name means no base style; any error from setting it is ignored.
            styleObj.BaseStyle = ""
        Catch
        End Try
    End Sub

    Private Sub SetNextTo(doc As Word.Document, styleObj As Word.Style, nextName As String)
        Try
            styleObj.NextParagraphStyle = doc.Styles(nextName)
        Catch
        End Try
    End Sub

    Private Sub 设置样式优先级(doc As Word.Document, styleName As String, priority As Integer)
        Try
            doc.Styles(styleName).Priority = priority
        Catch
        End Try
    End Sub

End Module
