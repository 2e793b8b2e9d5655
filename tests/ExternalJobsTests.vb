Imports System.Diagnostics
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Public Class ExternalJobsTests
    Private Shared Function WaitFor(check As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < until
            If check() Then Return True
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Return check()
    End Function

    Private Shared Function ServerLog() As String
        Dim path = Environment.GetEnvironmentVariable("SERVER_LOG")
        Return If(File.Exists(path), File.ReadAllText(path), "")
    End Function

    ''' <summary>Runs the start (WordHost) in a folder, as a user starts Word, and returns what it printed.</summary>
    Private Shared Function RunHost(folder As String, ParamArray commands As String()) As String
        Dim doc = Path.Combine(folder, "doc.xml")
        File.WriteAllText(doc, "<document name=""a.docx"" path=""""><p>x</p></document>")
        Dim args = String.Join(" ", {doc}.Concat(commands).Select(Function(a) """" & a & """"))
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WordHost.exe") & """ " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = folder, .StandardOutputEncoding = Encoding.UTF8}
        Using p = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Private Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "ezformat-start-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub UsagePing_SendsTheUidKeptInHkcu_AgainOnTheNextStart()
        Host.OpenDoc("<p>x</p>")
        Dim uid As String = Nothing
        Assert.True(WaitFor(Function()
                                uid = CStr(Registry.CurrentUser.OpenSubKey("Software\Brarevex\EZFormat")?.GetValue("UID"))
                                Return uid IsNot Nothing AndAlso ServerLog().Contains("/stat/ping.png?uid=" & uid)
                            End Function))
        Assert.Matches("^[0-9a-f]{32}$", uid)
        Dim before = Regex.Matches(ServerLog(), "uid=" & uid).Count
        RunHost(NewFolder(), "wait 1")
        Assert.True(WaitFor(Function() Regex.Matches(ServerLog(), "uid=" & uid).Count > before))
    End Sub

    <Fact>
    Public Sub AdGroup_DefaultsThenServedValues_CachedOnTheNextStart()
        Dim folder = NewFolder()
        Dim first = RunHost(folder, "wait 3", "ribbon")
        Dim atStart = first.Substring(0, first.IndexOf("> wait"))
        Assert.Contains("[精选推荐]", atStart)
        Assert.Contains("OpenAdLink  合作推荐  (点击访问 / 打开页面)  image 32x32", atStart)
        Dim afterSync = first.Substring(first.IndexOf("> ribbon"))
        Assert.Contains("[推荐资源]", afterSync)
        Assert.Contains("OpenAdLink  排版指南  (论文排版指南 / 点击查看论文排版指南)  image 64x32", afterSync)
        Assert.Contains("OpenAdLink2  模板下载  (免费模板 / 点击下载更多模板)  image 64x32", afterSync)
        Dim cache = Path.Combine(folder, "C:\Users\Public\EZFormat")
        Assert.Equal({"1.png", "1.txt", "2.png", "2.txt", "title.txt"}, Directory.GetFiles(cache).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        Dim second = RunHost(folder, "show")
        Dim secondAtStart = second.Substring(0, second.IndexOf("> show"))
        Assert.Contains("[推荐资源]", secondAtStart)
        Assert.Contains("OpenAdLink2  模板下载  (免费模板 / 点击下载更多模板)  image 64x32", secondAtStart)
    End Sub

    <Fact>
    Public Sub ParseConfigText_ShorterConfigKeepsOtherValues_BlankLinesSkipped_OnlyWebUrlsTaken()
        Host.OpenDoc("<p>x</p>")
        Dim ribbon = WordHost.AddInHost.Ribbon
        Dim parse = GetType(EZFormat.iwordRibbon).GetMethod("ParseConfigText", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim url2 = GetType(EZFormat.iwordRibbon).GetField("_adClickUrl2", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim tip1 = WordHost.AddInHost.CallBack("GetScreentip1", New WordHost.HostControl("OpenAdLink"))
        parse.Invoke(Nothing, New Object() {"  短标签  ", 1})
        Assert.Equal("短标签", WordHost.AddInHost.CallBack("GetAdLabel1", New WordHost.HostControl("OpenAdLink")))
        Assert.Equal(tip1, WordHost.AddInHost.CallBack("GetScreentip1", New WordHost.HostControl("OpenAdLink")))
        Dim oldUrl = url2.GetValue(Nothing)
        parse.Invoke(Nothing, New Object() {"标签二" & vbCrLf & vbCrLf & "file:///etc/passwd" & vbCrLf & "提示二" & vbLf & "说明二", 2})
        Assert.Equal(oldUrl, url2.GetValue(Nothing))
        Assert.Equal("提示二", WordHost.AddInHost.CallBack("GetScreentip2", New WordHost.HostControl("OpenAdLink2")))
        Assert.Equal("说明二", WordHost.AddInHost.CallBack("GetSupertip2", New WordHost.HostControl("OpenAdLink2")))
        parse.Invoke(Nothing, New Object() {"标签三" & vbLf & "https://ads.vendor.example/x", 2})
        Assert.Equal("https://ads.vendor.example/x", url2.GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub Geshi3_OpensSymbolTxtInNotepad_MissingFileWarns()
        Host.OpenDoc("<p>x</p>")
        Dim log = Path.Combine(Path.GetTempPath(), "notepad-" & Guid.NewGuid().ToString("N") & ".log")
        Environment.SetEnvironmentVariable("NOTEPAD_LOG", log)
        Host.Click("geshi3")
        Assert.True(WaitFor(Function() File.Exists(log) AndAlso File.ReadAllText(log).Contains("希腊字母")))
        Assert.StartsWith("notepad: C:\Users\Public\EZFormat\symbol.txt", File.ReadAllText(log))
        Const symbols As String = "C:\Users\Public\EZFormat\symbol.txt"
        File.Move(symbols, symbols & ".bak")
        Try
            Assert.Contains(Host.Click("geshi3"), Function(s) s.Contains("没有找到 symbol.txt：" & symbols))
        Finally
            File.Move(symbols & ".bak", symbols)
        End Try
    End Sub

    Private Shared Function RisOf(lines As String) As String
        Dim desktop = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        For Each f In Directory.GetFiles(desktop, "RIS-*.ris")
            File.Delete(f)
        Next
        Clipboard.SetText(lines)
        Host.Click("zotero6")
        Dim written = Directory.GetFiles(desktop, "RIS-*.ris").Single()
        Assert.Matches("^RIS-\d{8}_\d{6}\.ris$", Path.GetFileName(written))
        Dim bytes = File.ReadAllBytes(written)
        Assert.Equal({CByte(&HEF), CByte(&HBB), CByte(&HBF)}, bytes.Take(3))
        Return Encoding.UTF8.GetString(bytes, 3, bytes.Length - 3).Replace(Environment.NewLine, vbLf)
    End Function

    <Fact>
    Public Sub Zotero6_ParsesEveryReferenceKind_IntoOneRecordALine()
        Host.OpenDoc("<p>x</p>")
        Dim ris = RisOf(String.Join(vbCrLf, {
            "[1] 张三, 李四. 论文题目[J]. 地理学报, 2020, 75(3): 45-50. DOI:10.1000/xyz.",
            "王五. 学位论文题目[D]. 北京: 某大学, 2019.",
            "Smith J, Lee K. Conference paper[C]//Proc. of Conf. New York: IEEE, 2018: 12-15.",
            "赵六. 专著名[M]. 北京: 科学出版社, 2015.",
            "Brown A. Chapter one[M]//Green B. Book Title[M]. London: Pub, 2010: 5-9.",
            "Li X. Chapter A[A]//Book B[M]. Beijing: Pub, 2011: 1-3.",
            "某研究院. 报告名[R]. (2021-03-05)",
            "Smith J, Lee K (2021). Title here. Journal Name. https://doi.org/10.1/abc",
            "Kim H (2022). Bare title. Bare Journal. doi.org/10.2/xyz",
            "这一行什么也不是", ""}))
        Assert.Equal({"JOUR", "THES", "CPAPER", "BOOK", "CHAP", "CHAP", "RPRT", "JOUR", "JOUR"},
                     Regex.Matches(ris, "TY  - (\w+)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
        Assert.Equal(9, Regex.Matches(ris, "ER  - ").Count)
        Assert.Contains("TY  - JOUR" & vbLf & "LA  - zh-CN" & vbLf & "AU  - 张三" & vbLf & "AU  - 李四" & vbLf & "TI  - 论文题目" & vbLf &
                        "T2  - 地理学报" & vbLf & "PY  - 2020" & vbLf & "VL  - 75" & vbLf & "IS  - 3" & vbLf & "SP  - 45" & vbLf & "EP  - 50" & vbLf & "DO  - 10.1000/xyz", ris)
        Assert.Contains("TI  - Chapter one" & vbLf, ris)
        Assert.Contains("A2  - Green, B" & vbLf, ris)
        Assert.Contains("DA  - 2021-03-05", ris)
        Assert.Contains("TI  - Title here" & vbLf & "T2  - Journal Name" & vbLf & "PY  - 2021" & vbLf & "DO  - https://doi.org/10.1/abc", ris)
        Assert.Contains("TI  - Bare title" & vbLf & "T2  - Bare Journal" & vbLf & "PY  - 2022" & vbLf & "DO  - doi.org/10.2/xyz", ris)
    End Sub

    <Fact>
    Public Sub Zotero6_AuthorsEtAlAndLanguage()
        Host.OpenDoc("<p>x</p>")
        Dim ris = RisOf("Smith John A B, Lee K., et al. Paper[J]. Nature, 2020." & vbLf & "张三, 等. 题目[J]. 期刊, 2021.")
        Assert.Contains("LA  - en" & vbLf & "AU  - Smith John, A B" & vbLf & "AU  - Lee, K." & vbLf & "AU  - et al." & vbLf, ris)
        Assert.Contains("LA  - zh-CN" & vbLf & "AU  - 张三" & vbLf & "AU  - 等" & vbLf, ris)
    End Sub

    <Fact>
    Public Sub Zotero6_PageAndYearRules()
        Host.OpenDoc("<p>x</p>")
        Dim ris = RisOf("Lee K. Book[M]. Beijing: Pub, 2010: 5-9+12." & vbLf & "Wu T. Thesis[D]. Wuhan: 2012 University." & vbLf & "Ma Q. Paper[J]. Acta, 2019: 77." & vbLf & "孙七. 题目二[J]. 期刊名, 2018, 12(4)：33-40.")
        Assert.Contains("PY  - 2010" & vbLf & "PB  - Pub" & vbLf & "CY  - Beijing" & vbLf & "SP  - 5" & vbLf & "EP  - 9+12" & vbLf, ris)
        Assert.Contains("TI  - Thesis" & vbLf & "PY  - 2012" & vbLf & "PB  - University" & vbLf & "CY  - Wuhan" & vbLf, ris)
        Assert.Contains("PY  - 2019" & vbLf & "SP  - 77" & vbLf & "ER  - ", ris)
        Assert.Contains("T2  - 期刊名" & vbLf & "PY  - 2018" & vbLf & "VL  - 12" & vbLf & "IS  - 4" & vbLf & "SP  - 33" & vbLf & "EP  - 40" & vbLf, ris)
    End Sub

    <Fact>
    Public Sub Zotero6_EmptyClipboardWarns()
        Host.OpenDoc("<p>x</p>")
        Clipboard.Clear()
        Assert.Contains(Host.Click("zotero6"), Function(s) s.Contains("剪贴板为空"))
    End Sub

    <Fact>
    Public Sub Mathtype_NotInstalledWarns()
        Host.OpenDoc("<p>x</p>")
        Assert.Contains(Host.Click("mathtype"), Function(s) s.Contains("没有找到 MathType"))
    End Sub

    <Fact>
    Public Sub ZoteroCommands_EndInTheCodesOwnMessage()
        Host.OpenDoc("<p>x</p>")
        For Each id In {"zotero1", "zotero3", "zotero4"}
            Assert.Contains(Host.Click(id), Function(s) s.StartsWith("Zotero: "))
        Next
    End Sub

    <Fact>
    Public Sub ImagePane_ShowsThePictureFromTheImageHost()
        Host.Load()
        Using form = WordHost.AddInHost.ShowPane("ImagePane")
            Dim pic = form.Controls.OfType(Of EZFormat.ImagePane)().Single().Controls.OfType(Of PictureBox)().Single()
            Assert.True(WaitFor(Function() pic.Image IsNot Nothing))
            Assert.Equal(200, pic.Image.Width)
        End Using
    End Sub
End Class
