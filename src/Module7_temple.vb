' Builds or refreshes a set of named paragraph styles in the active Word document, each with fixed
' Chinese and Latin fonts, alignment, spacing and, for some, tab stops. 创建全部样式过程 is the entry
' point: it runs the style routines in a fixed order inside one Try, so the first exception stops
' the rest and is reported in a single warning. Each style routine follows the same steps: get or
' create the style by name, call SetNoBase, set fonts and paragraph format, enable automatic
' update and the quick style gallery, then usually call SetNextTo with 正文更新. Heading numbering
' uses one shared multi-level list template named 标题多级列表, found or added on demand and set up one
' level at a time.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports System.Windows.Forms

Partial Friend Module Module7_temple

    Public Sub 创建全部样式过程()
        ' 正文更新 is built before the others because the later routines pass that name to SetNextTo.
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim doc As Document = app.ActiveDocument

            创建或更新正文更新(doc, app)

            创建或更新标题1(doc, app)
            创建或更新标题2(doc, app)
            创建或更新标题3(doc, app)
            创建或更新标题4(doc, app)
            创建或更新题目(doc, app)
            创建或更新书目(doc, app)
            创建或更新其他(doc, app)

            创建或更新正文(doc, app)
            创建或更新表名(doc, app)
            创建或更新表格(doc, app)
            创建或更新公式(doc, app)
            创建或更新图件(doc, app)
            创建或更新图名(doc, app)

            创建或更新Fig(doc, app)
            创建或更新Table(doc, app)

        Catch ex As Exception
            ' Because one Try spans all routines, a failure leaves the styles before it updated
            ' and those after it untouched.
            MessageBox.Show("创建样式失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Gives East Asian characters 黑体 and ASCII and other characters Times New Roman, so mixed
    ''' Chinese and Latin text in the style gets different faces at one point size.
    ''' </summary>
    Private Sub ApplyHeiFonts(style As Style, sizeInPoints As Single)
        style.Font.NameFarEast = "黑体"
        style.Font.NameAscii = "Times New Roman"
        style.Font.NameOther = "Times New Roman"
        style.Font.Size = sizeInPoints
    End Sub

    ''' <summary>
    ''' Same split as ApplyHeiFonts, but with 宋体 for East Asian characters.
    ''' </summary>
    Private Sub ApplySongFonts(style As Style, sizeInPoints As Single)
        style.Font.NameFarEast = "宋体"
        style.Font.NameAscii = "Times New Roman"
        style.Font.NameOther = "Times New Roman"
        style.Font.Size = sizeInPoints
    End Sub

    ''' <summary>
    ''' Treats one character as one em, so a width in characters times the font size gives points:
    ''' 2.6 characters at 12 pt is 31.2 pt. Character spacing and other font sizes in the paragraph
    ''' are not considered.
    ''' </summary>
    Private Function CharToPoints(charCount As Single, fontSize As Single) As Single
        Return charCount * fontSize
    End Function

    ''' <summary>
    ''' Returns the first list template named 标题多级列表, so heading levels share one numbering
    ''' sequence. Templates whose Name cannot be read are skipped. Otherwise an outline-numbered
    ''' template is added and named. If naming fails, the new template is still returned, but a
    ''' later lookup will not find it by name.
    ''' </summary>
    Private Function GetOrCreateHeadingListTemplate(doc As Document) As ListTemplate
        For Each lt As ListTemplate In doc.ListTemplates
            Try
                If lt.Name = "标题多级列表" Then Return lt
            Catch
            End Try
        Next

        Dim newLT As ListTemplate = doc.ListTemplates.Add(True, Type.Missing)
        Try
            newLT.Name = "标题多级列表"
        Catch
        End Try
        Return newLT
    End Function

    ''' <summary>
    ''' Builds a level format in which %n stands for the number at level n, joined by dots. Level 3
    ''' gives %1.%2.%3, shown for example as 2.1.4. A level below 1 gives an empty string.
    ''' </summary>
    Private Function GetHeadingNumberFormat(level As Integer) As String
        Dim parts As New List(Of String)()
        For i As Integer = 1 To level
            parts.Add("%" & i.ToString())
        Next
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Sets one level of the shared template to Arabic numbers starting at 1, followed by a tab,
    ''' with the number at the margin and the text at 0.75 cm. Any failure in this setup is
    ''' swallowed, leaving that level as Word had it.
    ''' </summary>
    Private Sub ConfigureHeadingLevel(app As Word.Application, lt As ListTemplate, level As Integer, styleName As String, fontSize As Single)
        Try
            Dim ll As ListLevel = lt.ListLevels(level)

            ll.NumberStyle = WdListNumberStyle.wdListNumberStyleArabic
            ll.NumberFormat = GetHeadingNumberFormat(level)
            ll.StartAt = 1

            ll.TrailingCharacter = WdTrailingCharacter.wdTrailingTab
            ll.Alignment = WdListLevelAlignment.wdListLevelAlignLeft
            ll.NumberPosition = app.CentimetersToPoints(0)
            ll.TextPosition = app.CentimetersToPoints(0.75F)
            ' Restarts this level's count after each new paragraph at the level above. Level 1
            ' gets 0, so it never restarts. Level 2 restarts after each level-1 heading.
            ll.ResetOnHigher = level - 1

            ll.Font.Name = "Times New Roman"
            ll.Font.Size = fontSize

            Try
                ' Linking can fail on its own, so it is tried separately; the numbering settings
                ' above are kept even if it does.
                ll.LinkedStyle = styleName
            Catch
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Takes the number's font size from the style as it stands now, so the style's font must be
    ''' set before this call for the number to match the heading text. A failure to link is reported
    ''' with the style name rather than swallowed.
    ''' </summary>
    Private Sub LinkHeading(doc As Document, app As Word.Application, style As Style, level As Integer)
        Dim lt As ListTemplate = GetOrCreateHeadingListTemplate(doc)
        ConfigureHeadingLevel(app, lt, level, style.NameLocal, style.Font.Size)

        Try
            style.LinkToListTemplate(lt, level)
        Catch ex As Exception
            MessageBox.Show(style.NameLocal & "链接多级编号失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Title style: 18 pt bold 黑体, centered, single line spacing. Lower Priority values sort
    ''' earlier in Word's recommended style list, and 11 places it after the styles given smaller
    ''' numbers.
    ''' </summary>
    Public Sub 创建或更新题目(doc As Document, app As Word.Application)
        Dim styleObj As Style = GetOrCreateStyle(doc, "题目")
        SetNoBase(doc, styleObj)

        ApplyHeiFonts(styleObj, 18)
        styleObj.Font.Bold = True
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphCenter
            .LineSpacingRule = WdLineSpacing.wdLineSpaceSingle
            .WidowControl = True
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True
        styleObj.Priority = 11


        SetNextTo(doc, styleObj, "正文更新")
    End Sub

    Public Sub 创建或更新书目(doc As Document, app As Word.Application)
        Dim styleObj As Style = GetOrCreateStyle(doc, "书目")
        SetNoBase(doc, styleObj)

        ApplySongFonts(styleObj, 12)
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphJustify
            .LineSpacingRule = WdLineSpacing.wdLineSpaceExactly
            .LineSpacing = 20
            .CharacterUnitLeftIndent = 0
            ' Negative first-line indent of 6.24 characters with left indent 0 makes the first
            ' line start left of the wrapped lines, which are spaced exactly 20 pt apart.
            .CharacterUnitFirstLineIndent = -6.24
            .WidowControl = True

            ' Clearing first means the style ends up with only the stops added below, whatever it
            ' held before.
            .TabStops.ClearAll()

            .TabStops.Add(
            Position:=CharToPoints(2.6, 12),
            Alignment:=WdTabAlignment.wdAlignTabLeft,
            Leader:=WdTabLeader.wdTabLeaderSpaces
            )
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True
        styleObj.Priority = 6


        SetNextTo(doc, styleObj, "正文更新")
    End Sub

    Public Sub 创建或更新其他(doc As Document, app As Word.Application)
        Dim styleObj As Style = GetOrCreateStyle(doc, "其他")
        SetNoBase(doc, styleObj)

        ApplySongFonts(styleObj, 12)
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphLeft
            .LineSpacingRule = WdLineSpacing.wdLineSpace1pt5
            .WidowControl = True
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True
        styleObj.Priority = 2

        SetNextTo(doc, styleObj, "正文更新")
    End Sub

    ''' <summary>
    ''' 正文更新
    ''' </summary>
    Public Sub 创建或更新正文更新(doc As Document, app As Word.Application)
        ' Body text: 12 pt 宋体, 1.5 line spacing, first line indented by two characters. Unlike the
        ' other routines, it names no following style.
        Dim styleObj As Style = GetOrCreateStyle(doc, "正文更新")
        SetNoBase(doc, styleObj)

        ApplySongFonts(styleObj, 12)
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphLeft
            .LineSpacingRule = WdLineSpacing.wdLineSpace1pt5
            .WidowControl = True
            .CharacterUnitLeftIndent = 0
            .CharacterUnitFirstLineIndent = 2
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True
    End Sub

    Public Sub 创建或更新表名(doc As Document, app As Word.Application)
        Dim styleObj As Style = GetOrCreateStyle(doc, "表名")
        SetNoBase(doc, styleObj)

        ApplySongFonts(styleObj, 12)
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphCenter
            .LineSpacingRule = WdLineSpacing.wdLineSpace1pt5
            .WidowControl = True
            .KeepWithNext = True
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True

        SetNextTo(doc, styleObj, "正文更新")
    End Sub

    Public Sub 创建或更新表格(doc As Document, app As Word.Application)
        Try
            ' Document-wide setting changed before the style is built; a failure here is ignored
            ' so the style is still created.
            doc.SnapToGrid = False
        Catch
        End Try
        Dim styleObj As Style = GetOrCreateStyle(doc, "表格")
        SetNoBase(doc, styleObj)

        ApplySongFonts(styleObj, 12)
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphCenter
            .LineSpacingRule = WdLineSpacing.wdLineSpaceSingle
            .SpaceBefore = 2.4F
            .SpaceAfter = 2.4F
            .WidowControl = True
            .KeepTogether = True
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True

        SetNextTo(doc, styleObj, "正文更新")
    End Sub

    Public Sub 创建或更新公式(doc As Document, app As Word.Application)
        Dim styleObj As Style = GetOrCreateStyle(doc, "公式")
        SetNoBase(doc, styleObj)

        ApplySongFonts(styleObj, 12)
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphRight
            .LineSpacingRule = WdLineSpacing.wdLineSpaceMultiple
            ' LinesToPoints counts 12 pt per line, so 1.15 lines gives about 13.8 pt of multiple
            ' spacing.
            .LineSpacing = app.LinesToPoints(1.15)
            .WidowControl = True
            Try
                ' WordWrap may be rejected, so it is tried alone; the tab stops below are set
                ' either way.
                .WordWrap = True
            Catch
            End Try
            .TabStops.ClearAll()

            ' Center stop at 17.72 × 12 = 212.64 pt, then right stop at 37.79 × 12 = 453.48 pt.
            .TabStops.Add(
            Position:=CharToPoints(17.72, 12),
            Alignment:=WdTabAlignment.wdAlignTabCenter,
            Leader:=WdTabLeader.wdTabLeaderSpaces
            )
            .TabStops.Add(
            Position:=CharToPoints(37.79, 12),
            Alignment:=WdTabAlignment.wdAlignTabRight,
            Leader:=WdTabLeader.wdTabLeaderSpaces
            )
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True

        SetNextTo(doc, styleObj, "正文更新")
    End Sub

    Public Sub 创建或更新图件(doc As Document, app As Word.Application)
        Dim styleObj As Style = GetOrCreateStyle(doc, "图件")
        SetNoBase(doc, styleObj)

        ' 9 pt single-spaced paragraph kept with the next one, so it stays on the same page as the
        ' paragraph after it.
        ApplySongFonts(styleObj, 9)
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphCenter
            .LineSpacingRule = WdLineSpacing.wdLineSpaceSingle
            .WidowControl = True
            .KeepWithNext = True
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True
        styleObj.Priority = 3

        SetNextTo(doc, styleObj, "正文更新")
    End Sub

    Public Sub 创建或更新图名(doc As Document, app As Word.Application)
        Dim styleObj As Style = GetOrCreateStyle(doc, "图名")
        SetNoBase(doc, styleObj)

        ApplySongFonts(styleObj, 12)
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphCenter
            .LineSpacingRule = WdLineSpacing.wdLineSpace1pt5
            .WidowControl = True
            .KeepWithNext = True
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True
        styleObj.Priority = 3

        SetNextTo(doc, styleObj, "正文更新")
    End Sub

    Public Sub 创建或更新Fig(doc As Document, app As Word.Application)
        Dim styleObj As Style = GetOrCreateStyle(doc, "Fig")
        SetNoBase(doc, styleObj)

        ApplySongFonts(styleObj, 12)
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphCenter
            .LineSpacingRule = WdLineSpacing.wdLineSpace1pt5
            ' Space after is one line, given in line units rather than points.
            .LineUnitAfter = 1
            .WidowControl = True
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True
        styleObj.Priority = 10

        SetNextTo(doc, styleObj, "正文更新")
    End Sub

    Public Sub 创建或更新Table(doc As Document, app As Word.Application)
        Dim styleObj As Style = GetOrCreateStyle(doc, "Table")
        SetNoBase(doc, styleObj)

        ApplySongFonts(styleObj, 12)
        With styleObj.ParagraphFormat
            .Alignment = WdParagraphAlignment.wdAlignParagraphCenter
            .LineSpacingRule = WdLineSpacing.wdLineSpace1pt5
            .WidowControl = True
            .KeepWithNext = True
        End With

        styleObj.AutomaticallyUpdate = True
        styleObj.QuickStyle = True
        styleObj.Priority = 10

        SetNextTo(doc, styleObj, "正文更新")
    End Sub

    ''' <summary>
    ''' Sets every style's priority to 99 first, skipping styles that refuse the change, then
    ''' assigns priorities 1 to 14 through 设置样式优先级. The outer Catch discards any other error without
    ''' a message.
    ''' </summary>
    Private Sub 调整样式库顺序(doc As Document)
        Try
            For Each s As Style In doc.Styles
                Try
                    s.Priority = 99
                Catch
                End Try
            Next

            设置样式优先级(doc, "", 1)
            设置样式优先级(doc, "", 2)
            设置样式优先级(doc, "", 3)
            设置样式优先级(doc, "", 4)
            设置样式优先级(doc, "", 5)
            设置样式优先级(doc, "", 6)
            设置样式优先级(doc, "", 7)
            设置样式优先级(doc, "", 8)
            设置样式优先级(doc, "", 9)
            设置样式优先级(doc, "", 10)
            设置样式优先级(doc, "", 11)
            设置样式优先级(doc, "", 12)
            设置样式优先级(doc, "", 13)
            设置样式优先级(doc, "", 14)
        Catch ex As Exception
        End Try
    End Sub

End Module
