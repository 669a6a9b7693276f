''' <summary>
''' Exports chart documents to Outlook tasks through opt5 and checks the tasks written back into the
''' store file, whose Tasks folder already holds four sample tasks.
''' </summary>
Public Class ExportTests
    ' Exports the chart document, saved under a name with a space, into the folder typed at the picker.
    Private Shared Function Export(mode As String, chart As String, folder As String) As Run
        ' The space in the name checks that the quoted path arrives as one argument.
        Dim document = Path.Combine(Path.GetTempPath(), "olimport " & Path.GetRandomFileName())
        File.WriteAllText(document, chart)
        Dim run As New Run("opt5 " & mode & " 06 """ & document & """", Sample, folder & vbLf, box:="OlExport")
        File.Delete(document)
        ' Each export closes exactly one box titled OlExport.
        Assert.Equal(1, run.Boxes)
        Return run
    End Function

    ' The tasks of the folder after the first ones, which the sample store holds.
    Private Shared Function Tasks(run As Run, folder As String, Optional first As Integer = 0) As String()
        ' Each task reads as subject, percent, start date and due date, with the dates in
        ' year-month-day form.
        Return run.Store.Root.Elements("folder").First(Function(f) f.@name = folder).Elements("task").Skip(first).Select(Function(t) t.@Subject & " " & t.@PercentComplete & " " & CDate(t.@StartDate).ToString("yyyy-MM-dd") & " " & CDate(t.@DueDate).ToString("yyyy-MM-dd")).ToArray()
    End Function

    <Fact>
    Public Sub ExportWritesTheRowsOfAnImportedChartAsTasks()
        Dim chart = New Run("opt2", Sample, "Tasks" & vbLf).Output
        Dim run = Export("X", chart, "Tasks")
        ' The chart printed by an opt2 import round-trips. Each line's earliest and latest symbol
        ' dates become the start and due dates, so Order parts, with one symbol, gets 1/15 for
        ' both.
        Assert.Equal({"Plan launch 0 2027-01-04 2027-02-12", "Order parts 40 2027-01-15 2027-01-15"}, Tasks(run, "Tasks", 4))
    End Sub

    <Fact>
    Public Sub OutlineModeNamesTasksAfterTheirAncestorsAndMovesThemToThePickedFolder()
        Dim run = Export("S", "<chart><line><cell column=""5"">Build</cell></line>" &
            "<line level=""2""><cell column=""5"">Phase A</cell><symbol date=""3/1/2027"" type=""1"" /><symbol date=""3/20/2027"" type=""2"" /></line>" &
            "<line level=""3"" percent=""60""><cell column=""5"">Tests</cell><symbol date=""3/10/2027"" type=""2"" /></line></chart>", "Archive")
        ' Build has no symbols and yields no task; the outline levels join each name to its
        ' ancestors' names with " : ".
        Assert.Equal({"Build : Phase A 0 2027-03-01 2027-03-20", "Build : Phase A : Tests 60 2027-03-10 2027-03-10"}, Tasks(run, "Archive"))
        ' The four sample tasks stay in Tasks while the new ones are moved out.
        Assert.Equal(4, run.Store.Descendants("task").Count(Function(t) t.Parent.@name = "Tasks"))
    End Sub

    <Fact>
    Public Sub PercentCompleteOutsideZeroToHundredIsStoredAsZero()
        Dim run = Export("X", "<chart>" &
            "<line percent=""150""><cell column=""5"">Over</cell><symbol date=""3/1/2027"" type=""2"" /></line>" &
            "<line percent=""-5""><cell column=""5"">Under</cell><symbol date=""3/1/2027"" type=""2"" /></line>" &
            "<line percent=""100""><cell column=""5"">Done</cell><symbol date=""3/1/2027"" type=""2"" /></line></chart>", "Tasks")
        ' Dropping the last 22 characters, a space and two ten-character dates, leaves subject and
        ' percent. 150 and -5 become 0, while 100 stays.
        Assert.Equal({"Over 0", "Under 0", "Done 100"}, Tasks(run, "Tasks", 4).Select(Function(t) t.Substring(0, t.Length - 22)))
    End Sub
End Class
