' Stand-in for the chart program that OLIMPORT drives over automation as "Milestones", which cannot
' run here. It holds one chart in memory, with only the members that OLIMPORT calls, and draws
' nothing: keepscheduleopen writes the chart to standard output in a plain XML form, the same form
' as a chart document that it opens and as its template StandardTemplates/olimport.mtp:
' <chart start="" end=""><column number="2" .../><heading level="3" unit="" count=""/><misc .../>
' <line percent="" level=""><cell column="5">text</cell><symbol date="" type="" .../></line></chart>
' Every date string in and out is in the order of the current culture's short date pattern.
<ProgId("Milestones")>
Public Class Schedule
    Private Document As New XDocument(New XElement("chart"))

    Private ReadOnly Property Lines As IEnumerable(Of XElement)
        Get
            Return Document.Root.Elements("line")
        End Get
    End Property

    ' The line numbered from 1, made with the lines before it when the chart has fewer.
    Private Function Line(number As Integer) As XElement
        Do While Lines.Count < number
            Document.Root.Add(New XElement("line"))
        Loop
        Return Lines(number - 1)
    End Function

    ' The child named so whose key attribute has the value, made when there is none.
    Private Shared Function Part(parent As XElement, name As String, key As String, value As Object) As XElement
        Dim element = parent.Elements(name).FirstOrDefault(Function(e) e.Attribute(key)?.Value = CStr(value))
        If element Is Nothing Then
            element = New XElement(name, New XAttribute(key, value))
            parent.Add(element)
        End If
        Return element
    End Function

    Private Shared Function SymbolDates(line As XElement) As IEnumerable(Of Date)
        Return line.Elements("symbol").Select(Function(s) CDate(s.@date))
    End Function

    ' Opens a chart document; GetObject's stand-in calls it.
    Public Sub open(path As String)
        Document = XDocument.Load(path)
    End Sub

    ' A missing template raises a type mismatch, which OLIMPORT reports as a missing template.
    Public Sub template(name As String)
        Dim path = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Schedule).Assembly.Location), "StandardTemplates", name)
        If Not File.Exists(path) Then Throw New InvalidCastException("Template not found: " & path)
        open(path)
    End Sub

    ' "0" month/day/year, "1" day/month/year, "2" year/month/day.
    Public Function GetMilestonesDateFormatString() As String
        Dim pattern = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
        If pattern.IndexOf("y"c) < pattern.IndexOf("m"c) Then Return "2"
        If pattern.IndexOf("d"c) < pattern.IndexOf("m"c) Then Return "1"
        Return "0"
    End Function

    Public Sub putcell(line As Integer, column As Integer, value As Object)
        Part(Me.Line(line), "cell", "column", column).Value = CStr(value)
    End Sub

    Public Sub addsymbol(line As Integer, symboldate As String, type As Integer, Optional connector As Object = Nothing, Optional connectorend As Object = Nothing)
        Dim symbol = New XElement("symbol", New XAttribute("date", CDate(symboldate).ToShortDateString()), New XAttribute("type", type))
        symbol.SetAttributeValue("connector", connector)
        symbol.SetAttributeValue("connectorend", connectorend)
        Me.Line(line).Add(symbol)
    End Sub

    ' The symbol is numbered from 1 in the line's order.
    Public Sub setsymbolproperty(line As Integer, symbol As Integer, name As String, value As Object)
        Me.Line(line).Elements("symbol")(symbol - 1).SetAttributeValue(name, value)
    End Sub

    Public Sub setpercentcomplete(line As Integer, percent As Integer)
        Me.Line(line).SetAttributeValue("percent", percent)
    End Sub

    ' By date; symbols on the same date keep their order.
    Public Sub sortsymbols(line As Integer)
        Dim symbols = Me.Line(line).Elements("symbol").OrderBy(Function(s) CDate(s.@date)).ToList()
        symbols.Remove()
        Me.Line(line).Add(symbols)
    End Sub

    ' Column 2 is the template's smart column of a line's first date, so it sorts as a date; 0 is no
    ' column.
    Public Sub sorttasksbycolumn(c1 As Integer, c2 As Integer, c3 As Integer, c4 As Integer, c5 As Integer, c6 As Integer, c7 As Integer)
        Dim sorted = Lines.OrderBy(Function(l) 0)
        For Each column In {c1, c2, c3, c4, c5, c6, c7}.Where(Function(c) c <> 0)
            If Document.Root.Elements("column").Any(Function(e) e.@number = CStr(column) AndAlso e.@smart = "firstdate") Then
                sorted = sorted.ThenBy(Function(l) SymbolDates(l).DefaultIfEmpty().Min())
            Else
                sorted = sorted.ThenBy(Function(l) CellText(l, column), StringComparer.CurrentCulture)
            End If
        Next
        Dim result = sorted.ToList()
        result.Remove()
        Document.Root.Add(result)
    End Sub

    Public Sub setcolumnproperty(column As Integer, name As String, value As Object)
        Part(Document.Root, "column", "number", column).SetAttributeValue(name, value)
    End Sub

    Public Sub setdateheading(level As Integer, unit As String, count As Integer)
        Dim heading = Part(Document.Root, "heading", "level", level)
        heading.SetAttributeValue("unit", unit)
        heading.SetAttributeValue("count", count)
    End Sub

    Public Sub setmiscproperty(name As String, value As Object)
        If Document.Root.Element("misc") Is Nothing Then Document.Root.Add(New XElement("misc"))
        Document.Root.Element("misc").SetAttributeValue(name, value)
    End Sub

    Public Sub setstartandenddates(startdate As String, enddate As String)
        Document.Root.SetAttributeValue("start", CDate(startdate).ToShortDateString())
        Document.Root.SetAttributeValue("end", CDate(enddate).ToShortDateString())
    End Sub

    Public Function getcurrentdate() As Date
        Return Date.Today
    End Function

    Public Function getlastusedline() As Integer
        Return Lines.Count
    End Function

    Public Sub setstatusmessage(message As String)
        Console.Error.WriteLine(message)
    End Sub

    Public Sub keepscheduleopen()
        Console.Out.WriteLine(Document.ToString())
    End Sub

    Public Function getnumberoflines() As Integer
        Return Lines.Count
    End Function

    Public Function getnumberofsymbolsinlinestring(line As Integer) As String
        Return CStr(Me.Line(line).Elements("symbol").Count)
    End Function

    ' The earliest symbol date, "" when the line has none.
    Public Function gettaskstartdate(line As Integer) As String
        Dim dates = SymbolDates(Me.Line(line))
        Return If(dates.Any(), dates.Min().ToShortDateString(), "")
    End Function

    ' The latest symbol date, "" when the line has none.
    Public Function gettaskenddate(line As Integer) As String
        Dim dates = SymbolDates(Me.Line(line))
        Return If(dates.Any(), dates.Max().ToShortDateString(), "")
    End Function

    Public Function getpercentcomplete(line As Integer) As Integer
        Return CInt(If(Me.Line(line).@percent, "0"))
    End Function

    Public Function getcelltext(line As Integer, column As Integer) As String
        Return CellText(Me.Line(line), column)
    End Function

    Private Shared Function CellText(line As XElement, column As Integer) As String
        Return If(line.Elements("cell").FirstOrDefault(Function(e) e.@column = CStr(column))?.Value, "")
    End Function

    Public Function getoutlinelevelstring(line As Integer) As String
        Return If(Me.Line(line).@level, "1")
    End Function

    ' These only draw, and this stand-in draws nothing.
    Public Sub Activate()
    End Sub

    Public Sub use20columns()
    End Sub

    Public Sub refresh()
    End Sub

    Public Sub setlinesperpage(lines As Integer)
    End Sub

    Public Sub setlegendheight(height As Integer)
    End Sub

    Public Sub setschedulegridlinesandshades(level As Integer, a As Integer, b As Integer, c As Integer, d As Integer, e As Integer, f As Integer)
    End Sub

    Public Sub setfontsize(level As Integer, size As Integer)
    End Sub

    Public Sub setcurrentpage(page As Integer)
    End Sub
End Class
