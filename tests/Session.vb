Imports Excel = Microsoft.Office.Interop.Excel

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One Excel stand-in with the add-in started in it through the host example's start path, as
''' Excel keeps an add-in loaded across workbooks. Each test opens a workbook of its own in it.
''' </summary>
Public Module Session
    Public ReadOnly App As New Excel.Application
    Private ribbon As Host.Ribbon

    ''' <summary>What the last click printed: the Word and Internet Explorer stand-ins, errors.</summary>
    Public Output As String

    ''' <summary>
    ''' Writes a workbook file of the given sheet elements, opens it and selects the address.
    ''' </summary>
    Public Function Open(ByVal sheets As String, Optional ByVal selection As String = "A1") As Excel.Workbook
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "openxl-" & Guid.NewGuid().ToString("N"), "Book1.xml")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, "<workbook>" & sheets & "</workbook>")
        Host.OpenWorkbook(App, file, selection)
        If ribbon Is Nothing Then ribbon = Host.LoadRibbon(Host.StartAddIn(App))
        Return App.ActiveWorkbook
    End Function

    ''' <summary>
    ''' Clicks the ribbon button, answering its dialogs with the replies (see Dialogs.Answer).
    ''' </summary>
    Public Sub Click(ByVal id As String, ByVal ParamArray replies() As String)
        Dialogs.Answer(replies)
        Dim out As New IO.StringWriter
        Dim previous As IO.TextWriter = Console.Out
        Console.SetOut(out)
        Try
            ribbon.Click(id)
        Finally
            Console.SetOut(previous)
        End Try
        Output = out.ToString()
    End Sub

    Public Function Cell(ByVal address As String) As Excel.Range
        Return App.ActiveSheet.Range(address)
    End Function

    ''' <summary>The names of a workbook's sheets (the active one's by default), joined by ",".</summary>
    Public Function SheetNames(Optional ByVal book As Object = Nothing) As String
        Return String.Join(",", CType(If(book, App.ActiveWorkbook).Sheets, IEnumerable).Cast(Of Object).Select(Function(s) s.Name))
    End Function

    Public Function Selected() As String
        Return App.Selection.Address(False, False)
    End Function
End Module
