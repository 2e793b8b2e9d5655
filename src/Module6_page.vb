' Switches display settings of the active Word document: a light green page background or none,
' and whether spelling and grammar errors are underlined. Each sub fetches ActiveDocument itself,
' so no state is shared between them. Any failure, such as having no document open, is caught and
' shown as a warning box.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Core
Imports System.Windows.Forms

Public Module Module6_page
    Public Sub 背景绿色()
        Try
            Dim app As Word.Application = Globals.ThisAddIn.Application
            Dim doc As Document = app.ActiveDocument

            ' Page color is only drawn when backgrounds are displayed, so this is turned on before
            ' the fill is set.
            doc.ActiveWindow.View.DisplayBackgrounds = True

            With doc.Background.Fill
                .Visible = MsoTriState.msoTrue
                .Solid()
                .ForeColor.RGB = RGB(204, 232, 204)
            End With

            ' Print layout is chosen so the new page color is visible right away.
            app.ActiveWindow.View.Type = WdViewType.wdPrintView
        Catch ex As Exception
            MessageBox.Show("设置背景失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Public Sub 背景白色()
        Try
            Dim doc As Document = Globals.ThisAddIn.Application.ActiveDocument
            ' Hides the fill rather than painting it white; the fill color, background display and
            ' view stay as they were.
            doc.Background.Fill.Visible = MsoTriState.msoFalse
        Catch ex As Exception
            MessageBox.Show("取消背景失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Public Sub 取消校对()
        Try
            Dim doc As Document = Globals.ThisAddIn.Application.ActiveDocument
            ' These flags only control whether errors are underlined on screen.
            doc.ShowSpellingErrors = False
            doc.ShowGrammaticalErrors = False
        Catch ex As Exception
            MessageBox.Show("关闭校对失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Public Sub 校对检查()
        Try
            Dim doc As Document = Globals.ThisAddIn.Application.ActiveDocument
            doc.ShowSpellingErrors = True
            doc.ShowGrammaticalErrors = True
        Catch ex As Exception
            MessageBox.Show("开启校对失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Module
