' One-click font commands, each of which changes the font of Word's current selection and reports
' any failure in a warning box. The methods are independent of each other. Each reaches the
' running Word instance through Globals.ThisAddIn, assigns font names, and turns an exception into
' a message showing its text instead of passing it on.
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

Module Module5_Font
    Public Sub FontRoman()
        Try
            ' Only Name is set here, while the other methods set NameFarEast, the font Word uses
            ' for East Asian characters.
            Globals.ThisAddIn.Application.Selection.Font.Name = "Times New Roman"
        Catch ex As Exception
            MessageBox.Show("设置字体失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' Setting NameFarEast alone leaves the font of Latin characters in the selection as it was.
    ''' </summary>
    Public Sub Font宋体()
        Try
            Globals.ThisAddIn.Application.Selection.Font.NameFarEast = "宋体"
        Catch ex As Exception
            MessageBox.Show("设置字体失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    Public Sub Font宋体和Roman()
        Try
            ' Both names go to the same Font object, giving Latin characters Times New Roman and
            ' East Asian ones 宋体. If the first assignment throws, the second never runs.
            With Globals.ThisAddIn.Application.Selection.Font
                .NameAscii = "Times New Roman"
                .NameFarEast = "宋体"
            End With
        Catch ex As Exception
            MessageBox.Show("设置字体失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    Public Sub Font黑体()
        Try
            Globals.ThisAddIn.Application.Selection.Font.NameFarEast = "黑体"
        Catch ex As Exception
            MessageBox.Show("设置字体失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    Public Sub Font仿宋()
        Try
            Globals.ThisAddIn.Application.Selection.Font.NameFarEast = "仿宋"
        Catch ex As Exception
            MessageBox.Show("设置字体失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    Public Sub Font楷体()
        Try
            Globals.ThisAddIn.Application.Selection.Font.NameFarEast = "楷体"
        Catch ex As Exception
            MessageBox.Show("设置字体失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    Public Sub Font仿宋GB2312()
        Try
            Globals.ThisAddIn.Application.Selection.Font.NameFarEast = "仿宋_GB2312"
        Catch ex As Exception
            MessageBox.Show("设置字体失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    Public Sub Font方正仿宋GBK()
        Try
            Globals.ThisAddIn.Application.Selection.Font.NameFarEast = "方正仿宋_GBK"
        Catch ex As Exception
            MessageBox.Show("设置字体失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Module
