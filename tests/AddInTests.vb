Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.Win32

Public Class AddInTests
    <Fact>
    Public Sub Load_SetsGlobalsAndRunsStartup()
        Dim app = Host.OpenDoc("<p>正文</p>")
        Assert.Same(WordHost.AddInHost.App, EZFormat.Globals.ThisAddIn.Application)
        Assert.NotNull(EZFormat.Globals.ThisAddIn.CustomTaskPanes)
        Assert.NotNull(EZFormat.Globals.ThisAddIn.VstoSmartTags)
        ' Startup stores the usage uid under HKCU on a worker thread.
        Dim uid As Object = Nothing
        For i As Integer = 1 To 100
            uid = Registry.CurrentUser.OpenSubKey("Software\Brarevex\EZFormat")?.GetValue("UID")
            If uid IsNot Nothing Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.Matches("^[0-9a-f]{32}$", CStr(uid))
    End Sub

    <Fact>
    Public Sub RibbonXml_NamesEveryPublicCallbackAndNoOther()
        Host.OpenDoc("<p>正文</p>")
        Dim xml As XDocument = WordHost.AddInHost.RibbonXml
        Dim named As New HashSet(Of String)(xml.Descendants().SelectMany(Function(e) e.Attributes()).
            Where(Function(a) a.Name.LocalName.StartsWith("on") OrElse a.Name.LocalName.StartsWith("get") OrElse a.Name.LocalName = "loadImage").
            Select(Function(a) a.Value))
        Dim callbacks As New HashSet(Of String)(GetType(EZFormat.iwordRibbon).GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).
            Where(Function(m) m.Name <> "GetCustomUI").Select(Function(m) m.Name))
        Assert.Empty(named.Except(callbacks))
        Assert.Empty(callbacks.Except(named))
        ' Every onAction control's id is its callback's name.
        Assert.All(WordHost.AddInHost.Controls(), Sub(b) Assert.Equal(b.Attribute("onAction").Value, b.Attribute("id").Value))
    End Sub

    <Fact>
    Public Sub RibbonDescription_AsksCallbacksForLabelsAndImages()
        Host.OpenDoc("<p>正文</p>")
        Dim text As String = WordHost.AddInHost.DescribeRibbon()
        Assert.Contains("OneSuper  一键排版  image 32x32", text)
        Assert.Contains("templeinput  导入样式  image 32x32", text)
        Dim control As New WordHost.HostControl("OpenAdLink")
        Assert.Contains("[" & CStr(WordHost.AddInHost.CallBack("GetGroupAdLabel", control)) & "]", text)
        Assert.Contains("OpenAdLink  " & CStr(WordHost.AddInHost.CallBack("GetAdLabel1", control)) & "  (" &
                        CStr(WordHost.AddInHost.CallBack("GetScreentip1", control)) & " / ", text)
    End Sub

    <Fact>
    Public Sub ClickAbout_ShowsAboutBox()
        Host.OpenDoc("<p>正文</p>")
        Dim seen = Host.Click("OpenAdLauncher")
        Assert.Single(seen)
        Assert.StartsWith("关于EZFormat: ", seen(0))
        Assert.Contains("永久免费", seen(0))
    End Sub
End Class
