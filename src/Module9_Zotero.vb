' Sends integration commands for the active Word document to a running Zotero client through a
' WM_COPYDATA window message. Each public wrapper passes a command name to ZoteroCommand, which
' first calls FindZoteroWindow; that routine and EnumWindowsCallback fill the shared module fields
' ZotWnd and IsZotero7. ZoteroCommand then picks the text encoding and tag from IsZotero7 and
' names the document by its full path. If the send reports access denied, the same arguments are
' given to a newly started zotero.exe.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Office.Interop.Word

Public Module Module9_Zotero

    ' --------------------------- 声明 ---------------------------
    <StructLayout(LayoutKind.Sequential)>
    Private Structure COPYDATASTRUCT
        ''' <summary>
        ''' Mirrors the Win32 COPYDATASTRUCT in sequential layout: dwData is a tag the receiver
        ''' reads (1 or 2 here), cbData the byte count of the block at lpData.
        ''' </summary>
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ''' <summary>
    ''' With WM_COPYDATA, Windows copies the described block into the receiving process, so the
    ''' pointer only has to stay valid during SendMessage.
    ''' </summary>
    Private Const WM_COPYDATA As UInt32 = &H4A
    Private Declare Function FindWindow Lib "user32.dll" ( _
                                 lpClassName As String, lpWindowName As String) As IntPtr
    Private Declare Function FindWindowEx Lib "user32.dll" ( _
            hWnd1 As IntPtr, hWnd2 As IntPtr, lpsz1 As String, lpsz2 As String) As IntPtr
    Private Declare Function SendMessage Lib "user32.dll" ( _
                hWnd As IntPtr, Msg As UInt32, wParam As IntPtr, lParam As IntPtr) As IntPtr
    Private Declare Function SetForegroundWindow Lib "user32.dll" ( _
                                 hWnd As IntPtr) As Boolean
    ''' <summary>
    ''' Callback type for EnumThreadWindows; returning False stops the enumeration.
    ''' </summary>
    Private Delegate Function EnumThreadWndProc(hWnd As IntPtr, lParam As IntPtr) As Boolean
    Private Declare Function EnumThreadWindows Lib "user32.dll" ( _
            dwThreadId As UInteger, lpfn As EnumThreadWndProc, lParam As IntPtr) As Boolean
    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" ( _
            hWnd As IntPtr, lpdwProcessId As IntPtr) As UInteger
    Private Declare Function GetClassName Lib "user32.dll" (
    hWnd As IntPtr, lpClassName As StringBuilder, nMaxCount As Integer) As Integer

    ''' <summary>
    ''' Set by FindZoteroWindow and EnumWindowsCallback on each command and read right afterwards by
    ''' ZoteroCommand; IntPtr.Zero means no window was found.
    ''' </summary>
    Private ZotWnd As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' True selects the UTF-16 payload with tag 2. It is also left True when neither window search
    ''' succeeds, but ZoteroCommand stops before reading it then.
    ''' </summary>
    Private IsZotero7 As Boolean = False

    ' --------------------------- 外部命令 ---------------------------
    Public Sub ZoteroInsertCitation()
        ' Each wrapper fixes only the command name and whether the Zotero window is raised;
        ' refresh, removeCodes and addBibliography run without raising it.
        ZoteroCommand("addCitation", True)
    End Sub
    Public Sub ZoteroInsertBibliography()
        ZoteroCommand("addBibliography", False)
    End Sub
    Public Sub ZoteroEditCitation()
        ZoteroCommand("editCitation", True)
    End Sub
    Public Sub ZoteroEditBibliography()
        ZoteroCommand("editBibliography", True)
    End Sub
    Public Sub ZoteroAddEditCitation()
        ZoteroCommand("addEditCitation", True)
    End Sub
    Public Sub ZoteroAddNote()
        ZoteroCommand("addNote", True)
    End Sub
    Public Sub ZoteroAddAnnotation()
        ZoteroCommand("addAnnotation", True)
    End Sub
    Public Sub ZoteroAddEditBibliography()
        ZoteroCommand("addEditBibliography", True)
    End Sub
    Public Sub ZoteroSetDocPrefs()
        ZoteroCommand("setDocPrefs", True)
    End Sub
    Public Sub ZoteroRefresh()
        ZoteroCommand("refresh", False)
    End Sub
    Public Sub ZoteroRemoveCodes()
        ZoteroCommand("removeCodes", False)
    End Sub

    ' --------------------------- 核心函数 ---------------------------
    ''' <summary> 发送命令到 Zotero 客户端 </summary>
    ''' <param name="cmd">命令过程名称</param>
    ''' <param name="bringToFront">是否显示 Zotero 窗口</param>
    Public Sub ZoteroCommand(cmd As String, bringToFront As Boolean)
        Try
            ' 寻找 Zotero 客户端窗口
            FindZoteroWindow()
            ' The lookup runs on every call, so a Zotero client started or restarted after Word is
            ' still found.
            If ZotWnd = IntPtr.Zero Then
                ' 没有找到窗口
                MessageBox.Show("Word could not communicate with Zotero. " &
                    "Please ensure Zotero is running and try again.",
                    "Zotero", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' 如果指定则窗口显示 Zotero 窗口
            If bringToFront Then
                SetForegroundWindow(ZotWnd)
            End If

            ' 准备命令信息
            Dim iApp As Application = Globals.ThisAddIn.Application
            Dim iDoc As Document = iApp.ActiveDocument
            Dim iDocPath As String

            ' 获取路径并进行转义
            If Not String.IsNullOrEmpty(iDoc.Path) Then
                ' A saved document is named by folder plus file name; when Path is empty only the
                ' name is sent.
                iDocPath = iDoc.Path & System.IO.Path.DirectorySeparatorChar & iDoc.Name
            Else
                iDocPath = iDoc.Name
            End If

            iDocPath = iDocPath.Replace("""", """""")
            ' 双引号替换成两个双引号，文字仍然是一个双引号

            Dim iDocVersion As String = "1"

            ' 发送命令到 Zotero 客户端
            Dim cmdInfo As String = "-silent -ZoteroIntegrationAgent WinWord " +
                "-ZoteroIntegrationCommand " & cmd & " -ZoteroIntegrationDocument """ +
                iDocPath & """ -ZoteroIntegrationTemplateVersion " & iDocVersion
            ' The text after the NUL character is handled per version below: the Zotero 7 branch
            ' removes only the NUL, so the folder text follows the version number directly, while
            ' the older branch drops everything from the NUL on.
            Dim zcmdInfo As String = "zotero.exe " & cmdInfo & vbNullChar & "C:\"    ' 调用命令

            Dim CDS As COPYDATASTRUCT
            CDS = New COPYDATASTRUCT
            Dim zcmdBytes() As Byte
            If IsZotero7 Then
                ' Zotero 7 使用 Unicode
                Dim commandText As String = zcmdInfo.Replace(ControlChars.NullChar.ToString, "")
                ' The whole string goes out as UTF-16 with no terminator, so a command of n
                ' characters gives cbData of 2n bytes.
                zcmdBytes = Encoding.Unicode.GetBytes(commandText)
                CDS.dwData = New IntPtr(2)
                CDS.cbData = zcmdBytes.Length
            Else
                ' Zotero 5 及更低版本使用 UTF-8
                ' 命令行需要形式 "<命令>\0<路径>"
                ' 见 https://github.com/zotero/zotero/blob/alpha/chrome/content/zotero/xpcom/integration.js
                Dim commandText As String
                Dim termination As Integer = zcmdInfo.IndexOf(ControlChars.NullChar)
                If termination >= 0 Then
                    commandText = zcmdInfo.Substring(0, termination)
                Else
                    commandText = zcmdInfo
                End If
                ' Only the text before the NUL is sent, as UTF-8 with a NUL terminator that is
                ' counted in cbData.
                zcmdBytes = Encoding.UTF8.GetBytes(commandText & vbNullChar)
                CDS.dwData = New IntPtr(1)
                CDS.cbData = zcmdBytes.Length
            End If

            Dim ret As Integer = 0
            ' The byte array is pinned so its address stays fixed while the receiver's copy is
            ' made. lpData is set before CDS is pinned, because pinning boxes a copy of the
            ' structure and later changes to the local would not reach it.
            Dim gh As GCHandle = GCHandle.Alloc(zcmdBytes, GCHandleType.Pinned)
            Dim cdsHandle As GCHandle = Nothing
            Try
                CDS.lpData = gh.AddrOfPinnedObject()
                cdsHandle = GCHandle.Alloc(CDS, GCHandleType.Pinned)
                SendMessage(ZotWnd, WM_COPYDATA, IntPtr.Zero, cdsHandle.AddrOfPinnedObject())
                ' Read immediately after SendMessage so no other call replaces the error code.
                ret = Marshal.GetLastWin32Error()
            Finally
                ' cdsHandle stays unallocated if pinning failed, so it is freed only when
                ' allocated; both handles are released even when the send throws.
                If cdsHandle.IsAllocated Then
                    cdsHandle.Free()
                End If
                gh.Free()
            End Try

            ' BUG-FIX: 对于 Windows Vista
            ' Code from GetLastWin32Error() function
            Const ACCESS_DENIED As Integer = 5
            ' On error code 5, the same arguments go to a new zotero.exe started from the Program
            ' Files folder, or else from Program Files (x86); if neither file exists nothing more
            ' happens and no message is shown.
            If (ret) = ACCESS_DENIED Then
                ' small bug in Zotero - will surface if Word is open while Zotero
                ' is using setDocumentData or other API requiring document modifications
                ' (see http://forums.zotero.org/discussion/19047/gcb-only-picks-some-of-luhmanns-books/
                '       #Item_74)
                ' Most likely the Zotero process is holding this PC resource.
                ' So...
                ' Load a new instance Zotero subprocess, instructing it to communicate the
                ' intenal IPC instructions back to the original ZotWnd window process
                Dim zoterox64 As String = "C:\Program Files\Zotero\zotero.exe"
                Dim zoterox86 As String = "C:\Program Files (x86)\Zotero\zotero.exe"
                If System.IO.File.Exists(zoterox64) Then
                    Process.Start(zoterox64, cmdInfo)
                ElseIf System.IO.File.Exists(zoterox86) Then
                    Process.Start(zoterox86, cmdInfo)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Zotero 命令执行失败：" & ex.Message, "Zotero",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

    End Sub

    ' --------------------------- 辅助函数 ---------------------------
    ''' <summary> 寻找 Zotero 客户端窗口 </summary>
    Private Sub FindZoteroWindow()
        ' 检查 Zotero 客户端
        ZotWnd = IntPtr.Zero
        ' State is reset first so a window from an earlier call is never reused. A top-level
        ' window of class ZoteroMessageWindow means an older client and leaves IsZotero7 False.
        IsZotero7 = False
        ' 尝试寻找 Zotero 5 或更低版本
        ZotWnd = FindWindow("ZoteroMessageWindow", Nothing)
        If ZotWnd <> IntPtr.Zero Then
            Exit Sub
        End If
        ' 如果未找到，尝试寻找 Zotero 7
        ' 获取所有 Firefox 窗口
        IsZotero7 = True
        ' Each top-level MozillaWindowClass window is visited in turn, FindWindowEx continuing
        ' after the previous one, and every window of its creating thread is passed to
        ' EnumWindowsCallback until that callback stores a match.
        Dim FFWnd As IntPtr = FindWindow("MozillaWindowClass", Nothing)
        ' 遍历窗口直到找到正确的
        Do While FFWnd <> IntPtr.Zero
            ' 获取创建窗口的线程 ID
            Dim iThreadID As UInteger = GetWindowThreadProcessId(FFWnd, IntPtr.Zero)
            ' 枚举该线程创建的所有窗口
            EnumThreadWindows(iThreadID, AddressOf EnumWindowsCallback, IntPtr.Zero)
            ' 如果找到则返回
            If ZotWnd <> IntPtr.Zero Then
                Exit Sub
            End If
            ' 获取下一个窗口
            FFWnd = FindWindowEx(IntPtr.Zero, FFWnd, "MozillaWindowClass", Nothing)
        Loop
    End Sub

    ''' <summary> 枚举窗口时的回调函数 </summary>
    Private Function EnumWindowsCallback(hWnd As IntPtr, lParam As IntPtr) As Boolean
        ' Accepts a window whose class name contains both Mozilla_zotero_ and RemoteWindow, in
        ' either order since the second search starts from the beginning, stores it in ZotWnd and
        ' returns False to stop enumeration. The name is read into a 256-character buffer capped
        ' at 255 characters, and a zero result gives an empty name that matches nothing. lParam is
        ' not used.
        Dim sb As StringBuilder = New StringBuilder(256)
        Dim length As Integer = GetClassName(hWnd, sb, 255)
        Dim className As String = sb.ToString(0, System.Math.Max(length, 0))
        Dim index As Integer

        '寻找开头
        index = className.IndexOf("Mozilla_zotero_", System.StringComparison.Ordinal)

        '如果找到开头
        If index >= 0 Then
            '寻找消息窗口
            index = className.IndexOf("RemoteWindow", System.StringComparison.Ordinal)
            If index >= 0 Then
                '找到窗口，终止枚举
                ZotWnd = hWnd
                '返回假以终止枚举
                Return False
            End If
        End If
        Return True
    End Function

End Module
