''' <summary>
''' Runs OLIMPORT's appointment options against the sample store or a store built from appointment
''' elements. Each test checks the printed chart's lines, symbol times and notes, its start and end,
''' and its date headings; the /C and /d runs expect no picker, and the others answer it through
''' standard input.
''' </summary>
Public Class AppointmentImportTests
    ''' <summary>
    ''' Builds one appointment from 10:00 to 11:00 on the given date, with a recurrence child
    ''' carrying the given attributes unless they are empty.
    ''' </summary>
    Private Shared Function Appointment(subject As String, start As String, recurrence As String) As String
        Return "<appointment Subject=""" & subject & """ Start=""" & start & "T10:00"" End=""" & start & "T11:00"">" &
            If(recurrence = "", "", "<recurrence " & recurrence & " />") & "</appointment>"
    End Function

    <Fact>
    Public Sub Opt4ImportsAppointmentsAndOccurrencesInDateOrder()
        ' The Calendar line answers the folder picker. Each appointment or occurrence becomes its
        ' own line with two symbols, types 5 and 6, and the lines run in date order.
        Dim run As New Run("opt4 01/01/2027 01/31/2027", Sample, "Calendar" & vbLf)
        Assert.Equal({"Holiday:1/1/2027 5,1/2/2027 6", "Team meeting (Room 4):1/6/2027 5,1/6/2027 6", "Team meeting (Room 4):1/13/2027 5,1/13/2027 6",
            "Dentist:1/14/2027 5,1/14/2027 6", "Team meeting (Room 4):1/27/2027 5,1/27/2027 6"}, run.Rows)
        Dim symbols = run.Chart.Elements("line")(1).Elements("symbol")
        ' The second line's two symbols carry their own hour and minute, and its second symbol
        ' carries the body as notes.
        Assert.Equal({"9", "30", "10", "15"}, {symbols(0).@symbolhour, symbols(0).@symbolminute, symbols(1).@symbolhour, symbols(1).@symbolminute})
        Assert.Equal("Appointment Body: Weekly status.", symbols(1).@symbolnotes)
        Assert.Null(run.Chart.Element("line").Element("symbol").@symbolhour)
        Assert.Equal({"1/1/2027", "1/31/2027"}, {run.Chart.@start, run.Chart.@end})
        ' A one-month range gets daily headings on levels 3 and 4.
        Assert.Equal({"3 daily 2", "4 daily 1"}, run.Headings)
    End Sub

    <Fact>
    Public Sub Opt6WithCImportsAppointmentsOfTheCurrentFolder()
        ' Making Calendar the current folder lets /C take it without the picker, so no prompt
        ' reaches standard error.
        Dim run As New Run("opt6 /C 01/14/2027 01/15/2027", Sample.Replace("current=""Tasks""", "current=""Calendar"""))
        Assert.Equal({"Dentist:1/14/2027 5,1/14/2027 6"}, run.Rows)
        Assert.Equal({"1/14/2027", "1/15/2027"}, {run.Chart.@start, run.Chart.@end})
        Assert.Equal({"3 daily 4", "4 hourly 2"}, run.Headings)
        Assert.DoesNotContain("Pick", run.Errors)
    End Sub

    <Fact>
    Public Sub RecurrenceTypesExpandWithinTheRangeLessDeletedOccurrences()
        Dim run As New Run("/d opt4 02/01/2027 04/30/2027", "<store><folder name=""Calendar"">" &
            Appointment("In", "2027-02-01", "") & Appointment("Out", "2027-05-03", "") &
            "<appointment Subject=""Late"" Start=""2027-04-30T09:00"" End=""2027-05-01T09:00"" />" & "<task Subject=""T"" DueDate=""2027-02-02"" />" &
            Appointment("D", "2027-04-26", "RecurrenceType=""0"" Interval=""2"" PatternStartDate=""2027-04-26"" PatternEndDate=""2027-05-10""") &
            Appointment("E", "2027-03-01", "RecurrenceType=""0"" Interval=""1"" PatternStartDate=""2027-03-01"" PatternEndDate=""2027-03-02""") &
            Appointment("W", "2027-02-06", "RecurrenceType=""1"" Interval=""2"" DayOfWeekMask=""66"" PatternStartDate=""2027-02-06"" PatternEndDate=""2027-03-01""") &
            Appointment("S", "2027-04-18", "RecurrenceType=""1"" Interval=""1"" DayOfWeekMask=""1"" PatternStartDate=""2027-04-18"" PatternEndDate=""2027-04-25""") &
            Appointment("M", "2027-01-20", "RecurrenceType=""2"" Interval=""1"" DayOfMonth=""15"" PatternStartDate=""2027-01-20"" PatternEndDate=""2027-12-31""").Replace(" />", "><exception Deleted=""true"" OriginalDate=""2027-03-15"" /></recurrence>") &
            Appointment("O", "2027-01-31", "RecurrenceType=""2"" Interval=""1"" DayOfMonth=""31"" PatternStartDate=""2027-01-31"" PatternEndDate=""2027-04-30""") &
            Appointment("N", "2027-01-12", "RecurrenceType=""3"" Interval=""1"" Instance=""2"" DayOfWeekMask=""4"" PatternStartDate=""2027-01-01"" PatternEndDate=""2027-12-31""") &
            Appointment("L", "2027-01-25", "RecurrenceType=""3"" Interval=""1"" Instance=""5"" DayOfWeekMask=""2"" PatternStartDate=""2027-01-25"" PatternEndDate=""2027-04-26""") &
            Appointment("Y", "2026-03-30", "RecurrenceType=""5"" Interval=""12"" MonthOfYear=""3"" DayOfMonth=""30"" PatternStartDate=""2026-03-30"" PatternEndDate=""2027-03-30""") &
            Appointment("Z", "2026-04-06", "RecurrenceType=""6"" Interval=""12"" MonthOfYear=""4"" Instance=""1"" DayOfWeekMask=""2"" PatternStartDate=""2026-04-06"" PatternEndDate=""2030-12-31""") &
            Appointment("X", "2026-02-23", "RecurrenceType=""6"" Interval=""12"" MonthOfYear=""2"" Instance=""5"" DayOfWeekMask=""2"" PatternStartDate=""2026-02-23"" PatternEndDate=""2027-02-22""") &
            "</folder></store>")
        ' Rows keep only each line's first date. Daily D with interval 2 gives 4/26, 4/28 and
        ' 4/30. M on day 15 loses 3/15 to its deleted exception. O on day 31 falls back to 2/28
        ' and 4/30. N takes the second Tuesday and L the last Monday. Out, Late and the task T get
        ' no line. Items on one date keep store order, as with W before M on 2/15.
        Assert.Equal({"In:2/1/2027", "W:2/6/2027", "N:2/9/2027", "W:2/15/2027", "M:2/15/2027", "W:2/20/2027", "L:2/22/2027", "X:2/22/2027", "O:2/28/2027",
            "E:3/1/2027", "W:3/1/2027", "E:3/2/2027", "N:3/9/2027", "L:3/29/2027", "Y:3/30/2027", "O:3/31/2027", "Z:4/5/2027", "N:4/13/2027", "M:4/15/2027",
            "S:4/18/2027", "S:4/25/2027", "D:4/26/2027", "L:4/26/2027", "D:4/28/2027", "D:4/30/2027", "O:4/30/2027"},
            run.Rows.Select(Function(r) r.Substring(0, r.IndexOf(" "c))))
        ' A three-month range gets one weekly heading, on level 3 only.
        Assert.Equal({"3 weekly 1"}, run.Headings)
    End Sub

    <Fact>
    Public Sub RangeAcrossAYearEndClearsTheDetailedHeadings()
        ' A range crossing into a new year sets both detailed headings to none with count 0.
        Dim run As New Run("/d opt4 12/20/2026 01/10/2027", Sample)
        Assert.Equal({"Holiday", "Team meeting (Room 4)"}, run.Rows.Select(Function(r) r.Split(":"c)(0)))
        Assert.Equal({"3 none 0", "4 none 0"}, run.Headings)
    End Sub
End Class
