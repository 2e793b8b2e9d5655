' Stand-in for Word's object model: the Application, the document's story (a sequence of characters
' with fields, inline shapes, bookmarks, tables and revisions) and its live ranges.
Imports System.Text
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    Friend Class ParaData
        Public Style As String = "正文"
        Public Format As New Dictionary(Of String, Object)
        Public Function Clone() As ParaData
            Return New ParaData With {.Style = Style, .Format = New Dictionary(Of String, Object)(Format)}
        End Function
    End Class

    Friend Class CharItem
        Public Ch As Char
        Public Font As Dictionary(Of String, Object)
        Public Rev As Integer
        Public Shape As InlineShape
        Public Para As ParaData

        Public Function Clone() As CharItem
            Dim c As New CharItem With {.Ch = Ch, .Rev = Rev}
            If Font IsNot Nothing Then c.Font = New Dictionary(Of String, Object)(Font)
            If Para IsNot Nothing Then c.Para = Para.Clone()
            If Shape IsNot Nothing Then c.Shape = Shape.Clone(c)
            Return c
        End Function
    End Class

    Friend Structure FieldSpan
        Public Begin As Integer
        Public Sep As Integer
        Public [End] As Integer
    End Structure

    Public Class Application
        Private ReadOnly _documents As New List(Of Document)
        Public Property ScreenUpdating As Boolean = True
        Public ReadOnly Property Options As New Options()

        Public ReadOnly Property ActiveDocument As Document
            Get
                If _documents.Count = 0 Then Throw New System.Runtime.InteropServices.COMException("由于没有打开的文档，所以该命令无效。")
                ' The most recently opened document is the active one here; in Word it is the
                ' document in the active window.
                Return _documents(_documents.Count - 1)
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return ActiveDocument.Selection
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return ActiveDocument.ActiveWindow
            End Get
        End Property

        Public Function CentimetersToPoints(Centimeters As Single) As Single
            Return Centimeters * 72.0F / 2.54F
        End Function

        Public Function LinesToPoints(Lines As Single) As Single
            Return Lines * 12.0F
        End Function

        ''' <summary>Opens a document file (the format DocumentFile reads) and makes it the active one.</summary>
        Public Function Open(FileName As String) As Document
            Dim d As Document = DocumentFile.Load(FileName)
            d.App = Me
            _documents.Add(d)
            Return d
        End Function

        Friend Sub Remove(d As Document)
            _documents.Remove(d)
        End Sub
    End Class

    Public Class Document
        Friend Const FieldBegin As Char = ChrW(19)
        Friend Const FieldSep As Char = ChrW(20)
        Friend Const FieldEnd As Char = ChrW(21)
        Friend Const ShapeChar As Char = ChrW(1)
        Friend Shared ClipboardItems As New List(Of CharItem)

        Friend App As Application
        Friend ReadOnly Chars As New List(Of CharItem)
        Private ReadOnly _live As New List(Of WeakReference(Of Range))
        Friend ReadOnly BookmarkList As New List(Of Bookmark)
        Friend ReadOnly TableList As New List(Of Table)
        Friend ReadOnly Proofing As New FormatHolder()
        Friend _selection As Selection

        Public Property Name As String = "文档1.docx"
        Public Property Path As String = ""
        Public ReadOnly Property Styles As New Styles()
        Public ReadOnly Property ListTemplates As New ListTemplates()
        Public ReadOnly Property Background As New Background()
        Public ReadOnly Property ActiveWindow As New Window()
        Public ReadOnly Property PageSetup As New PageSetup()

        ''' <summary>
        ''' A new document here holds only 正文 and 标题 1 to 标题 4, while a Word document starts with
        ''' many more built-in styles, such as 标题 5 to 标题 9.
        ''' </summary>
        Friend Sub New()
            Dim body As Style = Styles.GetOrAdd("正文")
            body.ParagraphFormat.OutlineLevel = WdOutlineLevel.wdOutlineLevelBodyText
            For i As Integer = 1 To 4
                Styles.GetOrAdd("标题 " & i).ParagraphFormat.OutlineLevel = CType(i, WdOutlineLevel)
            Next
        End Sub

        Friend ReadOnly Property Selection As Selection
            Get
                If _selection Is Nothing Then _selection = New Selection(Me)
                Return _selection
            End Get
        End Property

        Public Function Range(Optional Start As Object = Nothing, Optional [End] As Object = Nothing) As Range
            Dim s As Integer = If(Start Is Nothing, 0, CInt(Start))
            Dim e As Integer = If([End] Is Nothing, Chars.Count, CInt([End]))
            Return New Range(Me, s, e)
        End Function

        Public ReadOnly Property Content As Range
            Get
                Return New Range(Me, 0, Chars.Count)
            End Get
        End Property
        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return Content.Paragraphs
            End Get
        End Property
        Public ReadOnly Property Fields As Fields
            Get
                Return Content.Fields
            End Get
        End Property
        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return Content.InlineShapes
            End Get
        End Property
        Public ReadOnly Property Tables As Tables
            Get
                Return Content.Tables
            End Get
        End Property
        Public ReadOnly Property Bookmarks As New Bookmarks(Me)

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Chars.Where(Function(c) c.Shape IsNot Nothing AndAlso c.Shape.Floating).Select(Function(c) New Shape(c.Shape)).ToList())
            End Get
        End Property

        Public ReadOnly Property Revisions As Revisions
            Get
                Dim list As New List(Of Revision)
                Dim i As Integer = 0
                While i < Chars.Count
                    Dim kind As Integer = Chars(i).Rev
                    Dim j As Integer = i + 1
                    While j < Chars.Count AndAlso Chars(j).Rev = kind
                        j += 1
                    End While
                    If kind <> 0 Then list.Add(New Revision(CType(kind, WdRevisionType), New Range(Me, i, j)))
                    i = j
                End While
                Return New Revisions(list)
            End Get
        End Property

        Public Property ShowSpellingErrors As Boolean
            Get
                Return CBool(Proofing.GetV("ShowSpellingErrors", True))
            End Get
            Set(value As Boolean)
                Proofing.SetV("ShowSpellingErrors", value)
            End Set
        End Property
        Public Property ShowGrammaticalErrors As Boolean
            Get
                Return CBool(Proofing.GetV("ShowGrammaticalErrors", True))
            End Get
            Set(value As Boolean)
                Proofing.SetV("ShowGrammaticalErrors", value)
            End Set
        End Property
        Public Property SnapToGrid As Boolean
            Get
                Return CBool(Proofing.GetV("SnapToGrid", True))
            End Get
            Set(value As Boolean)
                Proofing.SetV("SnapToGrid", value)
            End Set
        End Property

        Public Sub CopyStylesFromTemplate(Template As String)
            Dim source As Document = DocumentFile.Load(Template)
            For Each s As Style In source.Styles.List
                Dim target As Style = Styles.GetOrAdd(s.NameLocal)
                For Each pair In {Tuple.Create(s.Font.Values, target.Font.Values), Tuple.Create(s.ParagraphFormat.Values, target.ParagraphFormat.Values), Tuple.Create(s.Settings.Values, target.Settings.Values)}
                    pair.Item2.Clear()
                    For Each kv In pair.Item1
                        pair.Item2(kv.Key) = kv.Value
                    Next
                Next
                ' As in Word, a style linked to a list template brings that list template along.
                Dim lt As ListTemplate = source.ListTemplates.List.FirstOrDefault(Function(x) x.Name = CStr(s.Settings.GetV("ListTemplate", Nothing)))
                If lt Is Nothing Then Continue For
                ListTemplates.List.RemoveAll(Function(x) x.Name = lt.Name)
                ListTemplates.List.Add(lt)
            Next
        End Sub

        ''' <summary>
        ''' Only the name, the visible text and the background colour reach the PDF writer, and
        ''' every other argument is ignored. Word instead lays out the whole document and honours
        ''' the range, bookmark and tagging options.
        ''' </summary>
        Public Sub ExportAsFixedFormat(OutputFileName As String, ExportFormat As WdExportFormat, Optional OpenAfterExport As Boolean = False,
                                       Optional OptimizeFor As WdExportOptimizeFor = 0, Optional Range As WdExportRange = 0,
                                       Optional From As Integer = 1, Optional [To] As Integer = 1, Optional Item As WdExportItem = 0,
                                       Optional IncludeDocProps As Boolean = False, Optional KeepIRM As Boolean = True,
                                       Optional CreateBookmarks As WdExportCreateBookmarks = 0, Optional DocStructureTags As Boolean = True,
                                       Optional BitmapMissingFonts As Boolean = True, Optional UseISO19005_1 As Boolean = False)
            Dim fill As FillFormat = Background.Fill
            Dim color As Integer = If(fill.Visible = MsoTriState.msoTrue, fill.ForeColor.RGB, -1)
            PdfWriter.Write(OutputFileName, Name, Content.Text, color)
        End Sub

        ''' <summary>
        ''' Writes through DocumentFile and takes only a file name; Word's SaveAs2 also takes
        ''' FileFormat and many other optional arguments.
        ''' </summary>
        Public Sub SaveAs2(FileName As String)
            DocumentFile.Save(Me, FileName)
        End Sub

        ''' <summary>
        ''' Removes the document without any save prompt; Word's Close also takes SaveChanges,
        ''' OriginalFormat and RouteDocument.
        ''' </summary>
        Public Sub Close()
            If App IsNot Nothing Then App.Remove(Me)
        End Sub

        ' ---------------------------------------------------------------- story internals

        Friend Sub Track(r As Range)
            If _live.Count > 2000 Then _live.RemoveAll(Function(w) Not w.TryGetTarget(Nothing))
            _live.Add(New WeakReference(Of Range)(r))
        End Sub

        Private Iterator Function LiveRanges() As IEnumerable(Of Range)
            For Each w In _live.ToList()
                Dim r As Range = Nothing
                If w.TryGetTarget(r) Then Yield r
            Next
        End Function

        Friend Function IsTextChar(i As Integer) As Boolean
            Dim c As Char = Chars(i).Ch
            Return c <> FieldBegin AndAlso c <> FieldSep AndAlso c <> FieldEnd AndAlso c <> vbCr
        End Function

        ''' <summary>The paragraph mark that ends the paragraph holding position i.</summary>
        Friend Function MarkOf(i As Integer) As CharItem
            For j As Integer = Math.Max(0, i) To Chars.Count - 1
                If Chars(j).Para IsNot Nothing Then Return Chars(j)
            Next
            Return Chars(Chars.Count - 1)
        End Function

        Friend Function ParaStart(markIndex As Integer) As Integer
            Dim j As Integer = markIndex - 1
            While j >= 0 AndAlso Chars(j).Para Is Nothing
                j -= 1
            End While
            Return j + 1
        End Function

        Friend Function MarksIn(s As Integer, e As Integer) As List(Of CharItem)
            Dim result As New List(Of CharItem)
            Dim i As Integer = s
            Do
                Dim m As CharItem = MarkOf(i)
                If result.Contains(m) Then Exit Do
                result.Add(m)
                i = Chars.IndexOf(m) + 1
            Loop While i < e AndAlso i < Chars.Count
            Return result
        End Function

        Friend Function EffectiveFont(i As Integer, key As String) As Object
            Dim c As CharItem = Chars(i)
            Dim v As Object = Nothing
            If c.Font IsNot Nothing AndAlso c.Font.TryGetValue(key, v) Then Return v
            Dim st As Style = Styles.Find(MarkOf(i).Para.Style)
            If st IsNot Nothing AndAlso st.Font.Values.TryGetValue(key, v) Then Return v
            Return Font.Defaults(key)
        End Function

        Friend Function FieldSpans() As List(Of FieldSpan)
            Dim result As New List(Of FieldSpan)
            Dim stack As New Stack(Of Integer())
            For i As Integer = 0 To Chars.Count - 1
                Select Case Chars(i).Ch
                    Case FieldBegin
                        stack.Push(New Integer() {i, -1})
                    Case FieldSep
                        If stack.Count > 0 Then stack.Peek()(1) = i
                    Case FieldEnd
                        If stack.Count > 0 Then
                            Dim b As Integer() = stack.Pop()
                            result.Add(New FieldSpan With {.Begin = b(0), .Sep = If(b(1) < 0, i, b(1)), .End = i})
                        End If
                End Select
            Next
            result.Sort(Function(a, b) a.Begin.CompareTo(b.Begin))
            Return result
        End Function

        ''' <summary>What Word shows of [s, e) with field codes hidden, and each shown character's position.</summary>
        Friend Function Visible(s As Integer, e As Integer, map As List(Of Integer)) As String
            Dim sb As New StringBuilder()
            Dim spans As List(Of FieldSpan) = FieldSpans()
            Dim i As Integer = Math.Max(0, s)
            e = Math.Min(e, Chars.Count)
            While i < e
                Dim c As Char = Chars(i).Ch
                If c = FieldBegin Then
                    Dim at As Integer = i
                    Dim sp = spans.FirstOrDefault(Function(x) x.Begin = at)
                    i = If(sp.Sep > at, sp.Sep + 1, at + 1)
                    Continue While
                End If
                If c <> FieldSep AndAlso c <> FieldEnd Then
                    sb.Append(c)
                    If map IsNot Nothing Then map.Add(i)
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function

        Friend Function NewItems(text As String, p As Integer) As List(Of CharItem)
            Dim src As CharItem = Nothing
            If p > 0 AndAlso p <= Chars.Count AndAlso Chars(p - 1).Para Is Nothing Then
                src = Chars(p - 1)
            ElseIf p < Chars.Count Then
                src = Chars(p)
            End If
            Dim items As New List(Of CharItem)
            For Each ch As Char In text
                Dim c As New CharItem With {.Ch = ch}
                If src IsNot Nothing AndAlso src.Font IsNot Nothing AndAlso src.Shape Is Nothing Then c.Font = New Dictionary(Of String, Object)(src.Font)
                If ch = vbCr Then c.Para = MarkOf(Math.Min(p, Chars.Count - 1)).Para.Clone()
                items.Add(c)
            Next
            Return items
        End Function

        ''' <summary>
        ''' Inserts at p, never after the final paragraph mark (as in Word). Positions after p move by the
        ''' count; a range starting at p starts after the new text (a collapsed one moves whole); a range
        ''' ending at p keeps its end; the target grows over it.
        ''' </summary>
        Friend Sub Insert(p As Integer, items As List(Of CharItem), target As Range)
            If items.Count = 0 Then Return
            Dim n As Integer = items.Count
            p = Math.Max(0, Math.Min(p, Chars.Count - 1))
            Chars.InsertRange(p, items)
            For Each r As Range In LiveRanges()
                If r Is target Then
                    r._end += n
                    Continue For
                End If
                Dim collapsed As Boolean = r._start = r._end
                If r._start >= p Then r._start += n
                If r._end > p OrElse (collapsed AndAlso r._end = p) Then r._end += n
            Next
        End Sub

        Friend Sub InsertText(p As Integer, text As String, target As Range)
            Insert(p, NewItems(text, p), target)
        End Sub

        ''' <summary>Deletes [s, e); the final paragraph mark stays.</summary>
        Friend Sub Delete(s As Integer, e As Integer)
            s = Math.Max(0, s)
            e = Math.Min(e, Chars.Count - 1)
            If e <= s Then Return
            Dim n As Integer = e - s
            Chars.RemoveRange(s, n)
            For Each r As Range In LiveRanges()
                r._start = If(r._start >= e, r._start - n, Math.Min(r._start, s))
                r._end = If(r._end >= e, r._end - n, Math.Min(r._end, s))
            Next
        End Sub

        Friend Sub Replace(s As Integer, e As Integer, text As String, target As Range)
            Dim items As List(Of CharItem) = NewItems(text, If(e > s, s + 1, s))
            Delete(s, e)
            Insert(s, items, target)
        End Sub
    End Class

    Public Class Range
        Friend ReadOnly Doc As Document
        Friend _start As Integer
        Friend _end As Integer

        Friend Sub New(doc As Document, s As Integer, e As Integer)
            Me.Doc = doc
            SetRange(s, e)
            doc.Track(Me)
        End Sub

        Friend Sub SetRange(s As Integer, e As Integer)
            Dim n As Integer = Doc.Chars.Count
            _start = Math.Max(0, Math.Min(s, n))
            _end = Math.Max(_start, Math.Min(e, n))
        End Sub

        Public Property Start As Integer
            Get
                Return _start
            End Get
            Set(value As Integer)
                SetRange(value, Math.Max(value, _end))
            End Set
        End Property

        Public Property [End] As Integer
            Get
                Return _end
            End Get
            Set(value As Integer)
                SetRange(Math.Min(_start, value), value)
            End Set
        End Property

        Public Property Text As String
            Get
                Return Doc.Visible(_start, _end, Nothing)
            End Get
            Set(value As String)
                Doc.Replace(_start, _end, If(value, ""), Me)
            End Set
        End Property

        Public Function Duplicate() As Range
            Return New Range(Doc, _start, _end)
        End Function

        Public Function InRange(Range As Range) As Boolean
            Return Range.Doc Is Doc AndAlso _start >= Range._start AndAlso _end <= Range._end
        End Function

        Public Sub InsertBefore(Text As String)
            Doc.InsertText(_start, If(Text, ""), Me)
        End Sub

        Public Sub InsertAfter(Text As String)
            Doc.InsertText(_end, If(Text, ""), Me)
        End Sub

        Public Function Delete() As Integer
            Dim e As Integer = If(_end = _start, _start + 1, _end)
            Dim before As Integer = Doc.Chars.Count
            Doc.Delete(_start, e)
            Return If(before > Doc.Chars.Count, 1, 0)
        End Function

        ''' <summary>
        ''' Unit is ignored, so every unit counts as a character, and Count is returned even when
        ''' the end is clamped at the story's end. Word moves by the given unit and returns how far
        ''' it actually moved.
        ''' </summary>
        Public Function MoveEnd(Optional Unit As WdUnits = WdUnits.wdCharacter, Optional Count As Integer = 1) As Integer
            Me.End = _end + Count
            Return Count
        End Function

        Public Sub Collapse(Optional Direction As WdCollapseDirection = WdCollapseDirection.wdCollapseStart)
            If Direction = WdCollapseDirection.wdCollapseStart Then _end = _start Else _start = _end
        End Sub

        Public Sub [Select]()
            Doc.Selection.SetRange(_start, _end)
        End Sub

        ''' <summary>
        ''' The copied characters go into a shared in-process list rather than onto the system
        ''' clipboard as in Word, so only Paste in this process sees them.
        ''' </summary>
        Public Sub Copy()
            Document.ClipboardItems = Doc.Chars.GetRange(_start, _end - _start).Select(Function(c) c.Clone()).ToList()
        End Sub

        Public Sub Paste()
            Dim s As Integer = _start
            Doc.Delete(_start, _end)
            SetRange(s, s)
            Doc.Insert(s, Document.ClipboardItems.Select(Function(c) c.Clone()).ToList(), Me)
        End Sub

        Public WriteOnly Property [Case] As WdCharacterCase
            Set(value As WdCharacterCase)
                ' Any value other than wdLowerCase upper-cases the text; Word's wdTitleWord,
                ' wdTitleSentence and wdToggleCase have no behaviour of their own here.
                For i As Integer = _start To _end - 1
                    Dim c As CharItem = Doc.Chars(i)
                    c.Ch = If(value = WdCharacterCase.wdLowerCase, Char.ToLowerInvariant(c.Ch), Char.ToUpperInvariant(c.Ch))
                Next
            End Set
        End Property

        ''' <summary>Applies a paragraph style to every paragraph of the range (direct paragraph format is reset).</summary>
        Public Property Style As Object
            Get
                Return Doc.Styles(Doc.MarkOf(_start).Para.Style)
            End Get
            Set(value As Object)
                Dim st As Style = Doc.Styles(value)
                For Each m As CharItem In Doc.MarksIn(_start, _end)
                    m.Para.Style = st.NameLocal
                    m.Para.Format.Clear()
                Next
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return New ParagraphFormat(Me)
            End Get
        End Property

        Private _find As Find
        Public ReadOnly Property Find As Find
            Get
                If _find Is Nothing Then _find = New Find(Me)
                Return _find
            End Get
        End Property

        Public ReadOnly Property Characters As Characters
            Get
                Return New Characters(Me)
            End Get
        End Property

        Public ReadOnly Property Words As Words
            Get
                Return New Words(Me)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(Me)
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Dim list As New List(Of InlineShape)
                For i As Integer = _start To _end - 1
                    Dim sh As InlineShape = Doc.Chars(i).Shape
                    If sh IsNot Nothing AndAlso Not sh.Floating Then list.Add(sh)
                Next
                Return New InlineShapes(list)
            End Get
        End Property

        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(Doc.TableList.Where(Function(t) t.Cells.Count > 0 AndAlso
                    Doc.Chars.IndexOf(t.Cells(0)) >= 0 AndAlso t.Range.Start < Math.Max(_end, _start + 1) AndAlso t.Range.End > _start).ToList())
            End Get
        End Property
    End Class

    Public Class Selection
        Inherits Range

        Friend Sub New(doc As Document)
            MyBase.New(doc, 0, 0)
        End Sub

        Public ReadOnly Property Type As WdSelectionType
            Get
                ' Only wdSelectionIP and wdSelectionNormal are reported; Word also reports types
                ' such as wdSelectionInlineShape, wdSelectionRow and wdSelectionColumn.
                Return If(_start = _end, WdSelectionType.wdSelectionIP, WdSelectionType.wdSelectionNormal)
            End Get
        End Property

        Public ReadOnly Property Range As Global.Microsoft.Office.Interop.Word.Range
            Get
                Return New Global.Microsoft.Office.Interop.Word.Range(Doc, _start, _end)
            End Get
        End Property

        ''' <summary>
        ''' Unit is ignored and the move is always by characters, unlike Word's MoveLeft with wdWord
        ''' or wdSentence.
        ''' </summary>
        Public Function MoveLeft(Optional Unit As WdUnits = WdUnits.wdCharacter, Optional Count As Integer = 1, Optional Extend As WdMovementType = WdMovementType.wdMove) As Integer
            If Extend = WdMovementType.wdExtend Then
                SetRange(Math.Min(_start, _end - Count), Math.Max(_start, _end - Count))
            Else
                SetRange(_start - Count, _start - Count)
            End If
            Return Count
        End Function

        Public Sub WholeStory()
            SetRange(0, Doc.Chars.Count)
        End Sub
    End Class

    Public Class Replacement
        Public Property Text As String = ""
        ''' <summary>
        ''' Empty in this stub, since formatting plays no part in replacing here; Word clears the
        ''' replacement's format criteria.
        ''' </summary>
        Public Sub ClearFormatting()
        End Sub
    End Class

    Public Class Find
        Private ReadOnly _r As Range
        Public Property Text As String = ""
        Public ReadOnly Property Replacement As New Replacement()
        Public Property Forward As Boolean = True
        Public Property Wrap As WdFindWrap = WdFindWrap.wdFindStop
        Public Property Format As Boolean
        ' Word keeps one set of match options (its Find and Replace dialog's): a find that sets
        ' none of them runs with those the last one set.
        Private Shared _matchCase, _matchWholeWord, _matchWildcards As Boolean
        Public Property MatchCase As Boolean
            Get
                Return _matchCase
            End Get
            Set(value As Boolean)
                _matchCase = value
            End Set
        End Property
        Public Property MatchWholeWord As Boolean
            Get
                Return _matchWholeWord
            End Get
            Set(value As Boolean)
                _matchWholeWord = value
            End Set
        End Property
        Public Property MatchWildcards As Boolean
            Get
                Return _matchWildcards
            End Get
            Set(value As Boolean)
                _matchWildcards = value
            End Set
        End Property
        ''' <summary>
        ''' MatchSoundsLike and MatchAllWordForms are stored but never read by Pattern, whereas Word
        ''' applies them to the search.
        ''' </summary>
        Public Property MatchSoundsLike As Boolean
        Public Property MatchAllWordForms As Boolean

        Friend Sub New(r As Range)
            _r = r
        End Sub

        ''' <summary>
        ''' Empty in this stub, since formatting plays no part in finding here; Word clears the
        ''' find's format criteria.
        ''' </summary>
        Public Sub ClearFormatting()
        End Sub

        Private Function Pattern() As System.Text.RegularExpressions.Regex
            Dim p As New StringBuilder()
            ' Only *, ? and \ act as wildcards here. Word's other wildcard operators, such as [ ],
            ' { }, @, < and >, are escaped and matched as literal characters.
            If MatchWildcards Then
                Dim i As Integer = 0
                While i < Text.Length
                    Dim c As Char = Text(i)
                    Select Case c
                        Case "\"c
                            i += 1
                            If i < Text.Length Then p.Append(System.Text.RegularExpressions.Regex.Escape(Text(i).ToString()))
                        Case "*"c : p.Append(".*?")
                        Case "?"c : p.Append(".")
                        Case Else : p.Append(System.Text.RegularExpressions.Regex.Escape(c.ToString()))
                    End Select
                    i += 1
                End While
            Else
                p.Append(System.Text.RegularExpressions.Regex.Escape(Text))
            End If
            Dim pat As String = p.ToString()
            If MatchWholeWord Then pat = "(?<![\p{L}\p{N}_])" & pat & "(?![\p{L}\p{N}_])"
            Dim opts As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.Singleline
            If Not MatchCase Then opts = opts Or System.Text.RegularExpressions.RegexOptions.IgnoreCase
            Return New System.Text.RegularExpressions.Regex(pat, opts)
        End Function

        ''' <summary>Finds the next hit within the range (from a collapsed range: to the end of the story).</summary>
        Private Function NextHit(s As Integer, e As Integer, ByRef hitStart As Integer, ByRef hitEnd As Integer) As Boolean
            Dim map As New List(Of Integer)
            Dim shown As String = _r.Doc.Visible(s, e, map)
            Dim m = Pattern().Match(shown)
            If Not m.Success OrElse m.Length = 0 Then Return False
            hitStart = map(m.Index)
            hitEnd = map(m.Index + m.Length - 1) + 1
            Return True
        End Function

        ''' <summary>
        ''' Forward, Wrap and Format are never consulted, so a find always runs forward and stops at
        ''' the range end, or at the story end for a collapsed range. Word can also search backward
        ''' or wrap with wdFindContinue.
        ''' </summary>
        Public Function Execute(Optional FindText As Object = Nothing, Optional ReplaceWith As Object = Nothing, Optional Replace As Object = Nothing) As Boolean
            If FindText IsNot Nothing Then Text = CStr(FindText)
            If ReplaceWith IsNot Nothing Then Replacement.Text = CStr(ReplaceWith)
            Dim mode As WdReplace = If(Replace Is Nothing, WdReplace.wdReplaceNone, CType(CInt(Replace), WdReplace))
            If String.IsNullOrEmpty(Text) Then Return False
            Dim collapsed As Boolean = _r.Start = _r.End
            Dim hs, he As Integer
            If mode = WdReplace.wdReplaceAll Then
                Dim pos As Integer = _r.Start
                Dim any As Boolean = False
                While NextHit(pos, If(collapsed, _r.Doc.Chars.Count, _r.End), hs, he)
                    _r.Doc.Replace(hs, he, Replacement.Text, If(collapsed, Nothing, _r))
                    pos = hs + Replacement.Text.Length
                    any = True
                End While
                Return any
            End If
            If Not NextHit(_r.Start, If(collapsed, _r.Doc.Chars.Count, _r.End), hs, he) Then Return False
            _r.SetRange(hs, he)
            If mode = WdReplace.wdReplaceOne Then _r.Text = Replacement.Text
            Return True
        End Function
    End Class

    Public Class Characters
        Private ReadOnly _r As Range
        Friend Sub New(r As Range)
            _r = r
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _r.End - _r.Start
            End Get
        End Property
        ''' <summary>
        ''' There is no bounds check, so an index of 0 or past Count gives a range clamped to the
        ''' story, where Word raises an error for a missing collection member.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                Return New Range(_r.Doc, _r.Start + Index - 1, _r.Start + Index)
            End Get
        End Property
    End Class

    ''' <summary>Words: runs of letters and digits (or one other character), with their trailing spaces.</summary>
    Public Class Words
        Private ReadOnly _r As Range
        Friend Sub New(r As Range)
            _r = r
        End Sub

        Private Function IsW(i As Integer) As Boolean
            Return i >= 0 AndAlso i < _r.Doc.Chars.Count AndAlso Char.IsLetterOrDigit(_r.Doc.Chars(i).Ch)
        End Function

        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                Dim s As Integer = _r.Start
                While IsW(s) AndAlso IsW(s - 1)
                    s -= 1
                End While
                Dim e As Integer = s
                For k As Integer = 1 To Index
                    s = e
                    If IsW(e) Then
                        While IsW(e)
                            e += 1
                        End While
                    Else
                        e += 1
                    End If
                    While e < _r.Doc.Chars.Count AndAlso _r.Doc.Chars(e).Ch = " "c
                        e += 1
                    End While
                Next
                Return New Range(_r.Doc, s, e)
            End Get
        End Property
    End Class

    Public Class Paragraph
        Friend ReadOnly Doc As Document
        Friend ReadOnly Mark As CharItem
        Friend Sub New(doc As Document, mark As CharItem)
            Me.Doc = doc
            Me.Mark = mark
        End Sub

        Public ReadOnly Property Range As Global.Microsoft.Office.Interop.Word.Range
            Get
                Dim m As Integer = Doc.Chars.IndexOf(Mark)
                Return New Global.Microsoft.Office.Interop.Word.Range(Doc, Doc.ParaStart(m), m + 1)
            End Get
        End Property

        Public Property Style As Object
            Get
                Return Doc.Styles(Mark.Para.Style)
            End Get
            Set(value As Object)
                Range.Style = value
            End Set
        End Property
    End Class

    ''' <summary>Paragraphs of a range, enumerated live: the next one starts where the current one ends.</summary>
    Public Class Paragraphs
        Implements IEnumerable
        Private ReadOnly _r As Range
        Friend Sub New(r As Range)
            _r = r
        End Sub

        Private Function Snapshot() As List(Of CharItem)
            Return _r.Doc.MarksIn(_r.Start, _r.End)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Snapshot().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Paragraph
            Get
                Return New Paragraph(_r.Doc, Snapshot()(Index - 1))
            End Get
        End Property

        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim d As Document = _r.Doc
            Dim pos As Integer = _r.Start
            Dim whole As Boolean = _r.Start = 0 AndAlso _r.End >= d.Chars.Count
            While pos < d.Chars.Count AndAlso (whole OrElse pos < Math.Max(_r.End, _r.Start + 1))
                Dim m As CharItem = d.MarkOf(pos)
                Yield New Paragraph(d, m)
                Dim at As Integer = d.Chars.IndexOf(m)
                pos = If(at >= 0, at + 1, pos)
            End While
        End Function
    End Class

    Public Class Field
        Friend ReadOnly Doc As Document
        Friend ReadOnly BeginItem As CharItem
        Friend Sub New(doc As Document, beginItem As CharItem)
            Me.Doc = doc
            Me.BeginItem = beginItem
        End Sub

        Friend Function Span() As FieldSpan
            Dim b As Integer = Doc.Chars.IndexOf(BeginItem)
            Return Doc.FieldSpans().First(Function(x) x.Begin = b)
        End Function

        Public ReadOnly Property Code As Range
            Get
                Dim sp As FieldSpan = Span()
                Return New Range(Doc, sp.Begin + 1, sp.Sep)
            End Get
        End Property

        Public ReadOnly Property Result As Range
            Get
                Dim sp As FieldSpan = Span()
                Return New Range(Doc, Math.Min(sp.Sep + 1, sp.End), sp.End)
            End Get
        End Property

        ''' <summary>
        ''' Only REF and SEQ are recognised and every other code reads as wdFieldEmpty, where Word
        ''' reports the field's own type, such as PAGE or TOC.
        ''' </summary>
        Public ReadOnly Property Type As WdFieldType
            Get
                Dim words As String() = Code.Text.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 Then Return WdFieldType.wdFieldEmpty
                Select Case words(0).ToUpperInvariant()
                    Case "REF" : Return WdFieldType.wdFieldRef
                    Case "SEQ" : Return WdFieldType.wdFieldSequence
                    Case Else : Return WdFieldType.wdFieldEmpty
                End Select
            End Get
        End Property

        ''' <summary>REF shows its bookmark's text; SEQ counts the SEQ fields of its name up to itself.</summary>
        Public Function Update() As Boolean
            Dim words As String() = Code.Text.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
            If words.Length < 2 Then Return True
            Dim shown As String
            Select Case Type
                Case WdFieldType.wdFieldRef
                    Dim bm As Bookmark = Doc.BookmarkList.FirstOrDefault(Function(b) String.Equals(b.Name, words(1), StringComparison.OrdinalIgnoreCase))
                    shown = If(bm Is Nothing, "错误!未找到引用源。", bm.Range.Text)
                Case WdFieldType.wdFieldSequence
                    Dim mine As Integer = Doc.Chars.IndexOf(BeginItem)
                    shown = New Fields(Doc.Content).List.Where(Function(f) f.Type = WdFieldType.wdFieldSequence AndAlso
                        Doc.Chars.IndexOf(f.BeginItem) <= mine AndAlso
                        String.Equals(f.Code.Text.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)(1), words(1), StringComparison.OrdinalIgnoreCase)).Count().ToString()
                Case Else
                    Return True
            End Select
            Dim sp As FieldSpan = Span()
            Doc.Replace(sp.Sep + 1, sp.End, shown, Nothing)
            Return True
        End Function

        Public Sub [Select]()
            Dim sp As FieldSpan = Span()
            Doc.Selection.SetRange(sp.Begin, sp.End + 1)
        End Sub

        ''' <summary>Leaves the result as plain text.</summary>
        Public Sub Unlink()
            Dim sp As FieldSpan = Span()
            Doc.Delete(sp.End, sp.End + 1)
            Doc.Delete(sp.Begin, sp.Sep + 1)
        End Sub
    End Class

    Public Class Fields
        Implements IEnumerable
        Private ReadOnly _r As Range
        Friend Sub New(r As Range)
            _r = r
        End Sub

        Friend ReadOnly Property List As List(Of Field)
            Get
                Dim d As Document = _r.Doc
                Return d.FieldSpans().Where(Function(sp) sp.Begin >= _r.Start AndAlso sp.Begin < _r.End).Select(Function(sp) New Field(d, d.Chars(sp.Begin))).ToList()
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Field
            Get
                Return List(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function

        ''' <summary>Writes the field over the range (REF/SEQ keyword from the type, the whole code for wdFieldEmpty) and updates it.</summary>
        Public Function Add(Range As Range, Optional Type As Object = Nothing, Optional Text As Object = Nothing, Optional PreserveFormatting As Object = Nothing) As Field
            Dim kind As WdFieldType = If(Type Is Nothing, WdFieldType.wdFieldEmpty, CType(CInt(Type), WdFieldType))
            Dim keyword As String = ""
            Select Case kind
                Case WdFieldType.wdFieldRef : keyword = "REF "
                Case WdFieldType.wdFieldSequence : keyword = "SEQ "
            End Select
            Dim code As String = " " & keyword & CStr(If(Text, "")) & If(PreserveFormatting IsNot Nothing AndAlso CBool(PreserveFormatting), " \* MERGEFORMAT", "") & " "
            Dim d As Document = Range.Doc
            Dim p As Integer = Range.Start
            d.Delete(Range.Start, Range.End)
            Dim items As List(Of CharItem) = d.NewItems(Document.FieldBegin & code & Document.FieldSep & Document.FieldEnd, p)
            For Each c As CharItem In items
                c.Para = Nothing
            Next
            d.Insert(p, items, Nothing)
            Dim f As New Field(d, items(0))
            f.Update()
            Return f
        End Function

        Public Sub Update()
            For Each f As Field In List
                f.Update()
            Next
        End Sub

        Public Sub Unlink()
            Dim all As List(Of Field) = List
            all.Reverse()
            For Each f As Field In all
                f.Unlink()
            Next
        End Sub
    End Class

    Public Class Bookmark
        Friend ReadOnly Doc As Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Range As Global.Microsoft.Office.Interop.Word.Range
        Friend Sub New(doc As Document, name As String, s As Integer, e As Integer)
            Me.Doc = doc
            Me.Name = name
            Range = New Global.Microsoft.Office.Interop.Word.Range(doc, s, e)
        End Sub
        Public ReadOnly Property Start As Integer
            Get
                Return Range.Start
            End Get
        End Property
        Public ReadOnly Property [End] As Integer
            Get
                Return Range.End
            End Get
        End Property
        Public Sub Delete()
            Doc.BookmarkList.Remove(Me)
        End Sub
    End Class

    Public Class Bookmarks
        Implements IEnumerable
        Private ReadOnly _doc As Document
        Friend Sub New(doc As Document)
            _doc = doc
        End Sub
        Public Function Exists(Name As String) As Boolean
            Return _doc.BookmarkList.Any(Function(b) String.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
        ''' <summary>
        ''' Looks up by name only. A number is turned into text, so Bookmarks(1) finds a bookmark
        ''' named “1” or throws, whereas Word takes 1 as the first bookmark.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As Bookmark
            Get
                Return _doc.BookmarkList.First(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Public Function Add(Name As String, Optional Range As Object = Nothing) As Bookmark
            Dim r As Range = If(TryCast(Range, Range), _doc.Selection)
            _doc.BookmarkList.RemoveAll(Function(b) String.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase))
            Dim bm As New Bookmark(_doc, Name, r.Start, r.End)
            _doc.BookmarkList.Add(bm)
            Return bm
        End Function
        ''' <summary>As in Word while ShowHidden is False (the code never sets it): hidden bookmarks, named "_…", are left out.</summary>
        Private Function Shown() As List(Of Bookmark)
            Return _doc.BookmarkList.Where(Function(b) Not b.Name.StartsWith("_")).OrderBy(Function(b) b.Name, StringComparer.OrdinalIgnoreCase).ToList()
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Shown().Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Shown().GetEnumerator()
        End Function
    End Class

    Public Class OLEFormat
        Public Property ProgID As String = ""
        Public Property ClassType As String = ""
    End Class

    Public Class InlineShape
        Friend Doc As Document
        Friend Item As CharItem
        Friend Floating As Boolean
        Friend OriginalWidth As Single
        Friend OriginalHeight As Single
        Private _w As Single
        Private _h As Single
        Public Property Type As WdInlineShapeType = WdInlineShapeType.wdInlineShapePicture
        Public Property LockAspectRatio As MsoTriState = MsoTriState.msoFalse
        Public Property OLEFormat As OLEFormat
        Public Property AlternativeText As String = ""

        Friend Sub New(doc As Document, width As Single, height As Single, originalWidth As Single, originalHeight As Single)
            Me.Doc = doc
            _w = width : _h = height
            Me.OriginalWidth = originalWidth : Me.OriginalHeight = originalHeight
        End Sub

        Friend Function Clone(item As CharItem) As InlineShape
            Dim s As New InlineShape(Doc, _w, _h, OriginalWidth, OriginalHeight) With {.Type = Type, .LockAspectRatio = LockAspectRatio, .AlternativeText = AlternativeText, .Floating = Floating, .Item = item}
            If OLEFormat IsNot Nothing Then s.OLEFormat = New OLEFormat With {.ProgID = OLEFormat.ProgID, .ClassType = OLEFormat.ClassType}
            Return s
        End Function

        Public Property Width As Single
            Get
                Return _w
            End Get
            Set(value As Single)
                If LockAspectRatio = MsoTriState.msoTrue AndAlso _w > 0 Then _h = _h * value / _w
                _w = value
            End Set
        End Property

        Public Property Height As Single
            Get
                Return _h
            End Get
            Set(value As Single)
                If LockAspectRatio = MsoTriState.msoTrue AndAlso _h > 0 Then _w = _w * value / _h
                _h = value
            End Set
        End Property

        Public Property ScaleWidth As Single
            Get
                Return If(OriginalWidth = 0, 100, _w / OriginalWidth * 100)
            End Get
            Set(value As Single)
                _w = OriginalWidth * value / 100
            End Set
        End Property

        Public Property ScaleHeight As Single
            Get
                Return If(OriginalHeight = 0, 100, _h / OriginalHeight * 100)
            End Get
            Set(value As Single)
                _h = OriginalHeight * value / 100
            End Set
        End Property

        ''' <summary>A shape is never itself a field here.</summary>
        Public ReadOnly Property Field As Field
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Range As Global.Microsoft.Office.Interop.Word.Range
            Get
                Dim i As Integer = Doc.Chars.IndexOf(Item)
                Return New Global.Microsoft.Office.Interop.Word.Range(Doc, i, i + 1)
            End Get
        End Property
    End Class

    Public Class InlineShapes
        Inherits ItemList(Of InlineShape)
        Friend Sub New(list As List(Of InlineShape))
            MyBase.New(list)
        End Sub
    End Class

    ''' <summary>A floating (not inline) picture or OLE object.</summary>
    Public Class Shape
        Private ReadOnly _inner As InlineShape
        Friend Sub New(inner As InlineShape)
            _inner = inner
        End Sub
        ''' <summary>
        ''' Only two types are told apart, and a shape without OLEFormat always counts as a picture
        ''' here. Word also distinguishes text boxes, autoshapes, charts and more.
        ''' </summary>
        Public ReadOnly Property Type As MsoShapeType
            Get
                Return If(_inner.OLEFormat Is Nothing, MsoShapeType.msoPicture, MsoShapeType.msoEmbeddedOLEObject)
            End Get
        End Property
        Public Function ConvertToInlineShape() As InlineShape
            _inner.Floating = False
            Return _inner
        End Function
    End Class

    Public Class Shapes
        Inherits ItemList(Of Shape)
        Friend Sub New(list As List(Of Shape))
            MyBase.New(list)
        End Sub
    End Class

    Public Class Revision
        Public ReadOnly Property Type As WdRevisionType
        Public ReadOnly Property Range As Global.Microsoft.Office.Interop.Word.Range
        Friend Sub New(type As WdRevisionType, range As Global.Microsoft.Office.Interop.Word.Range)
            Me.Type = type
            Me.Range = range
        End Sub
    End Class

    Public Class Revisions
        Inherits ItemList(Of Revision)
        Friend Sub New(list As List(Of Revision))
            MyBase.New(list)
        End Sub
    End Class

    ''' <summary>A snapshot collection: Count, 1-based items, For Each.</summary>
    Public Class ItemList(Of T)
        Implements IEnumerable
        Private ReadOnly _list As List(Of T)
        Friend Sub New(list As List(Of T))
            _list = list
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As T
            Get
                Return _list(Index - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    Public Class Border
        Inherits FormatHolder
        Public Property LineStyle As WdLineStyle
            Get
                Return CType(CInt(GetV("LineStyle", 0)), WdLineStyle)
            End Get
            Set(value As WdLineStyle)
                SetV("LineStyle", CInt(value))
            End Set
        End Property
        Public Property LineWidth As WdLineWidth
            Get
                Return CType(CInt(GetV("LineWidth", WdLineWidth.wdLineWidth075pt)), WdLineWidth)
            End Get
            Set(value As WdLineWidth)
                SetV("LineWidth", CInt(value))
            End Set
        End Property
    End Class

    Public Class Borders
        Friend ReadOnly Items As New Dictionary(Of Integer, Border)
        Default Public ReadOnly Property Item(Index As WdBorderType) As Border
            Get
                If Not Items.ContainsKey(CInt(Index)) Then Items(CInt(Index)) = New Border()
                Return Items(CInt(Index))
            End Get
        End Property
        ''' <summary>The table these borders belong to; Nothing for a row's.</summary>
        Friend Table As Table
        ''' <summary>
        ''' False clears every border, True rules every one single; a table's take in its inside lines
        ''' (types -5 and -6) and its rows' own borders.
        ''' </summary>
        Public WriteOnly Property Enable As Integer
            Set(value As Integer)
                Dim types As IEnumerable(Of Integer) = {-1, -2, -3, -4}.Concat(If(Table Is Nothing, New Integer() {}, {-5, -6}))
                For Each t As Integer In types.Concat(Items.Keys.ToList()).Distinct().ToList()
                    Item(CType(t, WdBorderType)).LineStyle = If(value <> 0, WdLineStyle.wdLineStyleSingle, WdLineStyle.wdLineStyleNone)
                Next
                If Table Is Nothing Then Return
                For Each r As Row In Table.RowList
                    r.Borders.Enable = value
                Next
            End Set
        End Property
    End Class

    Public Class Shading
        Public Property BackgroundPatternColor As WdColor = WdColor.wdColorAutomatic
    End Class

    Public Class Row
        Public ReadOnly Property Borders As New Borders()
        Public ReadOnly Property Shading As New Shading()
    End Class

    Public Class Rows
        Private ReadOnly _t As Table
        Friend Sub New(t As Table)
            _t = t
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _t.RowList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As Row
            Get
                Return _t.RowList(Index - 1)
            End Get
        End Property
    End Class

    ''' <summary>A table: its cells are paragraphs of the story, row by row.</summary>
    Public Class Table
        Friend ReadOnly Doc As Document
        Friend ReadOnly Cells As New List(Of CharItem)
        Friend ReadOnly RowList As New List(Of Row)
        Friend Columns As Integer
        Public ReadOnly Property Borders As New Borders()

        Friend Sub New(doc As Document)
            Me.Doc = doc
            Borders.Table = Me
        End Sub

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Me)
            End Get
        End Property

        Public ReadOnly Property Range As Global.Microsoft.Office.Interop.Word.Range
            Get
                Dim first As Integer = Doc.Chars.IndexOf(Cells(0))
                Return New Global.Microsoft.Office.Interop.Word.Range(Doc, Doc.ParaStart(first), Doc.Chars.IndexOf(Cells(Cells.Count - 1)) + 1)
            End Get
        End Property
    End Class

    Public Class Tables
        Inherits ItemList(Of Table)
        Friend Sub New(list As List(Of Table))
            MyBase.New(list)
        End Sub
    End Class
End Namespace
