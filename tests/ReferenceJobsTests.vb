' Tests the add-in's bookmark and field commands through a test host. Each test opens a document
' built from a small markup string, sets a selection, and clicks a command id with Host.Click. It
' then checks bookmarks, field codes, result colours, document text, or the messages that
' Host.Click returns. In the bookmark tests, book2 writes EZFormat.Module2_book.bookmarkName and
' book3 reads it, so the click order inside a test matters.
Imports Word = Microsoft.Office.Interop.Word

Public Class BookmarkJobsTests
    <Fact>
    Public Sub Book1ToBook6_CreateListReferenceShowHideDelete()
        Dim doc = Host.OpenDoc("<p><bookmark name=""_Ref1"">重要</bookmark>结论在此。</p><p>引用处：<field code="" REF _Ref1 \h "">旧</field></p>")
        ' The selection covers the existing "重要" bookmark and the plain text after it, so book1
        ' has to make a new bookmark over the whole span.
        Host.SelectText("重要结论")
        Host.Click("book1")
        ' Single succeeds even though _Ref1 still exists, because Word leaves underscore-prefixed
        ' hidden bookmarks out of the Bookmarks collection by default.
        Dim bm = doc.Bookmarks.Cast(Of Word.Bookmark)().Single()
        ' The generated name is "BM_", a ten-digit part, an underscore and a counter. The second
        ' test depends on that trailing counter.
        Assert.Matches("^BM_\d{10}_\d+$", bm.Name)
        Assert.Equal("重要结论", bm.Range.Text)
        ' This selection lies only partly inside the new bookmark, so book2 must find the bookmark
        ' that overlaps the selection.
        Host.SelectText("结论在")
        Host.Click("book2")
        Assert.Equal(bm.Name, EZFormat.Module2_book.bookmarkName)
        Dim cursor = RangeOf("引用处：")
        cursor.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
        cursor.Select()
        Host.Click("book3")
        ' The new REF field goes in at the collapsed cursor, so its result "重要结论" comes before the
        ' old field's result "旧".
        Assert.Equal("重要结论在此。" & vbCr & "引用处：重要结论旧" & vbCr, Host.Text())
        ' The inserted field is first in document order, which makes it Fields(1) and the original
        ' REF _Ref1 field Fields(2).
        Assert.Equal(Word.WdFieldType.wdFieldRef, doc.Fields(1).Type)
        Host.Click("book4")
        Assert.True(doc.ActiveWindow.View.ShowBookmarks)
        Host.Click("book5")
        Assert.False(doc.ActiveWindow.View.ShowBookmarks)
        ' "要结" overlaps both the hidden _Ref1 and the BM_ bookmark, yet only the visible one is
        ' expected to go.
        Host.SelectText("要结")
        Host.Click("book6")
        Assert.Equal(0, doc.Bookmarks.Count)
        ' Updating the original field still gives "重要", which proves that book6 left the hidden
        ' _Ref1 bookmark in place.
        doc.Fields(2).Update()
        Assert.Equal("重要", doc.Fields(2).Result.Text)
    End Sub

    <Fact>
    Public Sub Book1_FromInsertionPoint_TakesTheWord_NameClashGetsNextNumber()
        Dim doc = Host.OpenDoc("<p>alpha beta</p>")
        ' Offset 7 falls between "b" and "e" of "beta", so book1 gets only an insertion point and
        ' has to widen it to the word.
        doc.Range(7, 7).Select()
        Host.Click("book1")
        Dim first = doc.Bookmarks.Cast(Of Word.Bookmark)().Single()
        ' TrimEnd allows for a trailing space or mark that Word may include in the word range.
        Assert.Equal("beta", first.Range.Text.TrimEnd())
        Dim n = CInt(first.Name.Substring(first.Name.LastIndexOf("_"c) + 1))
        ' This takes the next counter value for the same prefix, so the following book1 must skip
        ' it and use n + 2.
        doc.Bookmarks.Add(first.Name.Substring(0, first.Name.LastIndexOf("_"c) + 1) & (n + 1), doc.Range(0, 1))
        doc.Range(0, 5).Select()
        Host.Click("book1")
        Assert.True(doc.Bookmarks.Exists(first.Name.Substring(0, first.Name.LastIndexOf("_"c) + 1) & (n + 2)))
    End Sub

    <Fact>
    Public Sub Book2_InsertionPointWarns_Book3ToMissingBookmark_ShowsErrorText()
        Dim doc = Host.OpenDoc("<p>文字</p>")
        ' An insertion point between the two characters, so book2 has no text to work with and
        ' shows the warning instead.
        doc.Range(1, 1).Select()
        Assert.Contains(Host.Click("book2"), Function(s) s.Contains("请先选择文本"))
        ' The name is set directly to a bookmark that does not exist, so book3 inserts a REF whose
        ' result is Word's missing-reference error text.
        EZFormat.Module2_book.bookmarkName = "不存在的书签"
        Host.Click("book3")
        Assert.Equal("文错误!未找到引用源。字" & vbCr, Host.Text())
    End Sub
