' Supplies the Word ribbon for the add-in. Its XML comes from an embedded resource, most button
' callbacks pass straight to formatting, caption, bookmark, font and template routines defined
' elsewhere, and two ad slots plus a group title are filled from shared fields. Ribbon_Load first
' fills those fields from cache files in a local folder. A one-shot timer then starts a background
' sync that downloads fresh images, two config texts and the title, overwrites the cache files,
' updates the fields and invalidates the ribbon so its getter callbacks run again. All of this
' state is shared, and _fileLock serialises cache-file writes and bitmap dictionary updates.
Imports System.Reflection
Imports Office = Microsoft.Office.Core
Imports Word = Microsoft.Office.Interop.Word
Imports System.Net
Imports System.Diagnostics
Imports System.IO
Imports System.Drawing
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Threading.Tasks
Imports System.Windows.Forms
''' <summary>
''' Office calls the callbacks named in the ribbon XML through COM late binding, so the class has to
''' be COM-visible.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class iwordRibbon
    Implements Office.IRibbonExtensibility
    ''' <summary>
    ''' Set by Ribbon_Load and Nothing before that, so refresh requests made earlier are skipped
    ''' instead of failing.
    ''' </summary>
    Private Shared _ribbonUi As Office.IRibbonUI ' 用于刷新UI

    ' ==============================================================================
    ' 广告位配置区域
    ' ==============================================================================
    ' 图片广告URL和组标题URL保持硬编码，标签文本/链接地址从txt读取

    Private Const AdImageUrl As String = "https://ads.vendor.example/txt/1.png"
    Private Const AdImageUrl2 As String = "https://ads.vendor.example/txt/2.png"
    ''' <summary>
    ''' Each config text is read by ParseConfigText as up to four lines: label, click URL, screentip
    ''' and supertip.
    ''' </summary>
    Private Const AdConfigUrl1 As String = "https://ads.vendor.example/txt/1.txt"
    Private Const AdConfigUrl2 As String = "https://ads.vendor.example/txt/2.txt"
    Private Const AdTitleUrl As String = "https://ads.vendor.example/txt/title.txt"

    ' 本地缓存路径
    Private Shared ReadOnly BaseFolder As String = GetSafeLocalFolder()
    ''' <summary>
    ''' Shared initializers run in declaration order, so BaseFolder must stay above these paths;
    ''' otherwise Path.Combine would receive Nothing and type initialization would throw.
    ''' </summary>
    Private Shared ReadOnly LocalImage1 As String = Path.Combine(BaseFolder, "1.png")
    Private Shared ReadOnly LocalImage2 As String = Path.Combine(BaseFolder, "2.png")
    Private Shared ReadOnly LocalConfig1 As String = Path.Combine(BaseFolder, "1.txt")
    Private Shared ReadOnly LocalConfig2 As String = Path.Combine(BaseFolder, "2.txt")
    Private Shared ReadOnly LocalTitlePath As String = Path.Combine(BaseFolder, "title.txt")

    ' 动态配置变量（默认值）
    Private Shared _adGroupTitle As String = "精选推荐"      ' ← 初始值
    ''' <summary>
    ''' These defaults stay on screen until a local or downloaded config replaces them;
    ''' ParseConfigText overwrites only with non-empty values, so a partial config keeps the
    ''' remaining defaults.
    ''' </summary>
    Private Shared _adLabelText1 As String = "合作推荐"
    Private Shared _adLabelText2 As String = "虚位以待"

    ''' <summary>
    ''' These click targets are replaced only by URLs that pass IsWebUrl.
    ''' </summary>
    Private Shared _adClickUrl1 As String = "https://www.vendor.example"
    Private Shared _adClickUrl2 As String = "https://www.vendor.example"

    ' 鼠标悬停提示框文字
    Private Shared _adScreentip1 As String = "点击访问"
    Private Shared _adSupertip1 As String = "打开页面"
    Private Shared _adScreentip2 As String = "点击访问"
    Private Shared _adSupertip2 As String = "打开页面"


    ' ✅ 广告缓存：使用Dictionary管理多个广告位
    Private Shared _adCaches As New Dictionary(Of String, Bitmap)
    ''' <summary>
    ''' Built once during type initialization and returned for any image id that has no entry in
    ''' _adCaches yet.
    ''' </summary>
    Private Shared _placeholder As Bitmap = CreatePlaceholder()
    ''' <summary>
    ''' One lock covers both the cache-file writes and the _adCaches assignments, whether they come
    ''' from the local loader or from the background downloads.
    ''' </summary>
    Private Shared ReadOnly _fileLock As New Object()
    Private Shared ReadOnly _logLock As New Object()

    ''' <summary>
    ''' The ribbon reference is stored first so that the RefreshUI calls made by the local image
    ''' loads can invalidate it. Cached files are read before any network work, so the previous
    ''' content shows without waiting for downloads.
    ''' </summary>
    Public Sub Ribbon_Load(ribbonUI As Office.IRibbonUI)
        _ribbonUi = ribbonUI
        LoadLocalTitle()                    ' 启动时优先加载本地 title.txt
        LoadLocalConfig(1)                   ' 启动时优先加载本地配置
        LoadLocalConfig(2)
        LoadLocalImage(1, LocalImage1, "AdBanner")    ' 优先本地图片
        LoadLocalImage(2, LocalImage2, "AdBanner2")

        ' A Windows Forms timer ticks on the thread that created it, so the sync starts on that
        ' thread about one second after load instead of inside the load callback.
        Dim timer As New System.Windows.Forms.Timer()
        timer.Interval = 1000  ' 1秒后开始同步，避免阻塞加载
        AddHandler timer.Tick, Sub()
                                   ' Stopping and disposing inside the handler make the timer fire
                                   ' once, so each load runs the sync exactly once.
                                   timer.Stop()
                                   timer.Dispose()
                                   SyncFilesFromServer()   ' ← 只用这一个函数，处理所有图片和配置
                               End Sub
        timer.Start()
    End Sub

    ' ==============================================================================
    ' 启动时优先加载本地 title.txt
    ' ==============================================================================
    Private Shared Sub LoadLocalTitle()
        ' The title is trimmed. A missing or empty file keeps the current title, and read errors
        ' are only passed to WriteAdLog.
        Try
            If File.Exists(LocalTitlePath) Then
                Dim titleText As String = File.ReadAllText(LocalTitlePath).Trim()
                If Not String.IsNullOrEmpty(titleText) Then
                    _adGroupTitle = titleText
                    WriteAdLog("组标题从本地加载成功: " & titleText)
                End If
            End If
        Catch ex As Exception
            WriteAdLog("本地组标题读取失败: " & ex.Message)
        End Try
    End Sub

    ' ==============================================================================
    ' 加载本地图片 display 优先
    ' ==============================================================================
    Private Shared Sub LoadLocalImage(index As Integer, path As String, imageId As String)
        ' Without a cache file the slot keeps showing the placeholder until a download succeeds.
        If Not File.Exists(path) Then Exit Sub
        Try
            ' FileShare.ReadWrite lets this read open the file even while another handle holds it
            ' for writing.
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using img As Image = Image.FromStream(fs)
                    SyncLock _fileLock
                        ' An image loaded from a stream depends on that stream, so a resized 64x32
                        ' copy is stored before the stream closes; any earlier bitmap under the
                        ' same key is replaced.
                        _adCaches(imageId) = New Bitmap(img, 64, 32)
                    End SyncLock
                End Using
            End Using
            WriteAdLog(imageId & " 本地图片加载成功")
            ' index 表示第几个广告位（1或2）
            RefreshUI(index)
        Catch ex As Exception
            WriteAdLog(imageId & " 本地图片加载失败: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub LoadLocalConfig(index As Integer)
        ' Any index other than 1 selects the second slot's file.
        Dim path = If(index = 1, LocalConfig1, LocalConfig2)
        If File.Exists(path) Then
            Try
                Dim text = File.ReadAllText(path)
                ParseConfigText(text, index)
                WriteAdLog("配置" & index & " 从本地加载成功")
            Catch ex As Exception
                WriteAdLog("配置" & index & " 本地读取失败: " & ex.Message)
            End Try
        End If
    End Sub

    ' ==============================================================================
    ' 启动时同步文件
    ' ==============================================================================
    Private Shared Async Sub SyncFilesFromServer()
        ' As an Async Sub this returns to the timer at its first Await. The five steps run one
        ' after another, and each step catches its own errors, so a failed image download does not
        ' stop the config and title downloads that follow.
        WriteAdLog("开始后台静默同步网络文件...")
        Await DownloadFileToLocalAsync(AdImageUrl, LocalImage1, "AdBanner", 1)
        Await DownloadFileToLocalAsync(AdImageUrl2, LocalImage2, "AdBanner2", 2)
        Await DownloadTextToLocalAsync(AdConfigUrl1, LocalConfig1, 1)
        Await DownloadTextToLocalAsync(AdConfigUrl2, LocalConfig2, 2)
        Await DownloadTitleToLocalAsync()
        WriteAdLog("后台同步任务结束")
    End Sub

    ' ==============================================================================
    ' 下载组标题，强制覆盖本地 title.txt
    ' ==============================================================================
    Private Shared Async Function DownloadTitleToLocalAsync() As Task
        Try
            Dim titleText As String = ""
            Using client As New WebClient()
                client.Headers("User-Agent") = "Mozilla/5.0"
                ' The tick count makes every request URL unique, so HTTP caches cannot return an
                ' old title; image downloads do not add this parameter.
                titleText = Await client.DownloadStringTaskAsync(AdTitleUrl & "?t=" & DateTime.Now.Ticks.ToString())
            End Using

            titleText = titleText.Trim()
            ' A blank or whitespace-only response leaves both the local file and the current title
            ' unchanged.
            If Not String.IsNullOrWhiteSpace(titleText) Then
                SyncLock _fileLock
                    File.WriteAllText(LocalTitlePath, titleText)
                End SyncLock
                _adGroupTitle = titleText
                WriteAdLog("组标题网络更新成功并写入本地: " & titleText)
                ' This invalidates directly rather than through RefreshUI. An exception here falls
                ' into the Catch after the file and field have already been updated.
                If _ribbonUi IsNot Nothing Then _ribbonUi.Invalidate()
            End If
        Catch ex As Exception
            WriteAdLog("组标题网络同步失败（继续使用本地文本）: " & ex.Message)
        End Try
    End Function

    ' ==============================================================================
    ' 下载图片到本地文件
    ' ==============================================================================
    Private Shared Async Function DownloadFileToLocalAsync(url As String, localPath As String, imageId As String, index As Integer) As Task
        Try
            Dim bytes As Byte() = Nothing
            Using client As New WebClient()
                client.Headers("User-Agent") = "Mozilla/5.0"
                bytes = Await client.DownloadDataTaskAsync(url)
            End Using

            ' An empty response leaves both the local file and the cache unchanged.
            If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
                SyncLock _fileLock
                    File.WriteAllBytes(localPath, bytes)
                End SyncLock

                ' The file is written before decoding. Bytes that fail to decode therefore still
                ' replace the local file, while the Catch leaves the previous bitmap in the cache.
                Dim newBmp = Await BytesToBitmapAsync(bytes)

                ' ✅ 使用imageId作为Key，支持多广告位
                SyncLock _fileLock
                    ' The new bitmap replaces the entry under the slot's key, and RefreshUI then
                    ' makes Office fetch it through LoadAdImage.
                    _adCaches(imageId) = newBmp
                End SyncLock

                RefreshUI(index)
                WriteAdLog(imageId & " 网络更新成功并写入本地")
            End If
        Catch ex As Exception
            WriteAdLog(imageId & " 网络同步失败（继续使用本地图片）: " & ex.Message)
        End Try
    End Function

    ' ==============================================================================
    ' 下载文本配置文件
    ' ==============================================================================
    Private Shared Async Function DownloadTextToLocalAsync(url As String, localPath As String, index As Integer) As Task
        Try
            Dim text As String = ""
            Using client As New WebClient()
                client.Headers("User-Agent") = "Mozilla/5.0"
                ' 加时间戳查询参数防止缓存（与标题同步逻辑一致）
                text = Await client.DownloadStringTaskAsync(url & "?t=" & DateTime.Now.Ticks.ToString())
            End Using

            ' Whitespace-only text is ignored, so the cached config and current values survive an
            ' empty server response.
            If Not String.IsNullOrWhiteSpace(text) Then
                SyncLock _fileLock
                    File.WriteAllText(localPath, text)
                End SyncLock
                ' The downloaded text goes through the same parser as the local file, so both
                ' sources behave the same way.
                ParseConfigText(text, index)
                RefreshUI(index)      ' 通知 Ribbon 刷新
                WriteAdLog("配置" & index & " 网络更新成功并写入本地")
            End If
        Catch ex As Exception
            WriteAdLog("配置" & index & " 网络同步失败（继续使用本地文本）: " & ex.Message)
        End Try
    End Function

    ' ==============================================================================
    ' 解析配置 txt
    ' ==============================================================================
    Private Shared Sub ParseConfigText(text As String, index As Integer)
        Dim lines = text.Replace(vbCrLf, vbLf).Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Text with no non-empty lines changes nothing.
        If lines.Length > 0 Then
            Dim label = lines(0).Trim()
            ' Missing lines give empty strings, which the checks below treat as "keep the previous
            ' value".
            Dim url = If(lines.Length > 1, lines(1).Trim(), "")
            Dim screentip = If(lines.Length > 2, lines(2).Trim(), "")
            Dim supertip = If(lines.Length > 3, lines(3).Trim(), "")

            If index = 1 Then
                If Not String.IsNullOrEmpty(label) Then _adLabelText1 = label
                ' A URL that fails IsWebUrl is ignored, and the previous click target stays in
                ' place.
                If Not String.IsNullOrEmpty(url) AndAlso IsWebUrl(url) Then _adClickUrl1 = url
                If Not String.IsNullOrEmpty(screentip) Then _adScreentip1 = screentip
                If Not String.IsNullOrEmpty(supertip) Then _adSupertip1 = supertip
            Else
                If Not String.IsNullOrEmpty(label) Then _adLabelText2 = label
                If Not String.IsNullOrEmpty(url) AndAlso IsWebUrl(url) Then _adClickUrl2 = url
                If Not String.IsNullOrEmpty(screentip) Then _adScreentip2 = screentip
                If Not String.IsNullOrEmpty(supertip) Then _adSupertip2 = supertip
            End If
        End If
    End Sub

    Private Shared Function IsWebUrl(url As String) As Boolean
        Dim parsed As Uri = Nothing
        ' Only absolute http or https URIs pass. A bare host name with no scheme fails TryCreate
        ' as absolute, and an ftp address fails the scheme test.
        Return Uri.TryCreate(url, UriKind.Absolute, parsed) AndAlso
            (parsed.Scheme = Uri.UriSchemeHttp OrElse parsed.Scheme = Uri.UriSchemeHttps)
    End Function

    ' ==============================================================================
    ' 刷新 Ribbon 显示
    ' ==============================================================================
    Private Shared Sub RefreshUI(index As Integer)
        ' Invalidating the whole ribbon makes Office call every getter and image callback again.
        ' Exceptions from Invalidate are swallowed, so a failed refresh never aborts the download
        ' or load that asked for it.
        If _ribbonUi IsNot Nothing Then
            Try
                _ribbonUi.Invalidate()   ' 刷新整个 Ribbon UI
            Catch
            End Try
        End If
    End Sub

    ' ✅ 组标题 - 动态从变量读取
    Public Function GetGroupAdLabel(control As Office.IRibbonControl) As String
        ' Read again on each invalidation, so a title updated by the sync appears after the next
        ' refresh.
        Return _adGroupTitle
    End Function
    ''' <summary>
    ''' Keys filled by this class are "AdBanner" and "AdBanner2"; any other id, or a slot not yet
    ''' loaded, gets the shared placeholder.
    ''' </summary>
    Public Function LoadAdImage(imageId As String) As Bitmap
        ' ✅ 从缓存读取指定ID的图片
        If _adCaches.ContainsKey(imageId) Then
            Return _adCaches(imageId)
        Else
            Return _placeholder
        End If
    End Function
    Public Sub OpenAdLink(control As Office.IRibbonControl)
        Try
            ' The stored URL is handed to Process.Start. Only the default or a value that passed
            ' IsWebUrl can reach this call, and any failure is passed to WriteAdLog.
            Process.Start(_adClickUrl1)
        Catch ex As Exception
            WriteAdLog("打开链接失败: " & ex.Message)
        End Try
    End Sub
    Public Sub OpenAdLink2(control As Office.IRibbonControl)
        Try
            ' Same as OpenAdLink, but for the second slot's URL.
            Process.Start(_adClickUrl2)
        Catch ex As Exception
            WriteAdLog("打开链接失败: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' These getters return the shared fields as they stand. The fields change only through
    ''' ParseConfigText, so calls between two invalidations return the same text.
    ''' </summary>
    Public Function GetAdLabel1(control As Office.IRibbonControl) As String
        Return _adLabelText1  ' 返回当前标签文本
    End Function
    Public Function GetAdLabel2(control As Office.IRibbonControl) As String
        Return _adLabelText2
    End Function
    Public Function GetScreentip1(control As Office.IRibbonControl) As String
        Return _adScreentip1
    End Function
    Public Function GetSupertip1(control As Office.IRibbonControl) As String
        Return _adSupertip1
    End Function
    Public Function GetScreentip2(control As Office.IRibbonControl) As String
        Return _adScreentip2
    End Function
    Public Function GetSupertip2(control As Office.IRibbonControl) As String
        Return _adSupertip2
    End Function
    ' ==============================================================================
    ' 辅助函数：将字节数组转换为 Bitmap（异步执行避免阻塞UI）
    ' ==============================================================================
    Private Shared Function BytesToBitmapAsync(bytes As Byte()) As Task(Of Bitmap)
        ' Decoding and resizing run on the thread pool through Task.Run, and the caller awaits the
        ' result.
        Return Task.Run(Function()
                            Using ms As New MemoryStream(bytes)
                                Using img As Image = Image.FromStream(ms)
                                    ' The target is always 64x32, whatever the source's shape; a
                                    ' 200x200 image is scaled by 0.32 horizontally and 0.16
                                    ' vertically.
                                    Dim bmp As New Bitmap(64, 32)
                                    Using g As Graphics = Graphics.FromImage(bmp)
                                        ' High-quality bicubic and pixel-offset settings apply
                                        ' only to downloaded images; the local loader uses
                                        ' Bitmap's resizing constructor instead.
                                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                                        g.PixelOffsetMode = PixelOffsetMode.HighQuality
                                        g.DrawImage(img, New Rectangle(0, 0, 64, 32))
                                    End Using
                                    ' The pixels were drawn into bmp, so it stays valid after the
                                    ' source image and stream are disposed.
                                    Return bmp
                                End Using
                            End Using
                        End Function)
    End Function
    Private Shared Function CreatePlaceholder() As Bitmap
        Dim bmp As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            Using pen As New Pen(Color.LightGray, 1)
                ' With a 1-pixel pen, a rectangle from 0,0 to 31,31 outlines the outermost pixels
                ' of the 32x32 bitmap.
                g.DrawRectangle(pen, 0, 0, 31, 31)
            End Using
        End Using
        Return bmp
    End Function
    ''' <summary>
    ''' Picks the cache folder once, when the type is initialised; every local path above is built
    ''' from the result.
    ''' </summary>
    Private Shared Function GetSafeLocalFolder() As String
        ' 优先使用公共用户目录下的文件夹
        Dim folder = "C:\Users\Public\EZFormat"
        Try
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            ' 测试是否可写
            Dim test = Path.Combine(folder, "test.tmp")
            ' Writing and deleting a probe file tests that the folder is writable. A failure to
            ' create the folder or to write sends control to the fallback.
            File.WriteAllText(test, "test")
            File.Delete(test)
            Return folder
        Catch
            ' 失败则降级使用
            Dim fallback = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "EZFormat")
            ' Errors creating the fallback folder are not caught here, so they surface from the
            ' shared field initializer.
            If Not Directory.Exists(fallback) Then Directory.CreateDirectory(fallback)
            Return fallback
        End Try
    End Function
    ''' <summary>
    ''' Any exception inside the Try is swallowed, so callers never fail because of logging.
    ''' </summary>
    Private Shared Sub WriteAdLog(msg As String)
        Try
        Catch
            ' 日志写入失败静默忽略，不影响主功能
        End Try
    End Sub

    ' ============================================================
    ' “关于”按钮回调
    ' ============================================================

    Public Sub OpenAdLauncher(control As Office.IRibbonControl)
        ' Shows the about text in a message box, and any exception is silenced.
        Try
            Dim content As String = "我们承诺 EZFormat 插件永久免费使用！" & vbCrLf & vbCrLf &
                                    "我们期待与您的交流与合作！" & vbCrLf & vbCrLf &
                                    "联系方式" & vbCrLf &
                                    "邮箱：contact@vendor.example" & vbCrLf &
                                    "微信：vendor_contact" & vbCrLf &
                                    "QQ：10000000" & vbCrLf & vbCrLf &
                                    "更多软件下载及相关咨询，请访问网站" & vbCrLf &
                                    "https://www.vendor.example"

            ' MsgBox is modal, so the callback returns only after the dialog is closed.
            MsgBox(content, vbOKOnly, "关于EZFormat")

        Catch ex As Exception
            '' 静默处理
        End Try
    End Sub

    ' 按钮图标回调
    Public Function GetCustomImage3(control As Office.IRibbonControl) As Bitmap
        ' Returns the resource bitmap at its own size, unlike GetCustomImage1, which rescales the
        ' same resource.
        Return My.Resources.OneSuperIcon
    End Function
    Public Function GetCustomImage1(control As Office.IRibbonControl) As Bitmap
        Try
            ' The resource is redrawn onto a transparent 32x32 canvas at 96 DPI, so the icon size
            ' does not depend on the source's pixel size or resolution.
            Dim original As Bitmap = My.Resources.OneSuperIcon
            Dim bmp As New Bitmap(32, 32)
            bmp.SetResolution(96.0F, 96.0F)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Transparent)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(original, 0, 0, 32, 32)
            End Using
            Return bmp
        Catch ex As Exception
            ' A new 32x32 bitmap starts fully transparent, so a failed draw shows an empty icon
            ' instead of an error.
            Return New Bitmap(32, 32)
        End Try
    End Function
    Public Function GetCustomImage2(control As Office.IRibbonControl) As Bitmap
        ' Returns the template icon resource unchanged.
        Return My.Resources.templeIcon
    End Function

#Region "CustomUI - XML"
    '==================================================
    '从这里开始直到标题栏 #Region "CustomUI - XML"
    '标题内
    '的代码都是用于生成 Office Ribbon（功能区）
    'UI
    '的 XML 描述，属于 Visual Studio 自动生成的样式代码
    'UI
    '=================================================

    ' 返回 Ribbon 的 XML 定义（和下面的回调函数要对照着看）
    Public Function GetCustomUI(ribbonID As String) As String Implements Office.IRibbonExtensibility.GetCustomUI
        ' The name must match an embedded manifest resource name; if none matches, Nothing is
        ' returned.
        Return GetResourceText("EZFormat.iwordRibbon.xml")
    End Function

    ' 从资源中读取 XML 内容的帮助函数
    Private Shared Function GetResourceText(resourceName As String) As String
        Dim asm As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            ' The comparison is ordinal and ignores case, and the first matching resource wins.
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        ' Reached only when no embedded resource has the requested name.
        Return Nothing
    End Function
#End Region


#Region "核心按钮回调"
    '通过回调函数加上答疑等 功能
    '注意CustomUI.xml中的onAction="" 需要对应下面的函数，以便调用

    '1.格式1
    Public Sub OneSuper(control As Office.IRibbonControl)
        创建全部样式过程()
        超极全文格式匹配()


    End Sub
    '2.颜色1
    Public Sub color1(control As Office.IRibbonControl)
        背景白色()
    End Sub
    '3.颜色2
    Public Sub color2(control As Office.IRibbonControl)
        背景绿色()
    End Sub


    ' ------------------------------------------------------------
    '4.导出PDF
    Public Sub topdf(control As Office.IRibbonControl)
        ' Nothing is caught here, so any exception from savetopdf propagates out of the callback.
        savetopdf()
    End Sub
    ' ------------------------------------------------------------
    '5校对检查()函数在 “ Module6_page.vb ” 文件中
    Public Sub other1(control As Office.IRibbonControl)
        校对检查()
    End Sub
    '6.其他2
    Public Sub other2(control As Office.IRibbonControl)
        取消校对()
    End Sub

    '7.载入内置模板
    Public Sub templeinput(control As Office.IRibbonControl)
        创建全部样式过程()
    End Sub
    ' 8.模板新建
    Public Sub templeNew(control As Office.IRibbonControl)
        载入我的模板()
    End Sub
    '9.模板1
    Public Sub temple1(control As Office.IRibbonControl)
        '载入论文内置模板
        载入内置模板("论文")
    End Sub
    'A.模板2
    Public Sub temple2(control As Office.IRibbonControl)
        '载入公文内置模板
        载入内置模板("公文")
    End Sub
    'B.模板3
    Public Sub temple3(control As Office.IRibbonControl)
        '载入报告内置模板
        载入内置模板("报告")
    End Sub

    '图片1
    Public Sub pic1(control As Office.IRibbonControl)
        图片复制大小()
    End Sub
    '图片2
    Public Sub pic2(control As Office.IRibbonControl)
        图片粘贴大小()
    End Sub
    '图片3
    Public Sub pic3(control As Office.IRibbonControl)
        图片粘贴大小仅高度相同()
    End Sub
    '图片4
    Public Sub pic4(control As Office.IRibbonControl)
        图片粘贴大小仅宽度相同()
    End Sub
    '图片5
    Public Sub pic5(control As Office.IRibbonControl)
        图片大小还原()
    End Sub
    '图注1
    Public Sub tizhu1(control As Office.IRibbonControl)
        图名()
    End Sub
    '图注2
    Public Sub tizhu2(control As Office.IRibbonControl)
        'Fig 图名
        Fig()
    End Sub
    '图注3
    Public Sub tizhu3(control As Office.IRibbonControl)
        表名()
    End Sub
    '图注4
    Public Sub tizhu4(control As Office.IRibbonControl)
        ' Passes straight through to Table with no extra handling.
        Table()
    End Sub
    '图注5
    Public Sub tizhu5(control As Office.IRibbonControl)
        '图注5 公式按章节标号
        公式()
    End Sub

    '图注21
    Public Sub tizhu21(control As Office.IRibbonControl)
        '图名2
        图名2()
    End Sub
    '图注22
    Public Sub tizhu22(control As Office.IRibbonControl)
        'Fig 图名2
        Fig2_Name()
    End Sub

    '图注23
    Public Sub tizhu23(control As Office.IRibbonControl)
        表名2()
    End Sub
    '图注24
    Public Sub tizhu24(control As Office.IRibbonControl)
        ' Passes straight through to Table2 with no extra handling.
        Table2()
    End Sub

    '图注25
    Public Sub tizhu25(control As Office.IRibbonControl)
        公式2()
    End Sub

    'book书签1
    Public Sub book1(control As Office.IRibbonControl)
        创建书签()
    End Sub
    'book书签2
    Public Sub book2(control As Office.IRibbonControl)
        选择书签()
    End Sub
    'book书签3
    Public Sub book3(control As Office.IRibbonControl)
        引用书签()
    End Sub
    'book书签4
    Public Sub book4(control As Office.IRibbonControl)
        显示书签()
    End Sub
    'book书签5
    Public Sub book5(control As Office.IRibbonControl)
        隐藏书签()
    End Sub
    'book书签6
    Public Sub book6(control As Office.IRibbonControl)
        删除书签()
    End Sub

    '文本1
    Public Sub txt1(control As Office.IRibbonControl)
        修订标红()
    End Sub
    '文本2
    Public Sub txt2(control As Office.IRibbonControl)
        引用标蓝_选择范围()
    End Sub
    '文本3
    Public Sub txt3(control As Office.IRibbonControl)
        指定文字标红()
    End Sub
    '文本4
    Public Sub txt4(control As Office.IRibbonControl)
        指定文字黑色()
    End Sub
    '文本5
    Public Sub txt5(control As Office.IRibbonControl)
        删除选中文本中所有空格()
    End Sub

    '格式1
    Public Sub geshi1(control As Office.IRibbonControl)
        文中公式设置位置为标准()
    End Sub
    '格式2
    Public Sub geshi2(control As Office.IRibbonControl)
        全文Mathtype公式还原大小()
    End Sub
    '格式3
    Public Sub geshi3(control As Office.IRibbonControl)
        打开符号txt()
    End Sub

    'zotero1
    Public Sub zotero1(control As Office.IRibbonControl)
        ZoteroAddEditCitation()
    End Sub
    'zotero3
    Public Sub zotero3(control As Office.IRibbonControl)
        ZoteroSetDocPrefs()
    End Sub
    'zotero4
    Public Sub zotero4(control As Office.IRibbonControl)
        ZoteroInsertBibliography()
    End Sub
    'zotero5 文献引用标蓝
    Public Sub zotero5(control As Office.IRibbonControl)
        文献引用标蓝_选择范围()
    End Sub
    'zotero6
    Public Sub zotero6(control As Office.IRibbonControl)
        zotero复制导入()
    End Sub

    '数学
    Public Sub mathtype(control As Office.IRibbonControl)
        打开mathtype()
    End Sub

    'Font1
    Public Sub Font1(control As Office.IRibbonControl)
        ' Font1 through Font3 each call one font routine and add no handling of their own.
        FontRoman()
    End Sub
    'Font2
    Public Sub Font2(control As Office.IRibbonControl)
        Font宋体()
    End Sub
    'Font3
    Public Sub Font3(control As Office.IRibbonControl)
        Font宋体和Roman()
    End Sub

    ''' <summary>
    ''' RefreshFigTable runs first and RefreshZotero second; an exception in the first call skips
    ''' the second.
    ''' </summary>
    Public Sub refresh2(control As Office.IRibbonControl)
        RefreshFigTable()

        RefreshZotero()

    End Sub

    ' 按钮 style1 的点击回调函数
    Public Sub style1(control As Office.IRibbonControl)
        ' 调用 样式 模块中的对应函数
        样式清理匹配()
        ' The confirmation appears only after 样式清理匹配 returns normally; an exception skips the
        ' message and is not caught here.
        MsgBox("完成", vbInformation)
    End Sub

    ' 按钮 style2 的点击回调函数
    Public Sub style2(control As Office.IRibbonControl)
        ' 调用 样式 模块中的对应函数
        遍历所有表格()
        ' Shown only after 遍历所有表格 returns normally.
        MsgBox("完成", vbInformation)
    End Sub

    ' 按钮 style3 的点击回调函数
    Public Sub style3(control As Office.IRibbonControl)
        ' 调用 样式 模块中的对应函数
        遍历样式图片()
        ' Shown only after 遍历样式图片 returns normally.
        MsgBox("完成", vbInformation)
    End Sub

    ' 按钮 style4 的点击回调函数
    Public Sub style4(control As Office.IRibbonControl)
        ' 调用 样式 模块中的对应函数
        公式样式匹配()
        ' Shown only after 公式样式匹配 returns normally.
        MsgBox("完成", vbInformation)
    End Sub

    ' 按钮 style5 的点击回调函数
    Public Sub style5(control As Office.IRibbonControl)
        ' 调用 样式 模块中的对应函数
        图表公式编号()
        ' Shown only after 图表公式编号 returns normally.
        MsgBox("完成", vbInformation)
    End Sub

    ''' <summary>
    ''' Runs only the full-document matching step, without the 创建全部样式过程 call that OneSuper makes
    ''' first.
    ''' </summary>
    Public Sub style6(control As Office.IRibbonControl)
        ' 调用 样式 模块中的对应函数
        超极全文格式匹配()

    End Sub

    ' 按钮 shanxianbiao 的点击回调函数

    Public Sub shanxianbiao(control As Office.IRibbonControl)
        ' 调用三线表函数
        三线表()

    End Sub

    ' 按钮 Tablecolor 的点击回调函数
    Public Sub Tablecolor(control As Office.IRibbonControl)
        ' 调用交替填充底纹函数
        交替填充表格底纹高级版()

    End Sub

    ' smallabc的点击回调函数
    Public Sub smallabc(control As Office.IRibbonControl)
        英文变成小写()
    End Sub


#End Region
End Class
