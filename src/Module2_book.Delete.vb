Partial Module Module2_book

    ' 6. 删除书签：删除与选择范围相交的书签（与“选择书签”的相交判断相同）
    Public Sub 删除书签()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim doc As Word.Document = app.ActiveDocument
            Dim selRange As Word.Range = app.Selection.Range
            Dim hits As New List(Of Word.Bookmark)
            For Each bm As Word.Bookmark In doc.Bookmarks
                ' Touching counts as intersecting: a bookmark at [5, 10) and a selection at [10,
                ' 12) both pass the test.
                If bm.End >= selRange.Start AndAlso bm.Start <= selRange.End Then hits.Add(bm)
            Next
            ' Deleting only after the scan keeps the Bookmarks collection unchanged while For Each
            ' is still walking it.
            For Each bm As Word.Bookmark In hits
                bm.Delete()
            Next
        Catch
            ' 忽略异常
        End Try
    End Sub
End Module
