' Copies a picture size from one selection and applies it to the inline pictures of a later
' selection in Word. 图片复制大小 stores width and height in the two module fields, and the three paste
' routines read them, so it must run first; until then both fields hold 0. Each routine takes the
' selection's inline shapes and warns and stops when there are none. It handles each shape in its
' own Try, so one failing picture does not stop the rest. 图片大小还原 ignores the stored size and
' resets pictures to their original scale.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Module Module1_pic
    ' 保存图片的原始宽高
    Public targetWidth As Single
    Public targetHeight As Single

    ' 1. 记录选中图片的大小
    Public Sub 图片复制大小()
        Try
            Dim app As Application = Globals.ThisAddIn.Application
            Dim ils As InlineShapes = app.Selection.InlineShapes
            ' Floating shapes are not in the InlineShapes collection, so a selection holding only
            ' those also gets the warning and nothing changes.
            If ils Is Nothing OrElse ils.Count = 0 Then
                MessageBox.Show("请先选中要调整大小的图片！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim count As Integer = ils.Count
            ' Every selected picture overwrites the stored size, so with several pictures selected
            ' the last one in the collection wins.
            For i As Integer = 1 To count
                Try
                    With ils(i)
                        ' 保存原始大小
                        targetWidth = .Width
                        targetHeight = .Height
                    End With
                Catch
                    ' 忽略单张图片处理异常
                End Try
            Next
        Catch
            ' 忽略整体异常
        End Try
    End Sub
    Public Sub 图片粘贴大小仅高度相同()
        Try
            Dim app As Application = Globals.ThisAddIn.Application
            Dim ils As InlineShapes = app.Selection.InlineShapes
            If ils Is Nothing OrElse ils.Count = 0 Then
                MessageBox.Show("请先选中要调整大小的图片！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 处理所有图片
            Dim count As Integer = ils.Count
            For i As Integer = 1 To count
                Try
                    With ils(i)
                        ' 保持长宽比：等比例缩放 Width 和 Height
                        ' 计算新宽度，保持长宽比
                        .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                        ' Width is computed before Height changes because the formula divides by
                        ' the current height; a 200×100 picture with targetHeight 50 gets width
                        ' 200*50/100 = 100, then height 50, keeping its 2:1 shape.
                        .Width = .Width * targetHeight / .Height
                        .Height = targetHeight
                    End With
                Catch
                    ' 忽略单张图片处理异常
                End Try
            Next
        Catch
            ' 忽略整体异常
        End Try
    End Sub
    Public Sub 图片粘贴大小仅宽度相同()
        Try
            Dim app As Application = Globals.ThisAddIn.Application
            Dim ils As InlineShapes = app.Selection.InlineShapes
            If ils Is Nothing OrElse ils.Count = 0 Then
                MessageBox.Show("请先选中要调整大小的图片！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 处理所有图片
            Dim count As Integer = ils.Count
            For i As Integer = 1 To count
                Try
                    With ils(i)
                        ' 保持长宽比：等比例缩放 Width 和 Height
                        ' 计算新高度，保持长宽比
                        .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                        ' Height is scaled first while .Width still holds the old value: a 300×150
                        ' picture with targetWidth 100 gets height 150*100/300 = 50, then width
                        ' 100.
                        .Height = .Height * targetWidth / .Width
                        .Width = targetWidth
                    End With
                Catch
                    ' 忽略单张图片处理异常
                End Try
            Next
        Catch
            ' 忽略整体异常
        End Try
    End Sub

    ' 2. 调整图片大小至记录的大小（不锁定大小）
    Public Sub 图片粘贴大小()
        Try
            Dim app As Application = Globals.ThisAddIn.Application
            Dim ils As InlineShapes = app.Selection.InlineShapes
            If ils Is Nothing OrElse ils.Count = 0 Then
                MessageBox.Show("请先选中要调整大小的图片！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 处理所有图片
            Dim count As Integer = ils.Count
            For i As Integer = 1 To count
                Try
                    With ils(i)
                        ' 不锁定大小
                        .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoFalse
                        .Width = targetWidth
                        .Height = targetHeight
                    End With
                Catch
                    ' 忽略单张图片处理异常
                End Try
            Next
        Catch
            ' 忽略整体异常
        End Try
    End Sub
    Public Sub 图片大小还原()
        Try
            Dim app As Application = Globals.ThisAddIn.Application
            Dim ils As InlineShapes = app.Selection.InlineShapes
            If ils Is Nothing OrElse ils.Count = 0 Then
                MessageBox.Show("请先选中要调整大小的图片！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 处理所有图片
            Dim count As Integer = ils.Count
            For i As Integer = 1 To count
                Try
                    With ils(i)
                        ' 不锁定大小
                        .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoFalse
                        ' ScaleWidth and ScaleHeight are percentages of the picture's original
                        ' size, so 100 returns it to its native dimensions whatever earlier pastes
                        ' did.
                        .ScaleWidth = 100
                        .ScaleHeight = 100
                    End With
                Catch
                    ' 忽略单张图片处理异常
                End Try
            Next
        Catch
            ' 忽略整体异常
        End Try
    End Sub

End Module
