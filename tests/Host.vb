' Test helpers: the add-in loaded once through the host's own loading code, documents opened in the
' stand-in Word, and a watcher that answers the dialogs the code shows.
Imports System.Reflection
Imports Word = Microsoft.Office.Interop.Word

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Host
    Private _n As Integer

    Public Function Load() As Word.Application
        ' The runner starts in the test assembly's folder; the add-in runs in the machine folder.
        Dim machine As String = Environment.GetEnvironmentVariable("MACHINE")
        If machine IsNot Nothing Then Directory.SetCurrentDirectory(machine)
        WordHost.AddInHost.LoadDefault()
        Return WordHost.AddInHost.App
    End Function

    ''' <summary>Writes the paragraphs into a document file, opens it and loads the add-in.</summary>
    Public Function OpenDoc(body As String, Optional name As String = "测试.docx") As Word.Document
        _n += 1
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "ezformat-test-" & _n & ".xml")
        File.WriteAllText(path, "<document name=""" & name & """ path="""">" & body & "</document>")
        Dim doc As Word.Document = WordHost.AddInHost.Open(path)
        Load()
        Return doc
    End Function

    Public Sub SelectText(spec As String)
        WordHost.AddInHost.SelectText(spec)
    End Sub

    ''' <summary>Clicks the control while a watcher answers its dialogs; returns what they showed.</summary>
    Public Function Click(id As String, Optional input As String = Nothing, Optional file As String = Nothing, Optional cancel As Boolean = False) As List(Of String)
        Using w As New DialogWatcher With {.Input = input, .File = file, .Cancel = cancel}
            WordHost.AddInHost.Click(id)
            Return w.Seen
        End Using
    End Function

    ''' <summary>The document as its saved file holds it.</summary>
    Public Function Saved(doc As Word.Document) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "ezformat-saved.xml")
        doc.SaveAs2(path)
        Return File.ReadAllText(path)
    End Function

    Public Function Text(Optional doc As Word.Document = Nothing) As String
        Return If(doc, WordHost.AddInHost.App.ActiveDocument).Content.Text
    End Function
End Module

''' <summary>
''' Answers every form that opens while it lives: records "title: text", fills an InputBox's text box
''' or picks a file in a file dialog, then closes the form with OK (or Cancel).
''' </summary>
Public Class DialogWatcher
    Implements IDisposable
    Public ReadOnly Seen As New List(Of String)
    Public Property Input As String
    Public Property File As String
    Public Property Cancel As Boolean
    Private ReadOnly _timer As New Timer With {.Interval = 50}
    Private ReadOnly _done As New HashSet(Of Form)
    Private ReadOnly _first As New Dictionary(Of Form, DateTime)

    Public Sub New()
        AddHandler _timer.Tick, AddressOf Tick
        _timer.Start()
    End Sub

    Private Shared Function Controls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function

    Private Shared Function Message(f As Form) As String
        Dim texts As New List(Of String)
        Dim t As Type = f.GetType()
        While t IsNot Nothing AndAlso t IsNot GetType(Form)
            For Each fi As FieldInfo In t.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
                If fi.FieldType Is GetType(String) Then texts.Add(CStr(fi.GetValue(f)))
            Next
            t = t.BaseType
        End While
        texts.AddRange(Controls(f).OfType(Of Label)().Select(Function(l) l.Text))
        Return String.Join(" ", texts.Where(Function(s) Not String.IsNullOrEmpty(s)))
    End Function

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Visible OrElse _done.Contains(f) Then Continue For
            Dim fileName As ComboBox = Controls(f).OfType(Of ComboBox)().FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            ' A file dialog lists its folder on a worker thread; it is answered once that is done.
            If Not _first.ContainsKey(f) Then _first(f) = DateTime.Now
            If fileName IsNot Nothing AndAlso DateTime.Now - _first(f) < TimeSpan.FromSeconds(1) Then Continue For
            _done.Add(f)
            Seen.Add(f.Text & ": " & Message(f))
            Dim open As Button = Controls(f).OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Open")
            If File IsNot Nothing AndAlso fileName IsNot Nothing AndAlso open IsNot Nothing AndAlso Not Cancel Then
                fileName.Text = File
                open.PerformClick()
                Continue For
            End If
            Dim box As TextBox = Controls(f).OfType(Of TextBox)().FirstOrDefault()
            If box IsNot Nothing Then box.Text = If(Input, "")
            f.DialogResult = If(Cancel, DialogResult.Cancel, DialogResult.OK)
            f.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class

Public Module Ranges
    ''' <summary>The n-th occurrence of a text in the active document.</summary>
    Public Function RangeOf(text As String, Optional occurrence As Integer = 1) As Word.Range
        Dim r As Word.Range = WordHost.AddInHost.App.ActiveDocument.Range(0, 0)
        r.Find.MatchWildcards = False
        r.Find.MatchWholeWord = False
        For i As Integer = 1 To occurrence
            If i > 1 Then r.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
            Assert.True(r.Find.Execute(FindText:=text), "not found: " & text)
        Next
        Return r
    End Function
End Module
