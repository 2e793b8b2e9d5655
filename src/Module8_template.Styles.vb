Partial Public Module Module8_template

    ''' <summary>
    ''' 对文档中存在的每个指定样式执行操作；文档没有的样式名跳过。
    ''' </summary>
    Private Sub 对样式(doc As Word.Document, styleNames() As String, action As Action(Of Word.Style))
        For Each styleName As String In styleNames
            Dim st As Word.Style
            ' A name the lookup fails on is skipped. The action runs outside the Try, so an
            ' exception inside it propagates and stops the remaining names.
            Try
                st = doc.Styles(styleName)
            Catch
                Continue For
            End Try
            action(st)
        Next
    End Sub

    ''' <summary>
    ''' WesternTargets 中文档已有的样式，西文字体设为 Times New Roman。
    ''' </summary>
    Private Sub 设置西文TNR(doc As Word.Document)
        对样式(doc, WesternTargets, Sub(st)
                                       ' NameAscii and NameOther cover non-East-Asian text; the
                                       ' style's East Asian font is left unchanged.
                                       st.Font.NameAscii = "Times New Roman"
                                       st.Font.NameOther = "Times New Roman"
                                   End Sub)
    End Sub

End Module
