' Hosts the Word add-in: it supplies the ribbon, runs the host-driven initialization sequence, and
' on startup sends one background HTTP request carrying a per-user identifier. The constructor
' registers the application factory in Globals. Initialize then fetches the Word Application,
' registers this instance in Globals, and creates the task-pane and smart-tag collections from
' that factory. FinishInitialization raises Startup. The identifier is read from, or first written
' to, the current user's registry hive, so repeated loads reuse it, and shutdown disposes both
' collections before the base class finishes.
Imports System.Net
Imports System.Text
Imports System.Threading.Tasks
Imports Microsoft.Win32

<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class ThisAddIn
    Inherits Global.Microsoft.Office.Tools.AddInBase

    ''' <summary>
    ''' These are created in InitializeControls from Globals.Factory and disposed in OnShutdown, and
    ''' they stay Nothing until Initialize has run.
    ''' </summary>
    Friend WithEvents CustomTaskPanes As Global.Microsoft.Office.Tools.CustomTaskPaneCollection

    Friend WithEvents VstoSmartTags As Global.Microsoft.Office.Tools.SmartTagCollection

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0")> _
    Friend WithEvents Application As Global.Microsoft.Office.Interop.Word.Application

    ''' <summary>
    ''' Called by the base class to get the ribbon object, and each call returns a new iwordRibbon.
    ''' </summary>
    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Return New iwordRibbon()
    End Function

#Region "Statistics (silent run on load)"

    ''' <summary>
    ''' The work runs on a thread-pool task, so Word's startup never waits on registry access or the
    ''' network. The task is not awaited, so its outcome never reaches the add-in.
    ''' </summary>
    Private Sub ThisAddIn_Startup() Handles Me.Startup
        Task.Run(Sub()
                     Try
                         ' Once an identifier is stored, the same one is sent on every load. If
                         ' storing fails, a fresh one is sent each time.
                         Dim uid = GetOrCreateUserId()
                         ' GUID format "N" gives 32 hex digits with no dashes or braces, so the
                         ' value needs no URL escaping in the query string.
                         Dim pingUrl = "https://www.brarevex.example/stat/ping.png?uid=" & uid
                         Using wc As New WebClient()
                             ' 设置一个自定义的 UA，方便以后在日志里识别
                             wc.Headers("User-Agent") = "EZFormat-Addin"
                             ' 设置 UTF8 编码
                             wc.Encoding = Encoding.UTF8
                             ' 静默请求图片接口，不展示，只要没异常就算成功
                             wc.DownloadData(pingUrl)
                         End Using
                     Catch
                         ' 这里一定要吞掉所有异常，绝不能影响 Word 插件正常使用
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' 读取 HKCU 下保存的 UID 作为用户标识；
    ''' 没有则随机生成一个 GUID 写入注册表。
    ''' </summary>
    Private Function GetOrCreateUserId() As String
        ' 假如目标 HKCU\Software\Brarevex\EZFormat 下有 UID 就用
        ' 没有则随机生成一个写入
        Try
            ' The path is relative to HKEY_CURRENT_USER, so each Windows user gets a separate
            ' identifier.
            Dim key = "Software\Brarevex\EZFormat"
            Dim v As Object
            ' OpenSubKey returns Nothing when the key is missing. The null-conditional then leaves
            ' v as Nothing, Using skips disposal, and control falls through to creating an
            ' identifier.
            Using existing = Registry.CurrentUser.OpenSubKey(key)
                v = existing?.GetValue("UID")
            End Using
            ' Whatever the stored value's registry type, it is turned into text with ToString.
            If v IsNot Nothing Then Return v.ToString()

            Dim newId = Guid.NewGuid().ToString("N")
            ' CreateSubKey also opens a key that already exists, which covers a key that is
            ' present but has no UID value.
            Using rk = Registry.CurrentUser.CreateSubKey(key)
                rk?.SetValue("UID", newId)
            End Using
            Return newId
        Catch
            ' On any registry error a throwaway identifier is returned, so the caller always gets
            ' a value, but it will differ on the next load.
            Return Guid.NewGuid().ToString("N")
        End Try
    End Function

#End Region

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
    End Sub

#Region "VSTO generated code"

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub New(ByVal factory As Global.Microsoft.Office.Tools.Word.ApplicationFactory, ByVal serviceProvider As Global.System.IServiceProvider)
        ' Factory must be registered here, before Initialize runs, because InitializeControls and
        ' Globals.Ribbons both read it.
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        Globals.Factory = factory
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' From here on, the WithEvents Application field hooks events on the host's Word
        ' Application object.
        Me.Application = Me.GetHostItem(Of Global.Microsoft.Office.Interop.Word.Application)(GetType(Global.Microsoft.Office.Interop.Word.Application), "Application")
        ' Setting this a second time throws, so only one add-in instance per load can get past
        ' this line.
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        ' This must run before InitializeDataBindings, whose BeginInitialization calls BeginInit
        ' on the two collections created here.
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event, which is what runs ThisAddIn_Startup.
        Me.OnStartup()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub InitializeDataBindings()
        ' The add-in and both collections enter init mode around BindToData, and EndInitialization
        ' leaves it in the reverse order.
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' Without a data host there is no cache to restore. With one, members are filled only once
        ' the cache reports it is initialized.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BindToData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        ' Delegates to DataHost with this instance as the owner of the named member, and the same
        ' pattern applies to StopCaching, IsCached and NeedsFill.
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
        Me.VstoSmartTags.BeginInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        Me.VstoSmartTags.EndInit()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeControls()
        ' Both collections are created with this add-in as their owner, using the factory
        ' registered in the constructor.
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
        Me.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(Nothing, Nothing, "VstoSmartTags", "VstoSmartTags", Me)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeComponents()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub OnShutdown()
        ' Smart tags are disposed before task panes, the reverse of their creation order, and both
        ' before the base shutdown runs.
        CType(Me.VstoSmartTags, Global.System.IDisposable).Dispose()
        CType(Me.CustomTaskPanes, Global.System.IDisposable).Dispose()
        MyBase.OnShutdown()
    End Sub

#End Region

End Class
