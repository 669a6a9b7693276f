''' <summary>
''' Imports tasks from the sample store or small built stores into a chart and checks lines, cells,
''' notes, percent and the chart's start and end. Symbol types follow the task's dates: 1 at the
''' start date, 2 at the due date and 8 at completion.
''' </summary>
Public Class TaskImportTests
    <Fact>
    Public Sub Opt1ImportsOnlyCompleteTasksWithWorkNotes()
        Dim run As New Run("opt1", Sample, "Tasks" & vbLf)
        ' Only the complete task appears. Its completion on 11/18 falls between start and due, so
        ' the type 8 symbol sits second.
        Assert.Equal({"Write report:11/2/2026 1,11/18/2026 8,11/20/2026 2"}, run.Rows)
        Dim line = run.Chart.Element("line")
        Assert.Equal({"3", "3", "Write report", "Docs", "Ann"}, line.Elements("cell").Select(Function(c) c.Value))
        Assert.Equal("100", line.@percent)
        ' The work notes sit on the due symbol, third after sorting, and each note line ends in a
        ' carriage return and line feed.
        Assert.Equal("Owner: Ann" & vbCrLf & "Total Work: 600" & vbCrLf & "Actual Work: 540" & vbCrLf & "Billing Info: ACME-7" & vbCrLf, line.Elements("symbol")(2).@symbolnotes)
        ' The range widens to whole months around the dates: 11/2 and 11/20 give 11/1 to 11/30.
        Assert.Equal({"11/1/2026", "11/30/2026"}, {run.Chart.@start, run.Chart.@end})
    End Sub

    <Fact>
    Public Sub Opt2ImportsIncompleteTasksWithBodyNotes()
        Dim run As New Run("opt2", Sample, "Tasks" & vbLf)
        Assert.Equal({"Plan launch:1/4/2027 1,2/12/2027 2", "Order parts:1/15/2027 2"}, run.Rows)
        Assert.Equal("Venue and date.", run.Chart.Element("line").Elements("symbol")(1).@symbolnotes)
        Assert.Equal({"1/1/2027", "2/28/2027"}, {run.Chart.@start, run.Chart.@end})
    End Sub

    <Fact>
    Public Sub Opt3KeepsTasksStartingOrDueFromTheCutOff()
        Dim run As New Run("opt3 01/15/2027", Sample, "Tasks" & vbLf)
        ' Only Order parts, which is due on the cut-off itself, remains.
        Assert.Equal({"Order parts:1/15/2027 2"}, run.Rows)
        Assert.Equal({"11/1/2026", "1/31/2027"}, {run.Chart.@start, run.Chart.@end})
    End Sub

    <Fact>
    Public Sub Opt6ImportsAllTasksOfTheCurrentFolderWithoutPicker()
        Dim run As New Run("opt6", Sample)
        Assert.Equal({"Write report", "Check invoices", "Plan launch", "Order parts"}, run.Rows.Select(Function(r) r.Split(":"c)(0)))
        Assert.DoesNotContain("Pick", run.Errors)
    End Sub

    <Fact>
    Public Sub DefaultFolderOptionSkipsThePicker()
        ' /d reads the default Tasks folder, so no input is given and no prompt appears.
        Dim run As New Run("/d opt2", Sample)
        Assert.Equal(2, run.Rows.Length)
        Assert.DoesNotContain("Pick", run.Errors)
    End Sub

    <Fact>
    Public Sub SymbolsFollowStartDueAndCompletionDatesWithNotesOnTheDueDate()
        Dim run As New Run("opt6", "<store current=""T""><folder name=""T"">" &
            "<task Subject=""A"" Body=""n"" StartDate=""2027-03-10"" DueDate=""2027-03-20"" DateCompleted=""2027-03-05"" />" &
            "<task Subject=""B"" Body=""n"" StartDate=""2027-03-10"" DueDate=""2027-03-20"" DateCompleted=""2027-03-25"" />" &
            "<task Subject=""C"" Body=""n"" DueDate=""2027-03-20"" DateCompleted=""2027-03-25"" />" &
            "<task Subject=""D"" Body=""n"" DueDate=""2027-03-20"" DateCompleted=""2027-03-15"" />" &
            "<task Subject=""E"" Body=""n"" StartDate=""2027-03-10"" DueDate=""2027-03-20"" DateCompleted=""2027-03-20"" />" &
            "<appointment Subject=""F"" Start=""2027-03-12T10:00"" End=""2027-03-12T11:00"" /></folder></store>")
        ' Lines sort by their first date, with B before E on 3/10 in store order. E, completed on
        ' its due date, gets no type 8 symbol, and the appointment F gets no line.
        Assert.Equal({"A:3/5/2027 8,3/10/2027 1,3/20/2027 2", "B:3/10/2027 1,3/20/2027 2,3/25/2027 8", "E:3/10/2027 1,3/20/2027 2",
            "D:3/15/2027 8,3/20/2027 2", "C:3/20/2027 2,3/25/2027 8"}, run.Rows)
        Dim noted = run.Chart.Descendants("symbol").Where(Function(s) s.@symbolnotes = "n")
        Assert.Equal(5, noted.Count())
        ' The body lands only on the due symbols, one per task.
        Assert.All(noted, Sub(s) Assert.Equal("2", s.@type))
    End Sub

    <Fact>
    Public Sub UndatedTasksGetARowAndARangeAroundToday()
        Dim run As New Run("opt6", "<store current=""T""><folder name=""T""><task Subject=""A"" PercentComplete=""30"" /></folder></store>")
        ' A task with no dates still gets a line, with no symbols.
        Assert.Equal({"A:"}, run.Rows)
        Assert.Equal("30", run.Chart.Element("line").@percent)
        Dim finish = Date.Today.AddMonths(2)
        Dim start = finish.AddMonths(-2)
        If finish.Day < 30 Then finish = finish.AddDays(-finish.Day).AddMonths(1)
        ' Traced for today 3/10/2027: finish is 5/10 and start is 3/10, giving 3/1. Because 10 is
        ' below 30, finish moves to 4/30 and then to 5/30.
        Assert.Equal({New Date(start.Year, start.Month, 1).ToString("M/d/yyyy"), finish.ToString("M/d/yyyy")}, {run.Chart.@start, run.Chart.@end})
    End Sub

    <Fact>
    Public Sub DayFirstCultureTakesTheDayFirstBranch()
        Dim run As New Run("opt2", Sample, "Tasks" & vbLf, culture:="en_GB.UTF-8")
        ' A day-first culture prints every date day first, with a two-digit day and month.
        Assert.Equal({"Plan launch:04/01/2027 1,12/02/2027 2", "Order parts:15/01/2027 2"}, run.Rows)
        Assert.Equal({"01/01/2027", "28/02/2027"}, {run.Chart.@start, run.Chart.@end})
    End Sub

    <Fact>
    Public Sub EmptyFolderAndFolderWithoutTasksShowABoxAndPickAgain()
        Dim run As New Run("opt2", Sample, "Archive" & vbLf & "Calendar" & vbLf & "Tasks" & vbLf)
        ' Archive has no items and Calendar no tasks, so each shows a box before Tasks is picked.
        Assert.Equal(2, run.Boxes)
        Assert.Equal(2, run.Rows.Length)
    End Sub

    <Fact>
    Public Sub CancelledPickAndNoActiveWindowEndWithoutMessage()
        ' An empty line cancels the pick, and a store without a current folder leaves opt6 no
        ' window.
        For Each run In {New Run("opt1", Sample, vbLf), New Run("opt6", Sample.Replace(" current=""Tasks""", ""))}
            Assert.Equal(0, run.ExitCode)
            Assert.Equal(0, run.Boxes)
            Assert.Equal("", run.Output)
        Next
    End Sub

    <Fact>
    Public Sub MissingTemplateShowsAnErrorAndNoChart()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        For Each name In {"OLIMPORT.exe", "Chart.dll", "Microsoft.Office.Interop.Outlook.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(folder, name))
        Next
        ' The copy leaves out StandardTemplates, so opening the template fails, one box shows and
        ' no chart prints.
        Dim run As New Run("opt2", Sample, "Tasks" & vbLf, folder:=folder)
        Directory.Delete(folder, True)
        Assert.Equal(1, run.Boxes)
        Assert.Equal("", run.Output)
    End Sub
End Class
