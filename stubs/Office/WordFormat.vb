' Stand-in for Word's object model: formatting objects (Font, ParagraphFormat, styles, list templates,
' view, background, page setup). Plain property holders, except that a Range's Font and
' ParagraphFormat read and write the characters and paragraphs of that range.
Imports System.Globalization
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    ''' <summary>Named values, saved and loaded with the document.</summary>
    Public Class FormatHolder
        Friend ReadOnly Values As New Dictionary(Of String, Object)

        Friend Overridable Function GetV(key As String, dflt As Object) As Object
            Dim v As Object = Nothing
            If Values.TryGetValue(key, v) Then Return v
            Return dflt
        End Function

        Friend Overridable Sub SetV(key As String, value As Object)
            Values(key) = value
        End Sub

        Friend Shared Function Same(a As Object, b As Object) As Boolean
            Return String.Equals(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture))
        End Function
    End Class

    Public Class Font
        Inherits FormatHolder
        Friend Const Undefined As Integer = 9999999
        Friend Shared ReadOnly Defaults As New Dictionary(Of String, Object) From {
            {"NameAscii", "Times New Roman"}, {"NameOther", "Times New Roman"},
            {"NameFarEast", "宋体"}, {"Size", 10.5}, {"Bold", 0}, {"Color", WdColor.wdColorAutomatic}, {"Position", 0}}
        Private ReadOnly _range As Range

        Friend Sub New()
        End Sub

        Friend Sub New(range As Range)
            _range = range
        End Sub

        Friend Overrides Function GetV(key As String, dflt As Object) As Object
            ' A font with no range, such as a style's, reads unset values from Defaults. A style
            ' based on another style therefore still shows Times New Roman at 10.5 points until
            ' set, whereas Word takes unset style values through the BaseStyle chain.
            If _range Is Nothing Then Return MyBase.GetV(key, Defaults(key))
            Dim d As Document = _range.Doc
            Dim result As Object = Nothing
            Dim first As Boolean = True
            For i As Integer = _range.Start To _range.End - 1
                If Not d.IsTextChar(i) Then Continue For
                Dim v As Object = d.EffectiveFont(i, key)
                If first Then
                    result = v : first = False
                ElseIf Not Same(result, v) Then
                    Return If(TypeOf v Is String, CObj(""), CObj(Undefined))
                End If
            Next
            If first Then Return d.EffectiveFont(Math.Min(_range.Start, d.Chars.Count - 1), key)
            Return result
        End Function

        Friend Overrides Sub SetV(key As String, value As Object)
            If _range Is Nothing Then MyBase.SetV(key, value) : Return
            For i As Integer = _range.Start To _range.End - 1
                Dim c As CharItem = _range.Doc.Chars(i)
                If c.Font Is Nothing Then c.Font = New Dictionary(Of String, Object)
                c.Font(key) = value
            Next
        End Sub

        ''' <summary>As in Word, the font for Latin text: it is NameAscii, and setting it sets NameOther too.</summary>
        Public Property Name As String
            Get
                Return NameAscii
            End Get
            Set(value As String)
                NameAscii = value
                NameOther = value
            End Set
        End Property
        Public Property NameAscii As String
            Get
                Return CStr(GetV("NameAscii", Nothing))
            End Get
            Set(value As String)
                SetV("NameAscii", value)
            End Set
        End Property
        Public Property NameFarEast As String
            Get
                Return CStr(GetV("NameFarEast", Nothing))
            End Get
            Set(value As String)
                SetV("NameFarEast", value)
            End Set
        End Property
        Public Property NameOther As String
            Get
                Return CStr(GetV("NameOther", Nothing))
            End Get
            Set(value As String)
                SetV("NameOther", value)
            End Set
        End Property
        Public Property Size As Single
            Get
                Return CSng(GetV("Size", Nothing))
            End Get
            Set(value As Single)
                SetV("Size", value)
            End Set
        End Property
        Public Property Bold As Integer
            Get
                Return CInt(GetV("Bold", Nothing))
            End Get
            Set(value As Integer)
                SetV("Bold", value)
            End Set
        End Property
        Public Property Color As WdColor
            Get
                Return CType(CInt(GetV("Color", Nothing)), WdColor)
            End Get
            Set(value As WdColor)
                SetV("Color", CInt(value))
            End Set
        End Property
        Public Property Position As Integer
            Get
                Return CInt(GetV("Position", Nothing))
            End Get
            Set(value As Integer)
                SetV("Position", value)
            End Set
        End Property
    End Class

    Public Class ParagraphFormat
        Inherits FormatHolder
        Friend Shared ReadOnly Defaults As New Dictionary(Of String, Object) From {{"OutlineLevel", 10}, {"TabStops", ""}}
        Private ReadOnly _range As Range

        Friend Sub New()
        End Sub

        Friend Sub New(range As Range)
            _range = range
        End Sub

        Private Shared Function DefaultOf(key As String) As Object
            Dim v As Object = Nothing
            If Defaults.TryGetValue(key, v) Then Return v
            ' Settings absent from Defaults read as 0, so LineSpacing, for one, gives 0 here, a
            ' value Word never reports for a paragraph.
            Return 0
        End Function

        Friend Overrides Function GetV(key As String, dflt As Object) As Object
            If _range Is Nothing Then Return MyBase.GetV(key, DefaultOf(key))
            Dim d As Document = _range.Doc
            ' Only the paragraph holding the range's start is read. A range over paragraphs with
            ' different alignments therefore gives the first paragraph's value, where Word gives
            ' 9999999 (wdUndefined).
            Dim mark As CharItem = d.MarkOf(_range.Start)
            Dim v As Object = Nothing
            If mark.Para.Format.TryGetValue(key, v) Then Return v
            ' Only the paragraph's own style is consulted; values that style would inherit through
            ' BaseStyle are not followed, unlike Word.
            Dim st As Style = d.Styles.Find(mark.Para.Style)
            If st IsNot Nothing AndAlso st.ParagraphFormat.Values.TryGetValue(key, v) Then Return v
            Return DefaultOf(key)
        End Function

        Friend Overrides Sub SetV(key As String, value As Object)
            If _range Is Nothing Then MyBase.SetV(key, value) : Return
            For Each m As CharItem In _range.Doc.MarksIn(_range.Start, _range.End)
                m.Para.Format(key) = value
            Next
        End Sub

        Public ReadOnly Property TabStops As TabStops
            Get
                Return New TabStops(Me)
            End Get
        End Property
        Public Property OutlineLevel As WdOutlineLevel
            Get
                Return CType(CInt(GetV("OutlineLevel", Nothing)), WdOutlineLevel)
            End Get
            Set(value As WdOutlineLevel)
                SetV("OutlineLevel", CInt(value))
            End Set
        End Property
        Public Property Alignment As WdParagraphAlignment
            Get
                Return CType(CInt(GetV("Alignment", Nothing)), WdParagraphAlignment)
            End Get
            Set(value As WdParagraphAlignment)
                SetV("Alignment", CInt(value))
            End Set
        End Property
        Public Property LineSpacingRule As WdLineSpacing
            Get
                Return CType(CInt(GetV("LineSpacingRule", Nothing)), WdLineSpacing)
            End Get
            Set(value As WdLineSpacing)
                SetV("LineSpacingRule", CInt(value))
            End Set
        End Property
        Public Property LineSpacing As Single
            Get
                Return CSng(GetV("LineSpacing", Nothing))
            End Get
            Set(value As Single)
                SetV("LineSpacing", value)
            End Set
        End Property
        Public Property WidowControl As Integer
            Get
                Return CInt(GetV("WidowControl", Nothing))
            End Get
            Set(value As Integer)
                SetV("WidowControl", value)
            End Set
        End Property
        Public Property KeepWithNext As Integer
            Get
                Return CInt(GetV("KeepWithNext", Nothing))
            End Get
            Set(value As Integer)
                SetV("KeepWithNext", value)
            End Set
        End Property
        Public Property KeepTogether As Integer
            Get
                Return CInt(GetV("KeepTogether", Nothing))
            End Get
            Set(value As Integer)
                SetV("KeepTogether", value)
            End Set
        End Property
        Public Property WordWrap As Integer
            Get
                Return CInt(GetV("WordWrap", Nothing))
            End Get
            Set(value As Integer)
                SetV("WordWrap", value)
            End Set
        End Property
        Public Property SpaceBeforeAuto As Integer
            Get
                Return CInt(GetV("SpaceBeforeAuto", Nothing))
            End Get
            Set(value As Integer)
                SetV("SpaceBeforeAuto", value)
            End Set
        End Property
        Public Property SpaceAfterAuto As Integer
            Get
                Return CInt(GetV("SpaceAfterAuto", Nothing))
            End Get
            Set(value As Integer)
                SetV("SpaceAfterAuto", value)
            End Set
        End Property
        Public Property CharacterUnitLeftIndent As Single
            Get
                Return CSng(GetV("CharacterUnitLeftIndent", Nothing))
            End Get
            Set(value As Single)
                SetV("CharacterUnitLeftIndent", value)
            End Set
        End Property
        Public Property CharacterUnitFirstLineIndent As Single
            Get
                Return CSng(GetV("CharacterUnitFirstLineIndent", Nothing))
            End Get
            Set(value As Single)
                SetV("CharacterUnitFirstLineIndent", value)
            End Set
        End Property
        Public Property SpaceBefore As Single
            Get
                Return CSng(GetV("SpaceBefore", Nothing))
            End Get
            Set(value As Single)
                SetV("SpaceBefore", value)
            End Set
        End Property
        Public Property SpaceAfter As Single
            Get
                Return CSng(GetV("SpaceAfter", Nothing))
            End Get
            Set(value As Single)
                SetV("SpaceAfter", value)
            End Set
        End Property
        Public Property LineUnitBefore As Single
            Get
                Return CSng(GetV("LineUnitBefore", Nothing))
            End Get
            Set(value As Single)
                SetV("LineUnitBefore", value)
            End Set
        End Property
        Public Property LineUnitAfter As Single
            Get
                Return CSng(GetV("LineUnitAfter", Nothing))
            End Get
            Set(value As Single)
                SetV("LineUnitAfter", value)
            End Set
        End Property
    End Class

    ''' <summary>Tab stops kept as one "position:alignment:leader;..." value of their paragraph format.</summary>
    Public Class TabStops
        Private ReadOnly _owner As ParagraphFormat
        Friend Sub New(owner As ParagraphFormat)
            _owner = owner
        End Sub
        Public Sub ClearAll()
            _owner.SetV("TabStops", "")
        End Sub
        ''' <summary>
        ''' Add returns nothing, where Word returns the new TabStop. A second Add at a position
        ''' already listed appends another entry, whereas Word keeps one tab stop per position.
        ''' </summary>
        Public Sub Add(Position As Single, Optional Alignment As WdTabAlignment = WdTabAlignment.wdAlignTabLeft, Optional Leader As WdTabLeader = WdTabLeader.wdTabLeaderSpaces)
            Dim cur As String = CStr(_owner.GetV("TabStops", ""))
            Dim item As String = Position.ToString(CultureInfo.InvariantCulture) & ":" & CInt(Alignment) & ":" & CInt(Leader)
            _owner.SetV("TabStops", If(cur = "", item, cur & ";" & item))
        End Sub
    End Class

    Public Class Style
        Friend ReadOnly Settings As New FormatHolder()
        Public ReadOnly Property NameLocal As String
        Public ReadOnly Property Font As New Font()
        Public ReadOnly Property ParagraphFormat As New ParagraphFormat()

        Friend Sub New(name As String)
            NameLocal = name
        End Sub

        Public Property Type As WdStyleType
            Get
                Return CType(CInt(Settings.GetV("Type", 1)), WdStyleType)
            End Get
            Set(value As WdStyleType)
                Settings.SetV("Type", CInt(value))
            End Set
        End Property
        Public Property AutomaticallyUpdate As Boolean
            Get
                Return CBool(Settings.GetV("AutomaticallyUpdate", False))
            End Get
            Set(value As Boolean)
                Settings.SetV("AutomaticallyUpdate", value)
            End Set
        End Property
        Public Property QuickStyle As Boolean
            Get
                Return CBool(Settings.GetV("QuickStyle", False))
            End Get
            Set(value As Boolean)
                Settings.SetV("QuickStyle", value)
            End Set
        End Property
        Public Property Priority As Integer
            Get
                Return CInt(Settings.GetV("Priority", 99))
            End Get
            Set(value As Integer)
                Settings.SetV("Priority", value)
            End Set
        End Property
        ''' <summary>The base style's name; "" for none.</summary>
        Public Property BaseStyle As Object
            Get
                Return Settings.GetV("BaseStyle", "")
            End Get
            Set(value As Object)
                Settings.SetV("BaseStyle", StyleName(value))
            End Set
        End Property
        Public Property NextParagraphStyle As Object
            Get
                Return Settings.GetV("NextParagraphStyle", NameLocal)
            End Get
            Set(value As Object)
                Settings.SetV("NextParagraphStyle", StyleName(value))
            End Set
        End Property

        Public Sub LinkToListTemplate(ListTemplate As ListTemplate, Optional ListLevelNumber As Object = Nothing)
            ' Linking only records the template's name and level in Settings; paragraphs in the
            ' style gain no numbering, whereas Word numbers them.
            Settings.SetV("ListTemplate", ListTemplate.Name)
            Settings.SetV("ListLevelNumber", If(ListLevelNumber Is Nothing, 1, CInt(ListLevelNumber)))
        End Sub

        Friend Shared Function StyleName(value As Object) As String
            If TypeOf value Is Style Then Return DirectCast(value, Style).NameLocal
            Return CStr(value)
        End Function
    End Class

    Public Class Styles
        Implements IEnumerable
        ''' <summary>
        ''' Holds only styles loaded from the file or added with Add, none of Word's built-in
        ''' styles. Asking by name for a built-in style the file lacks therefore throws here, while
        ''' in Word that style is always found.
        ''' </summary>
        Friend ReadOnly List As New List(Of Style)

        Friend Function Find(name As String) As Style
            Return List.FirstOrDefault(Function(s) s.NameLocal = name)
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Style
            Get
                ' An integer outside 1 to Count throws ArgumentOutOfRangeException here, rather
                ' than the COMException Word raises for a missing collection member.
                If TypeOf Index Is Integer Then Return List(CInt(Index) - 1)
                Dim s As Style = Find(Style.StyleName(Index))
                If s Is Nothing Then Throw New System.Runtime.InteropServices.COMException("集合所要求的成员不存在。")
                Return s
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Add(Name As String, Optional Type As Object = Nothing) As Style
            If Find(Name) IsNot Nothing Then Throw New System.Runtime.InteropServices.COMException("样式名称已存在。")
            Dim s As New Style(Name)
            If Type IsNot Nothing Then s.Type = CType(CInt(Type), WdStyleType)
            List.Add(s)
            Return s
        End Function

        Friend Function GetOrAdd(name As String) As Style
            Dim s As Style = Find(name)
            If s Is Nothing Then s = New Style(name) : List.Add(s)
            Return s
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class ListLevel
        Inherits FormatHolder
        Public ReadOnly Property Font As New Font()
        Public Property NumberStyle As WdListNumberStyle
            Get
                Return CType(CInt(GetV("NumberStyle", 0)), WdListNumberStyle)
            End Get
            Set(value As WdListNumberStyle)
                SetV("NumberStyle", CInt(value))
            End Set
        End Property
        Public Property NumberFormat As String
            Get
                Return CStr(GetV("NumberFormat", ""))
            End Get
            Set(value As String)
                SetV("NumberFormat", value)
            End Set
        End Property
        Public Property StartAt As Integer
            Get
                Return CInt(GetV("StartAt", 1))
            End Get
            Set(value As Integer)
                SetV("StartAt", value)
            End Set
        End Property
        Public Property TrailingCharacter As WdTrailingCharacter
            Get
                Return CType(CInt(GetV("TrailingCharacter", 0)), WdTrailingCharacter)
            End Get
            Set(value As WdTrailingCharacter)
                SetV("TrailingCharacter", CInt(value))
            End Set
        End Property
        Public Property Alignment As WdListLevelAlignment
            Get
                Return CType(CInt(GetV("Alignment", 0)), WdListLevelAlignment)
            End Get
            Set(value As WdListLevelAlignment)
                SetV("Alignment", CInt(value))
            End Set
        End Property
        Public Property NumberPosition As Single
            Get
                Return CSng(GetV("NumberPosition", 0))
            End Get
            Set(value As Single)
                SetV("NumberPosition", value)
            End Set
        End Property
        Public Property TextPosition As Single
            Get
                Return CSng(GetV("TextPosition", 0))
            End Get
            Set(value As Single)
                SetV("TextPosition", value)
            End Set
        End Property
        Public Property ResetOnHigher As Integer
            Get
                Return CInt(GetV("ResetOnHigher", 0))
            End Get
            Set(value As Integer)
                SetV("ResetOnHigher", value)
            End Set
        End Property
        Public Property LinkedStyle As String
            Get
                Return CStr(GetV("LinkedStyle", ""))
            End Get
            Set(value As String)
                SetV("LinkedStyle", value)
            End Set
        End Property
    End Class

    Public Class ListLevels
        Friend ReadOnly Levels As New List(Of ListLevel)
        Friend Sub New()
            For i As Integer = 1 To 9
                Levels.Add(New ListLevel())
            Next
        End Sub
        Default Public ReadOnly Property Item(Index As Integer) As ListLevel
            Get
                Return Levels(Index - 1)
            End Get
        End Property
    End Class

    Public Class ListTemplate
        Public Property Name As String = ""
        Public ReadOnly Property ListLevels As New ListLevels()
    End Class

    Public Class ListTemplates
        Implements IEnumerable
        Friend ReadOnly List As New List(Of ListTemplate)
        Public Function Add(Optional OutlineNumbered As Object = Nothing, Optional Name As Object = Nothing) As ListTemplate
            Dim lt As New ListTemplate()
            If TypeOf Name Is String Then lt.Name = CStr(Name)
            List.Add(lt)
            Return lt
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class View
        Inherits FormatHolder
        Public Property ShowBookmarks As Boolean
            Get
                Return CBool(GetV("ShowBookmarks", False))
            End Get
            Set(value As Boolean)
                SetV("ShowBookmarks", value)
            End Set
        End Property
        Public Property DisplayBackgrounds As Boolean
            Get
                Return CBool(GetV("DisplayBackgrounds", False))
            End Get
            Set(value As Boolean)
                SetV("DisplayBackgrounds", value)
            End Set
        End Property
        Public Property ShowFieldCodes As Boolean
            Get
                Return CBool(GetV("ShowFieldCodes", False))
            End Get
            Set(value As Boolean)
                SetV("ShowFieldCodes", value)
            End Set
        End Property
        Public Property Type As WdViewType
            Get
                Return CType(CInt(GetV("Type", WdViewType.wdPrintView)), WdViewType)
            End Get
            Set(value As WdViewType)
                SetV("Type", CInt(value))
            End Set
        End Property
    End Class

    Public Class Window
        Public ReadOnly Property View As New View()
    End Class

    Public Class ColorFormat
        Private ReadOnly _h As FormatHolder
        Friend Sub New(h As FormatHolder)
            _h = h
        End Sub
        Public Property RGB As Integer
            Get
                Return CInt(_h.GetV("RGB", 16777215))
            End Get
            Set(value As Integer)
                _h.SetV("RGB", value)
            End Set
        End Property
    End Class

    Public Class FillFormat
        Inherits FormatHolder
        Public Property Visible As MsoTriState
            Get
                Return CType(CInt(GetV("Visible", 0)), MsoTriState)
            End Get
            Set(value As MsoTriState)
                SetV("Visible", CInt(value))
            End Set
        End Property
        Public Sub Solid()
            SetV("Solid", True)
        End Sub
        Public ReadOnly Property ForeColor As ColorFormat
            Get
                Return New ColorFormat(Me)
            End Get
        End Property
    End Class

    Public Class Background
        Public ReadOnly Property Fill As New FillFormat()
    End Class

    Public Class LineNumbering
        Private ReadOnly _h As FormatHolder
        Friend Sub New(h As FormatHolder)
            _h = h
        End Sub
        Public Property Active As Integer
            Get
                Return CInt(_h.GetV("LineNumberingActive", 0))
            End Get
            Set(value As Integer)
                _h.SetV("LineNumberingActive", value)
            End Set
        End Property
    End Class

    Public Class PageSetup
        Inherits FormatHolder
        Public ReadOnly Property LineNumbering As LineNumbering
            Get
                Return New LineNumbering(Me)
            End Get
        End Property
        Public Property Orientation As WdOrientation
            Get
                Return CType(CInt(GetV("Orientation", 0)), WdOrientation)
            End Get
            Set(value As WdOrientation)
                SetV("Orientation", CInt(value))
            End Set
        End Property
        Public Property TopMargin As Single
            Get
                Return CSng(GetV("TopMargin", 72))
            End Get
            Set(value As Single)
                SetV("TopMargin", value)
            End Set
        End Property
        Public Property BottomMargin As Single
            Get
                Return CSng(GetV("BottomMargin", 72))
            End Get
            Set(value As Single)
                SetV("BottomMargin", value)
            End Set
        End Property
        Public Property LeftMargin As Single
            Get
                Return CSng(GetV("LeftMargin", 90))
            End Get
            Set(value As Single)
                SetV("LeftMargin", value)
            End Set
        End Property
        Public Property RightMargin As Single
            Get
                Return CSng(GetV("RightMargin", 90))
            End Get
            Set(value As Single)
                SetV("RightMargin", value)
            End Set
        End Property
        Public Property Gutter As Single
            Get
                Return CSng(GetV("Gutter", 0))
            End Get
            Set(value As Single)
                SetV("Gutter", value)
            End Set
        End Property
    End Class

    Public Class Options
        Public Property UpdateFieldsAtPrint As Boolean
    End Class
End Namespace
