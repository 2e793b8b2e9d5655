' Provides two user actions that launch outside programs. One opens a fixed text file in Notepad,
' and the other starts the first executable found in a short list of install paths. Both report a
' missing file, or any exception while launching, in a warning message box instead of throwing to
' the caller.
Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms

Module Module9_symbol

    ''' <summary>
    ''' 打开公共用户文件夹里的 symbol.txt
    ''' </summary>
    Public Sub 打开符号txt()
        Try
            ' The location is fixed and shared by every Windows user on the machine, not kept per
            ' user.
            Dim path As String = "C:\Users\Public\EZFormat\symbol.txt"

            ' 1) 检查文件是否存在
            If Not File.Exists(path) Then
                MessageBox.Show("没有找到 symbol.txt：" & path,
                                "提示",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 2) 直接启动记事本打开这个文件（等价于双击 txt）
            '    需要包含路径和文件名，用引号包起来
            Process.Start("notepad.exe", """" & path & """")

        Catch ex As Exception
            MessageBox.Show("打开 symbol.txt 失败：" & ex.Message,
                            "提示",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' 打开 MathType 程序
    ''' </summary>
    Public Sub 打开mathtype()
        ' Nothing is searched beyond the two listed paths, so an install anywhere else counts as
        ' missing.
        Try
            Dim possiblePaths As String() = {
                "C:\Program Files\MathType\MathType.exe",
                "C:\Program Files (x86)\MathType\MathType.exe"
            }

            ' Paths are tried in array order, so the Program Files path wins over Program Files
            ' (x86) when both exist, and only the first match is started.
            For Each p In possiblePaths
                If File.Exists(p) Then
                    Process.Start(p)
                    Exit Sub
                End If
            Next

            ' 都没找到
            MessageBox.Show("没有找到 MathType，请确认已安装。",
                            "提示",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)

        Catch ex As Exception
            ' Failures from Process.Start end up here, for example when the file exists but cannot
            ' be run.
            MessageBox.Show("启动 MathType 失败：" & ex.Message,
                            "提示",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End Try
    End Sub

End Module
