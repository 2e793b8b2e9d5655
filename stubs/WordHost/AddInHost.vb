' Stand-in for Word's add-in loader and ribbon: loads an add-in as Word does and calls its ribbon
' callbacks by name. The start (Program) and the tests share this code.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.Office.Core
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Word = Microsoft.Office.Interop.Word

Public Class HostRibbonUI
    Implements IRibbonUI
    ''' <summary>Nothing is cached: the host asks the callbacks again each time it prints the ribbon.</summary>
    Public Sub Invalidate() Implements IRibbonUI.Invalidate
    End Sub
End Class

Public Class HostControl
    Implements IRibbonControl
    Private ReadOnly _id As String
    Public Sub New(id As String)
        _id = id
    End Sub
    Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Get
            Return _id
        End Get
    End Property
End Class

Public Class HostServices
    Implements IServiceProvider
    Private ReadOnly _app As Word.Application
    Public Sub New(app As Word.Application)
        _app = app
    End Sub
    Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
        If serviceType Is GetType(Word.Application) Then Return _app
        Return Nothing
    End Function
End Class

Public Module AddInHost
    Public ReadOnly Property App As New Word.Application()
    Public Property AddIn As IEntryPoint
    Public Property Ribbon As IRibbonExtensibility
    Public Property RibbonXml As XDocument
    Public ReadOnly Property RibbonUI As New HostRibbonUI()

    ''' <summary>Loads the add-in whose class carries StartupObjectAttribute from the assembly file, as Word does.</summary>
    Public Sub Load(assemblyPath As String)
        If AddIn IsNot Nothing Then Return
        Dim asm As Assembly = Assembly.LoadFrom(assemblyPath)
        Dim addInType As Type = asm.GetTypes().First(Function(t) t.GetCustomAttributes(GetType(StartupObjectAttribute), False).Any())
        AddIn = DirectCast(Activator.CreateInstance(addInType, New Microsoft.Office.Tools.Word.ApplicationFactory(), New HostServices(App)), IEntryPoint)
        AddIn.Initialize()
        AddIn.InitializeDataBindings()
        AddIn.FinishInitialization()
        Ribbon = AddIn.RequestRibbon()
        RibbonXml = XDocument.Parse(Ribbon.GetCustomUI("Microsoft.Word.Document"))
        Dim onLoad As String = RibbonXml.Root.Attribute("onLoad")?.Value
        If onLoad IsNot Nothing Then CallBack(onLoad, RibbonUI)
    End Sub

    Public Sub LoadDefault()
        Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EZFormat.dll"))
    End Sub

    Public Function CallBack(name As String, ParamArray args As Object()) As Object
        Dim m As MethodInfo = Ribbon.GetType().GetMethod(name, BindingFlags.Public Or BindingFlags.Instance)
        If m Is Nothing Then Throw New MissingMethodException(Ribbon.GetType().Name, name)
        Try
            Return m.Invoke(Ribbon, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Function Controls() As IEnumerable(Of XElement)
        Return RibbonXml.Descendants().Where(Function(e) e.Name.LocalName = "button")
    End Function

    Public Function Control(id As String) As XElement
        Return Controls().First(Function(e) e.Attribute("id")?.Value = id)
    End Function

    ''' <summary>A control's attribute, or what its get... callback answers.</summary>
    Public Function Describe(el As XElement, what As String) As String
        Dim fixedValue As String = el.Attribute(what)?.Value
        If fixedValue IsNot Nothing Then Return fixedValue
        Dim getter As String = el.Attribute("get" & Char.ToUpperInvariant(what(0)) & what.Substring(1))?.Value
        If getter Is Nothing Then Return ""
        Return CStr(CallBack(getter, New HostControl(el.Attribute("id")?.Value)))
    End Function

    Public Function Image(el As XElement) As System.Drawing.Image
        Dim getter As String = el.Attribute("getImage")?.Value
        If getter IsNot Nothing Then Return DirectCast(CallBack(getter, New HostControl(el.Attribute("id").Value)), System.Drawing.Image)
        Dim imageId As String = el.Attribute("image")?.Value
        Dim loader As String = RibbonXml.Root.Attribute("loadImage")?.Value
        If imageId IsNot Nothing AndAlso loader IsNot Nothing Then Return DirectCast(CallBack(loader, imageId), System.Drawing.Image)
        Return Nothing
    End Function

    Public Function DescribeRibbon() As String
        Dim sb As New Text.StringBuilder()
        For Each g As XElement In RibbonXml.Descendants().Where(Function(e) e.Name.LocalName = "group")
            sb.AppendLine("[" & Describe(g, "label") & "]")
            For Each b As XElement In g.Elements().Where(Function(e) e.Name.LocalName = "button")
                Dim img As System.Drawing.Image = Image(b)
                sb.Append("  " & b.Attribute("id").Value & "  " & Describe(b, "label"))
                Dim tip As String = Describe(b, "screentip"), super As String = Describe(b, "supertip")
                If tip <> "" OrElse super <> "" Then sb.Append("  (" & tip & " / " & super & ")")
                If img IsNot Nothing Then sb.Append("  image " & img.Width & "x" & img.Height)
                sb.AppendLine()
            Next
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Clicks the control: its onAction callback with an IRibbonControl for it.</summary>
    Public Sub Click(id As String)
        CallBack(Control(id).Attribute("onAction").Value, New HostControl(id))
    End Sub

    ''' <summary>Opens a document file as the active document; the documents opened before are closed.</summary>
    Public Function Open(path As String) As Word.Document
        While True
            Try
                App.ActiveDocument.Close()
            Catch
                Exit While
            End Try
        End While
        Return App.Open(path)
    End Function

    ''' <summary>Selects: "all", "START END", or the first occurrence of a text.</summary>
    Public Sub SelectText(spec As String)
        Dim doc As Word.Document = App.ActiveDocument
        Dim parts As String() = spec.Split(" "c)
        Dim s, e As Integer
        If spec = "all" Then
            App.Selection.WholeStory()
        ElseIf parts.Length = 2 AndAlso Integer.TryParse(parts(0), s) AndAlso Integer.TryParse(parts(1), e) Then
            doc.Range(s, e).Select()
        Else
            Dim r As Word.Range = doc.Range(0, 0)
            ' The text is found as typed; Word's find options are left as the last find set them.
            Dim wildcards As Boolean = r.Find.MatchWildcards, wholeWord As Boolean = r.Find.MatchWholeWord
            r.Find.MatchWildcards = False
            r.Find.MatchWholeWord = False
            Dim found As Boolean = r.Find.Execute(FindText:=spec)
            r.Find.MatchWildcards = wildcards
            r.Find.MatchWholeWord = wholeWord
            If Not found Then Throw New ArgumentException("not found: " & spec)
            r.Select()
        End If
    End Sub

    Public Function Show() As String
        Dim sb As New Text.StringBuilder()
        For Each p As Word.Paragraph In App.ActiveDocument.Paragraphs
            Dim r As Word.Range = p.Range
            sb.AppendLine(r.Start & vbTab & DirectCast(p.Style, Word.Style).NameLocal & vbTab & r.Text.TrimEnd(ChrW(13)))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Word's custom task pane: the add-in's control of that class name, shown in a window that stays open.</summary>
    Public Function ShowPane(className As String) As System.Windows.Forms.Form
        Dim t As Type = AddIn.GetType().Assembly.GetTypes().First(Function(x) x.Name = className)
        Dim pane As New System.Windows.Forms.Form With {.Text = className, .Width = 320, .Height = 480}
        pane.Controls.Add(DirectCast(Activator.CreateInstance(t), System.Windows.Forms.Control))
        pane.Show()
        Return pane
    End Function

    ''' <summary>Keeps the message loop running for the given time.</summary>
    Public Sub Wait(seconds As Double)
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < until
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub
End Module