End Class

Public Class FieldJobsTests
    ''' <summary>
    ''' Paragraph 1 holds, in order, a REF, a Zotero ADDIN, an EN.CITE ADDIN and a SEQ field.
    ''' Paragraph 2 holds a second REF, which becomes Fields(5). Paragraph 3 holds the _Ref1 target.
    ''' </summary>
    Private Const Fields As String =
        "<p>前<field code="" REF _Ref1 \h "">图 1</field>" &
        "<field code="" ADDIN ZOTERO_ITEM CSL_CITATION {} "">(Smith, 2020)</field>" &
        "<field code="" ADDIN EN.CITE x "">[1]</field><field code="" SEQ 图 "">1</field></p>" &
        "<p>外<field code="" REF _Ref1 \h "">图 1</field></p><p><bookmark name=""_Ref1"">图 1</bookmark></p>"

    <Fact>
    Public Sub Txt2_ColoursReferenceAndCitationResultsInSelectionBlue()
        Dim doc = Host.OpenDoc(Fields)
        doc.Paragraphs(1).Range.Select()
        Host.Click("txt2")
        Assert.Equal(Word.WdColor.wdColorBlue, doc.Fields(1).Result.Font.Color)
        Assert.Equal(Word.WdColor.wdColorBlue, doc.Fields(2).Result.Font.Color)
        Assert.Equal(Word.WdColor.wdColorBlue, doc.Fields(3).Result.Font.Color)
        ' The SEQ field and the REF in the unselected paragraph 2 keep their automatic colour.
        ' Only reference and citation fields inside the selection turn blue.
        Assert.Equal(Word.WdColor.wdColorAutomatic, doc.Fields(4).Result.Font.Color)
        Assert.Equal(Word.WdColor.wdColorAutomatic, doc.Fields(5).Result.Font.Color)
        Assert.Equal(Word.WdColor.wdColorAutomatic, RangeOf("前").Font.Color)
    End Sub

    <Fact>
    Public Sub Zotero5_ColoursOnlyZoteroCitationsBlue_InsertionPointWarns()
        Dim doc = Host.OpenDoc(Fields)
        doc.Paragraphs(1).Range.Select()
        Host.Click("zotero5")
        Assert.Equal(Word.WdColor.wdColorAutomatic, doc.Fields(1).Result.Font.Color)
        ' Only the ZOTERO_ITEM field changes colour. The EN.CITE citation and the REF stay
        ' automatic.
        Assert.Equal(Word.WdColor.wdColorBlue, doc.Fields(2).Result.Font.Color)
        Assert.Equal(Word.WdColor.wdColorAutomatic, doc.Fields(3).Result.Font.Color)
        doc.Range(0, 0).Select()
        Assert.Contains(Host.Click("zotero5"), Function(s) s.Contains("请先选中要处理的文字区域"))
    End Sub

    <Fact>
    Public Sub Refresh2_TypedReferencesAndCitationsBecomeFields()
        Dim doc = Host.OpenDoc(
            "<p>见<field code="" REF _Ref1 \h "">图 1</field>和<field code="" REF _Ref2 \h "">表 2</field>" &
            "<field code="" ADDIN ZOTERO_ITEM CSL_CITATION {&quot;id&quot;:1} "">(Smith, 2020)</field>" &
            "<field code="" ADDIN ZOTERO_ITEM CSL_CITATION {&quot;id&quot;:2} "">(Li and Wang, 2019)</field>。" &
            "又见图1和表 2，另见图 12 (Smith, 2020)(Li and Wang, 2019)。</p>" &
            "<p><bookmark name=""_Ref1"">图 1</bookmark></p><p><bookmark name=""_Ref2"">表 2</bookmark></p>")
        ' Typed text matching an existing field's result is converted: "图1" and "表 2" match REF
        ' results, and the two citations match Zotero results. "图 12" does not match "图 1" and
        ' stays text.
        doc.Paragraphs(1).Range.Select()
        Host.Click("refresh2")
        Dim codes = doc.Fields.Cast(Of Word.Field)().Select(Function(f) f.Code.Text.Trim()).ToList()
        ' New REF fields gain "\* MERGEFORMAT" after the original code, while the new citation
        ' fields copy the Zotero codes unchanged. The new fields follow the four originals in
        ' document order.
        Assert.Equal({"REF _Ref1 \h", "REF _Ref2 \h", "ADDIN ZOTERO_ITEM CSL_CITATION {""id"":1}", "ADDIN ZOTERO_ITEM CSL_CITATION {""id"":2}",
                      "REF _Ref1 \h \* MERGEFORMAT", "REF _Ref2 \h \* MERGEFORMAT", "ADDIN ZOTERO_ITEM CSL_CITATION {""id"":1}", "ADDIN ZOTERO_ITEM CSL_CITATION {""id"":2}"}, codes)
        ' Each converted reference shows with a space before it, as in "又见 图 1".
        Assert.Equal("见图 1和表 2(Smith, 2020)(Li and Wang, 2019)。又见 图 1和 表 2，另见图 12 (Smith, 2020)(Li and Wang, 2019)。", doc.Paragraphs(1).Range.Text.TrimEnd(ChrW(13)))
    End Sub

    <Fact>
    Public Sub Refresh2_TwoCitationsShowingTheSameText_StayAsTheyAre()
        Dim doc = Host.OpenDoc(
            "<p><field code="" ADDIN ZOTERO_ITEM CSL_CITATION {&quot;id&quot;:1} "">(Smith, 2020)</field>和" &
            "<field code="" ADDIN ZOTERO_ITEM CSL_CITATION {&quot;id&quot;:3} "">(Smith, 2020)</field></p>")
        ' Two citation fields with the same result text offer no single code for that text, so
        ' nothing is added and neither field changes.
        doc.Paragraphs(1).Range.Select()
        Host.Click("refresh2")
        Assert.Equal({"ADDIN ZOTERO_ITEM CSL_CITATION {""id"":1}", "ADDIN ZOTERO_ITEM CSL_CITATION {""id"":3}"},
                     doc.Fields.Cast(Of Word.Field)().Select(Function(f) f.Code.Text.Trim()))
        Assert.Equal("(Smith, 2020)和(Smith, 2020)" & vbCr, Host.Text())
    End Sub

    <Fact>
    Public Sub Refresh2_WholeDocument_KeepsTheBookmarkedTextTheReferencesShow()
        Dim doc = Host.OpenDoc(
            "<p><bookmark name=""_Ref1"">图 <field code="" SEQ 图 \* ARABIC "">1</field></bookmark> 结果</p>" &
            "<p><bookmark name=""BM_1"">重要结论</bookmark>如图1所示，见<field code="" REF _Ref1 \h "">图 1</field>和<field code="" REF BM_1 "">重要结论</field>。</p>")
        ' With only an insertion point at the start, refresh2 works on the whole document.
        doc.Range(0, 0).Select()
        Host.Click("refresh2")
        ' Only the typed "图1" becomes a new field. The bookmarked "图 1" caption and "重要结论" are the
        ' REF targets themselves and stay text.
        Assert.Equal({"SEQ 图 \* ARABIC", "REF _Ref1 \h \* MERGEFORMAT", "REF _Ref1 \h", "REF BM_1"},
                     doc.Fields.Cast(Of Word.Field)().Select(Function(f) f.Code.Text.Trim()))
        Assert.Equal("图 1 结果" & vbCr & "重要结论如 图 1所示，见图 1和重要结论。" & vbCr, Host.Text())
    End Sub

    <Fact>
    Public Sub Refresh2_WithoutReferenceFields_Reports()
        Dim doc = Host.OpenDoc("<p>图1 and (Smith, 2020)</p>")
        Host.SelectText("all")
        Dim seen = Host.Click("refresh2")
        Assert.Contains(seen, Function(s) s.Contains("未找到可用的 REF 交叉引用域"))
        ' Both messages appear: one because no usable REF field exists, one because no citation
        ' field exists. No fields are created.
        Assert.Contains(seen, Function(s) s.Contains("选区内没有找到可用的引用域"))
        Assert.Equal(0, doc.Fields.Count)
    End Sub
End Class
