' The start: `WordHost DOC [COMMAND]...` opens DOC, loads the add-in as Word does, prints the ribbon,
' then runs the commands (or reads them from standard input). Stand-in for Word itself.
Imports System.IO

Public Module Program
    <STAThread>
    Public Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: WordHost DOC [COMMAND]...   commands: select all|TEXT|START END, click ID, pane CLASS, wait SECONDS, ribbon, show, save FILE")
            Return 2
        End If
        Threading.SynchronizationContext.SetSynchronizationContext(New System.Windows.Forms.WindowsFormsSynchronizationContext())
        AddInHost.Open(Path.GetFullPath(args(0)))
        AddInHost.LoadDefault()
        Console.Write(AddInHost.DescribeRibbon())
        Dim commands As IEnumerable(Of String) = args.Skip(1)
        If args.Length = 1 Then commands = ReadLines()
        For Each command As String In commands
            Try
                Run(command.Trim())
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        Next
        Return 0
    End Function

    Private Iterator Function ReadLines() As IEnumerable(Of String)
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Yield line
            line = Console.ReadLine()
        End While
    End Function

    Private Sub Run(command As String)
        If command = "" Then Return
        Dim space As Integer = command.IndexOf(" "c)
        Dim verb As String = If(space < 0, command, command.Substring(0, space))
        Dim rest As String = If(space < 0, "", command.Substring(space + 1))
        Console.WriteLine("> " & command)
        Select Case verb
            Case "select" : AddInHost.SelectText(rest)
            Case "click"
                AddInHost.Click(rest)
            Case "pane" : AddInHost.ShowPane(rest)
            Case "wait" : AddInHost.Wait(Double.Parse(rest, Globalization.CultureInfo.InvariantCulture))
            Case "ribbon" : Console.Write(AddInHost.DescribeRibbon())
            Case "show" : Console.Write(AddInHost.Show())
            Case "save" : AddInHost.App.ActiveDocument.SaveAs2(Path.GetFullPath(rest))
            Case Else : Console.WriteLine("unknown command: " & verb)
        End Select
    End Sub
End Module
