' Moves data between Outlook and a schedule document that is driven through late-bound COM calls
' on msppPrj. main reads one option string from the command line and takes one of two flows. The
' import reads task or appointment items from an Outlook folder and writes one schedule row per
' item. The export (opt5) opens a schedule file and creates an Outlook task for each row. The
' import tracks the earliest and latest task dates to set the schedule range, and for appointments
' it expands recurrence patterns into extra rows, using bindays for weekday bits. Every runtime
' error jumps to one handler at badstart, which shows a message or ends silently.
Imports Microsoft.Office.Interop
Module Module1

    ''' <summary>
    ''' Converts a DayOfWeek value to a single bit: Sunday is 1, and each later day doubles, up to
    ''' Saturday at 64. This matches the layout of Outlook's DayOfWeekMask. Callers AND the result
    ''' with the mask and treat any nonzero value as a match. For example, Friday gives 32, and 32
    ''' And 34 (Monday plus Friday) is 32, so Friday matches. The parameter is untyped, and a value
    ''' outside the seven cases returns 0, which never matches a mask.
    ''' </summary>
    Public Function bindays(ByVal d) As Object
        Dim a As Integer
        Select Case d
            Case DayOfWeek.Sunday
                a = 1
            Case DayOfWeek.Monday
                a = 2
            Case DayOfWeek.Tuesday
                a = 4
            Case DayOfWeek.Wednesday
                a = 8
            Case DayOfWeek.Thursday
                a = 16
            Case DayOfWeek.Friday
                a = 32
            Case DayOfWeek.Saturday
                a = 64
        End Select
        Return a
    End Function

    ''' <summary>
    ''' Reverses a column number in the range 1 to 10 by returning 11 minus c, so 3 gives 8 and 10
    ''' gives 1. The result becomes namecol, the column whose cell text the export reads as each
    ''' task subject. Any c outside 1 to 10 leaves a at 0.
    ''' </summary>
    Public Function newcol(ByVal c As Integer) As Object
        Dim a As Integer
        Select Case c
            Case 1
                a = 10
            Case 2
                a = 9
            Case 3
                a = 8
            Case 4
                a = 7
            Case 5
                a = 6
            Case 6
                a = 5
            Case 7
                a = 4
            Case 8
                a = 3
            Case 9
                a = 2
            Case 10
                a = 1
        End Select
        Return a
    End Function

    ''' <summary>
    ''' Runs the whole program in one pass, steered by labels and GoTo: option parsing, folder
    ''' choice and checks, then either the import path or exporttasks. The import path covers tasks
    ''' or appointments, setrange, recurring appointments and the final layout. Many locals are
    ''' reused across phases. milcnt is the schedule row during imports and one more than the count
    ''' of stored dates during recurrence expansion. d is both a loop index and an item count. strt
    ''' and fin carry date text in the schedule's format.
    ''' </summary>
    Sub main()
        ' A running Outlook instance is created at declaration. The currentfolder path uses it
        ' directly, while the other paths replace it with CreateObject further down.
        Dim appPrj As New Outlook.Application
        Dim milcnt As Integer = 0
        Dim Folder As Outlook.Folder
        Dim nms As Outlook.NameSpace
        Dim expl As Object
        Dim msppPrj As Object
        Dim datefmt As String
        Dim strt As String
        Dim fin As String
        Dim tcstr As String
        Dim skipitem As Boolean
        Dim completednotdue As Boolean
        Dim hascomp As Boolean
        Dim c As Integer
        Dim d As Integer
        ' rfcnt counts the rows written from recurrence occurrences across every appointment and
        ' is never reset, so the display refreshes after every fifth such row.
        Dim rfcnt As Integer = 1
        ' rx collects the occurrence dates of one recurring appointment. It starts with two slots
        ' holding the default Date value, and the row writer skips any slot that still holds that
        ' value.
        Dim rx(1) As Date
        Dim rxi As Integer
        Dim pattern As Outlook.RecurrencePattern
        Dim dtx As Date
        Dim tskstrt As Date
        Dim tskend As Date
        Dim enddt As Date
        Dim strtdt As Date
        Dim newdate As Date
        Dim apend As Date
        Dim docpath As String
        Dim task As Object
        Dim aptt As Object
        Dim completedonly As Boolean
        Dim incompleteonly As Boolean
        Dim startfilter As Boolean
        Dim fromdate As Date
        Dim todate As Date
        Dim namecol As Integer
        Dim callfrom As String
        Dim calendarmode As Boolean
        Dim defaultfolder As Boolean
        Dim templateloaded As Integer
        Dim namemode As String
        Dim arcount As Integer
        Dim splitin() As Char
        Dim nooption As Boolean
        Dim appointments As Boolean
        Dim currentfolder As Boolean
        Dim errmsg As String
        Dim daterange As String
        Dim tday As String
        Dim tmnth As String
        Dim tyear As String
        Dim tsday As String
        Dim tsmnth As String
        Dim tsyear As String
        Dim tcday As String
        Dim tcmnth As String
        Dim tcyear As String
        Dim numlines As Integer
        Dim numsym As Integer
        Dim tsdate As Date
        Dim tedate As Date
        Dim pcnt As Integer
        Dim newtask As Object
        Dim tskfold As Object
        Dim lvls() As String
        Dim lvl As Integer
        Dim lvlcnt As Integer
        Dim tname As String
        Dim cname As String
        Dim sdate As String
        Dim edate As String
        completedonly = False
        incompleteonly = False
        startfilter = False
        appointments = False
        currentfolder = False
        ' nooption stays True only when no recognised option was given. The run then ends at the
        ' check below without doing anything.
        nooption = True
        defaultfolder = False
        Dim outlinenames As Boolean = False
        hascomp = False
        completednotdue = False
        calendarmode = False
        ' From here on, any runtime error jumps to badstart, including a failed CDate parse of the
        ' option text or a failing COM call.
        On Error GoTo badstart
        ' The option string is read as plain text. Each option is recognised only by its first
        ' four characters, and the values after it are cut out by fixed positions.
        callfrom = Command()
        ' /d selects the default Outlook folder instead of the picker. Substring(3) drops the two
        ' characters plus one separator, so "/d opt1" leaves "opt1".
        If Left(callfrom, 2) = "/d" Then
            defaultfolder = True
            callfrom = callfrom.Substring(3)
        End If
        If Left(callfrom, 4) = "opt1" Then
            completedonly = True
            nooption = False
        End If
        If Left(callfrom, 4) = "opt2" Then
            incompleteonly = True
            nooption = False
        End If
        If Left(callfrom, 4) = "opt3" Then
            startfilter = True
            nooption = False
            ' The last ten characters are parsed as the start date. The task loop then skips tasks
            ' that start before it, or that are due before it when no start is set.
            fromdate = CDate(Right(callfrom, 10))
        End If
        If Left(callfrom, 4) = "opt4" Then
            ' The last 21 characters are read as two 10-character dates with one separator between
            ' them: the first ten become fromdate and the last ten become todate. Setting
            ' appointments switches the whole run to the calendar path.
            daterange = Right(callfrom, 21)
            fromdate = CDate(Left(daterange, 10))
            todate = CDate(Right(daterange, 10))
            appointments = True
            nooption = False
        End If
        If Left(callfrom, 4) = "opt5" Then
            ' opt5 starts the export. After "opt5" and a separator, the text holds a one-letter
            ' name mode, a separator, a two-digit column number, a separator and then the document
            ' path. For "opt5 S 03 " followed by the path, namemode is "S" and outline names are
            ' on. CInt("03") is 3, which newcol turns into column 8.
            callfrom = callfrom.Substring(5)
            namemode = Left(callfrom, 1)
            If UCase(namemode) = "S" Then
                outlinenames = True
            End If
            nooption = False
            callfrom = callfrom.Substring(2)
            namecol = newcol(CInt(Left(callfrom, 2)))
            splitin = callfrom.Substring(3).ToCharArray
            docpath = ""
            ' Copies the path characters into docpath starting at index 1. A double quote is not
            ' copied, and the extra increment of the loop counter also skips the character after
            ' it.
            For arcount = 1 To splitin.Length
                If splitin(arcount) <> """" Then
                    docpath = docpath & splitin(arcount)
                Else
                    arcount += 1
                End If
            Next
            ' The export needs none of the folder checks or the template, so control jumps
            ' straight past them.
            GoTo exporttasks
        End If
        If Left(callfrom, 4) = "opt6" Then
            currentfolder = True
            nooption = False
            ' Mid is 1-based, so the seventh character is the first one after "opt6" and a
            ' separator. A "C" in either case makes this a calendar run, which also reads a date
            ' range at the same positions as opt4.
            If UCase(Mid(callfrom, 7, 1)) = "C" Then
                calendarmode = True
            End If
        End If
        ' Uses the folder shown in the active Outlook window instead of asking for one, then jumps
        ' over the picker to the folder checks.
        If currentfolder Then
            nms = appPrj.GetNamespace("MAPI")
            nooption = False
            expl = appPrj.ActiveExplorer
            Folder = expl.currentfolder
            If calendarmode Then
                appointments = True
                daterange = Right(callfrom, 21)
                fromdate = CDate(Left(daterange, 10))
                todate = CDate(Right(daterange, 10))
            End If
            GoTo checkfolder
        End If
        If nooption = True Then
            Exit Sub
        End If
        ' Replaces the instance made at declaration. The MAPI namespace supplies both the folder
        ' picker and the default folders.
        appPrj = CreateObject("Outlook.application", "")
        nms = appPrj.GetNamespace("MAPI")
pickf:
        ' Without /d, the user picks a folder. With /d, the default folder for the mode is used:
        ' 13 is the tasks folder and 9 is the calendar, matching the item classes checked below.
        If defaultfolder = False Then
            Folder = nms.PickFolder()
        Else
            If appointments = False Then
                Folder = nms.GetDefaultFolder(13)
            End If
            If appointments Then
                Folder = nms.GetDefaultFolder(9)
            End If
        End If
checkfolder:
        ' If the picker was closed without a choice, Folder is Nothing, and reading Items raises
        ' error 91, which the handler turns into a silent exit. An empty folder sends control back
        ' to pickf for another choice.
        If Folder.Items.Count < 1 Then
            MsgBox("The selected folder contains no items.", MsgBoxStyle.Information, "Error")
            GoTo pickf
        End If
        ' Counts the items of class 48 (task items), and at least one is needed before the
        ' schedule is opened. The appointment branch below does the same with class 26.
        If appointments = False Then
            d = 0
            For c = 1 To Folder.Items.Count
                If Folder.Items(c).class = 48 Then d = d + 1
            Next
            If d <> 0 Then GoTo fgood
            MsgBox("No tasks were found in the chosen folder.", MsgBoxStyle.Information, "Error")
            GoTo pickf
        End If
        d = 0
        For c = 1 To Folder.Items.Count
            If Folder.Items(c).class = 26 Then d = d + 1
        Next
        If d = 0 Then
            MsgBox("No calendar appointments were found in the chosen folder.", MsgBoxStyle.Information, "Error")
            GoTo pickf
        End If
fgood:
        ' Creates the schedule application through COM and loads the import template into it. Only
        ' the statements between templateloaded = 0 and templateloaded = 1 have a type mismatch
        ' reported as a missing template.
        msppPrj = CreateObject("Milestones", "")
        msppPrj.Activate()
        ' templateloaded is 0 only while the template loads. This lets the handler report a
        ' type-mismatch error (13) from this call as a missing template instead of a generic error.
        templateloaded = 0
        msppPrj.template("olimport.mtp")
        templateloaded = 1
        ' Twenty columns are switched on before any cell is written, since the import writes to
        ' columns up to 13.
        msppPrj.use20columns()
        msppPrj.refresh()
        ' The schedule's date format code decides how every date string sent to it is built: "0"
        ' is month/day/year, "1" is day/month/year and "2" is year/month/day. strtdt and enddt
        ' start at the extreme years 2099 and 1900, so the first real task dates replace them.
        ' setrange later tells from those years that no date was found.
        datefmt = msppPrj.GetMilestonesDateFormatString
        Select Case datefmt
            Case "0"
                strtdt = CDate("12/31/2099")
                enddt = CDate("1/1/1900")
            Case "1"
                strtdt = CDate("31/12/2099")
                enddt = CDate("1/1/1900")
            Case "2"
                strtdt = CDate("2099/12/31")
                enddt = CDate("1900/1/1")
        End Select

        ' Appointment runs skip the task loop entirely. Both paths meet again at setrange.
        If appointments Then GoTo importappointments
        msppPrj.setstatusmessage("Importing Tasks...")
        ' milcnt is the schedule row being written. It only advances for tasks that pass the
        ' filters, so skipped items leave no empty rows.
        milcnt = 1
        ' skipitem marks the current task to be skipped and is reset for each item.
        For Each task In Folder.Items
            hascomp = False
            completednotdue = False
            skipitem = False
            ' Outlook uses the year 4501 for a task date that is not set, and the filters and
            ' symbol choices below test for that year.
            If task.Class = 48 Then
                tskstrt = task.StartDate
                tskend = task.DueDate
                ' Completed-only needs both Status 2 and 100 percent. Incomplete-only drops a task
                ' if either one holds, so a task at 100 percent with any other status falls in
                ' neither set.
                If completedonly Then
                    If task.Status <> 2 Then
                        skipitem = True
                    End If
                    If task.PercentComplete <> 100 Then
                        skipitem = True
                    End If
                End If
                If incompleteonly Then
                    If task.Status = 2 Then
                        skipitem = True
                    End If
                    If task.PercentComplete = 100 Then
                        skipitem = True
                    End If
                End If
                ' Each date is tested by year, then month, then day, which amounts to a date-only
                ' comparison that ignores the time. For example, a start on the same day as
                ' fromdate but later in the day is kept. A task without a start date is judged by
                ' its due date instead.
                If startfilter Then
                    If tskstrt.Year = 4501 Then
                        If tskend.Year < fromdate.Year Then
                            skipitem = True
                        End If
                        If tskend.Year = fromdate.Year And tskend.Month < fromdate.Month Then
                            skipitem = True
                        End If
                        If tskend.Year = fromdate.Year And tskend.Month = fromdate.Month And tskend.Day < fromdate.Day Then
                            skipitem = True
                        End If
                    End If
                    If tskstrt.Year <> 4501 Then
                        If tskstrt.Year < fromdate.Year Then
                            skipitem = True
                        End If
                        If tskstrt.Year = fromdate.Year And tskstrt.Month < fromdate.Month Then
                            skipitem = True
                        End If
                        If tskstrt.Year = fromdate.Year And tskstrt.Month = fromdate.Month And tskstrt.Day < fromdate.Day Then
                            skipitem = True
                        End If
                    End If
                End If
                ' The filters only set skipitem. The task is dropped here, after all of them have
                ' run, and milcnt is not advanced.
                If skipitem Then
                    Continue For
                End If
                ' Outlook importance 0, 1 and 2 (low, normal, high) is written to column 11 as
                ' "4", "1" and "3". Column 12 gets the status plus one, so status 0 becomes 1.
                If task.Importance = 0 Then
                    msppPrj.putcell(milcnt, 11, "4")
                End If
                If task.Importance = 1 Then
                    msppPrj.putcell(milcnt, 11, "1")
                End If
                If task.Importance = 2 Then
                    msppPrj.putcell(milcnt, 11, "3")
                End If
                msppPrj.putcell(milcnt, 12, task.Status + 1)
                msppPrj.PutCell(milcnt, 5, task.Subject)
                msppPrj.putcell(milcnt, 3, task.Categories)
                msppPrj.putcell(milcnt, 4, task.Owner)
                ' The date parts are taken as strings even when a date is unset, so they then hold
                ' the parts of a 4501 date. Inside the format switch, only hascomp guards the
                ' completion text.
                tday = task.DueDate.Day
                tmnth = task.DueDate.Month
                tyear = task.DueDate.Year
                tsday = task.StartDate.Day
                tsmnth = task.StartDate.Month
                tsyear = task.StartDate.Year
                ' hascomp means a completion date is set. completednotdue adds that it differs
                ' from the due date, and that is the only case that draws a completion symbol.
                If task.DateCompleted.Year <> 4501 Then
                    hascomp = True
                    If task.DateCompleted <> task.DueDate Then
                        completednotdue = True
                    End If
                End If
                tcday = task.DateCompleted.Day
                tcmnth = task.DateCompleted.Month
                tcyear = task.DateCompleted.Year
                ' Despite their names, strt holds the due date text and fin holds the start date
                ' text. These three lines build defaults that the format switch replaces for each
                ' known code.
                strt = tyear & "/" & tmnth & "/" & tday
                fin = tsmnth & "/" & tsday & "/" & tsyear
                tcstr = tcmnth & "/" & tcday & "/" & tcyear
                Select Case datefmt
                    Case "0"
                        strt = tmnth & "/" & tday & "/" & tyear
                        fin = tsmnth & "/" & tsday & "/" & tsyear
                        If hascomp Then
                            tcstr = tcmnth & "/" & tcday & "/" & tcyear
                        End If
                    Case "1"
                        strt = tday & "/" & tmnth & "/" & tyear
                        fin = tsday & "/" & tsmnth & "/" & tsyear
                        If hascomp Then
                            tcstr = tcday & "/" & tcmnth & "/" & tcyear
                        End If
                    Case "2"
                        strt = tyear & "/" & tmnth & "/" & tday
                        fin = tsyear & "/" & tsmnth & "/" & tsday
                        If hascomp Then
                            tcstr = tcyear & "/" & tcmnth & "/" & tcday
                        End If
                End Select
                ' A task with neither date gets no symbols and does not move the schedule range.
                ' Otherwise, symbols are added in date order. The notes go to the due-date symbol
                ' (type 2) by its position in that order: 1 when it comes first, and 2 or 3 when a
                ' start or completion date comes before it. With completedonly, the notes
                ' summarise owner, work and billing; otherwise they hold the task body.
                If task.StartDate.Year = 4501 And task.DueDate.Year = 4501 Then
                Else
                    ' With no start date, only the due symbol and, when the dates differ, a
                    ' completion symbol are added. A task completed after its due date gets due
                    ' then completion, with notes on 1. A task completed before its due date gets
                    ' completion then due, with notes on 2.
                    If task.StartDate.Year = 4501 Then
                        If completednotdue Then
                            If task.DateCompleted > task.DueDate Then
                                msppPrj.addsymbol(milcnt, strt, 2, 4, 2)
                                msppPrj.addsymbol(milcnt, tcstr, 8)
                                If completedonly Then
                                    msppPrj.setsymbolproperty(milcnt, 1, "symbolnotes", "Owner: " & task.Owner & vbCrLf & "Total Work: " & task.TotalWork & vbCrLf & "Actual Work: " & task.ActualWork & vbCrLf & "Billing Info: " & task.BillingInformation & vbCrLf)
                                Else
                                    msppPrj.setsymbolproperty(milcnt, 1, "symbolnotes", task.Body)
                                End If
                            End If
                            If task.DateCompleted < task.DueDate Then
                                msppPrj.addsymbol(milcnt, tcstr, 8, 4, 2)
                                msppPrj.addsymbol(milcnt, strt, 2)
                                If completedonly Then
                                    msppPrj.setsymbolproperty(milcnt, 2, "symbolnotes", "Owner: " & task.Owner & vbCrLf & "Total Work: " & task.TotalWork & vbCrLf & "Actual Work: " & task.ActualWork & vbCrLf & "Billing Info: " & task.BillingInformation & vbCrLf)
                                Else
                                    msppPrj.setsymbolproperty(milcnt, 2, "symbolnotes", task.Body)
                                End If
                            End If
                        Else
                            msppPrj.addsymbol(milcnt, strt, 2)
                            If completedonly Then
                                msppPrj.setsymbolproperty(milcnt, 1, "symbolnotes", "Owner: " & task.Owner & vbCrLf & "Total Work: " & task.TotalWork & vbCrLf & "Actual Work: " & task.ActualWork & vbCrLf & "Billing Info: " & task.BillingInformation & vbCrLf)
                            Else
                                msppPrj.setsymbolproperty(milcnt, 1, "symbolnotes", task.Body)
                            End If
                        End If
                    ElseIf completednotdue Then
                        If task.DateCompleted < task.StartDate Then
                            msppPrj.addsymbol(milcnt, tcstr, 8, 4, 3)
                            msppPrj.addsymbol(milcnt, fin, 1, 1, 3)
                            msppPrj.addsymbol(milcnt, strt, 2)
                            If completedonly Then
                                msppPrj.setsymbolproperty(milcnt, 3, "symbolnotes", "Owner: " & task.Owner & vbCrLf & "Total Work: " & task.TotalWork & vbCrLf & "Actual Work: " & task.ActualWork & vbCrLf & "Billing Info: " & task.BillingInformation & vbCrLf)
                            Else
                                msppPrj.setsymbolproperty(milcnt, 3, "symbolnotes", task.Body)
                            End If
                        End If
                        If task.DateCompleted > task.StartDate _
                        And task.DateCompleted < task.DueDate Then
                            msppPrj.addsymbol(milcnt, fin, 1, 1, 3)
                            msppPrj.addsymbol(milcnt, tcstr, 8, 4, 3)
                            msppPrj.addsymbol(milcnt, strt, 2)
                            If completedonly Then
                                msppPrj.setsymbolproperty(milcnt, 3, "symbolnotes", "Owner: " & task.Owner & vbCrLf & "Total Work: " & task.TotalWork & vbCrLf & "Actual Work: " & task.ActualWork & vbCrLf & "Billing Info: " & task.BillingInformation & vbCrLf)
                            Else
                                msppPrj.setsymbolproperty(milcnt, 3, "symbolnotes", task.Body)
                            End If
                        End If
                        If task.DateCompleted > task.DueDate Then
                            msppPrj.addsymbol(milcnt, fin, 1, 1, 2)
                            msppPrj.addsymbol(milcnt, strt, 2, 4, 3)
                            msppPrj.addsymbol(milcnt, tcstr, 8)
                            If completedonly Then
                                msppPrj.setsymbolproperty(milcnt, 2, "symbolnotes", "Owner: " & task.Owner & vbCrLf & "Total Work: " & task.TotalWork & vbCrLf & "Actual Work: " & task.ActualWork & vbCrLf & "Billing Info: " & task.BillingInformation & vbCrLf)
                            Else
                                msppPrj.setsymbolproperty(milcnt, 2, "symbolnotes", task.Body)
                            End If
                        End If
                    Else
                        ' Start and due are set with no distinct completion date. The start symbol
                        ' comes first and the due symbol second, so the notes go on symbol 2.
                        msppPrj.addsymbol(milcnt, fin, 1, 1, 2)
                        msppPrj.addsymbol(milcnt, strt, 2)
                        If completedonly Then
                            msppPrj.setsymbolproperty(milcnt, 2, "symbolnotes", "Owner: " & task.Owner & vbCrLf & "Total Work: " & task.TotalWork & vbCrLf & "Actual Work: " & task.ActualWork & vbCrLf & "Billing Info: " & task.BillingInformation & vbCrLf)
                        Else
                            msppPrj.setsymbolproperty(milcnt, 2, "symbolnotes", task.Body)
                        End If
                    End If
                    ' Keeps the earliest start and the latest due seen so far, using the same
                    ' year, month, day cascade as the filter. A missing start keeps year 4501 and
                    ' so never replaces a strtdt at or below 2099. For example, with strtdt still
                    ' at 2099, any start in an earlier year replaces it at the first test.
                    If tskstrt.Year < strtdt.Year Then strtdt = tskstrt
                    If tskstrt.Year = strtdt.Year And tskstrt.Month < strtdt.Month Then strtdt = tskstrt
                    If tskstrt.Year = strtdt.Year And tskstrt.Month = strtdt.Month And tskstrt.Day < strtdt.Day Then strtdt = tskstrt

                    If tskend.Year > enddt.Year Then enddt = tskend
                    If tskend.Year = enddt.Year And tskend.Month > enddt.Month Then enddt = tskend
                    If tskend.Year = enddt.Year And tskend.Month = enddt.Month And tskend.Day > enddt.Day Then enddt = tskend
                End If
                ' Percent complete is set after the symbols. sortsymbols then reorders the row's
                ' symbols, after the notes were already attached by index.
                msppPrj.setpercentcomplete(milcnt, task.PercentComplete)
                msppPrj.setstatusmessage("Reading Task: " & CStr(milcnt))
                msppPrj.sortsymbols(milcnt)
                milcnt += 1
            End If
        Next
        GoTo setrange
importappointments:
        ' Appointment runs reshape the template into a calendar view: 30 lines per page, no
        ' legend, and the same grid settings on three levels. Column 5 is headed as the
        ' appointment and column 2 as the date, and columns 1, 3, 4, 11, 12 and 13 are hidden.
        msppPrj.setlinesperpage(30)
        msppPrj.setlegendheight(0)
        msppPrj.setschedulegridlinesandshades(0, 7, 0, 7, 7, 0, 1)
        msppPrj.setschedulegridlinesandshades(1, 7, 0, 7, 7, 0, 1)
        msppPrj.setschedulegridlinesandshades(2, 7, 0, 7, 7, 0, 1)
        msppPrj.setstatusmessage("Importing appointments...")
        msppPrj.setcolumnproperty(5, "columnheadingline1", "Appointment")
        msppPrj.setcolumnproperty(5, "columnheadingline2", "")
        msppPrj.setcolumnproperty(1, "hidden", "yes")
        msppPrj.setcolumnproperty(3, "hidden", "yes")
        msppPrj.setcolumnproperty(4, "hidden", "yes")
        msppPrj.setcolumnproperty(2, "columnheadingline1", "Date")
        msppPrj.setcolumnproperty(2, "columnheadingline2", "")
        msppPrj.setcolumnproperty(11, "hidden", "yes")
        msppPrj.setcolumnproperty(12, "hidden", "yes")
        msppPrj.setcolumnproperty(13, "hidden", "yes")
        msppPrj.refresh()
        milcnt = 1
        ' First pass over the calendar: writes one row for each appointment whose start and end
        ' fall within fromdate to todate, comparing dates only. Recurring items are written here
        ' once, from their own Start and End. Their further occurrences are added by a later pass.
        For Each aptt In Folder.Items
            skipitem = False
            If aptt.Class = 26 Then
                tskstrt = aptt.Start
                tskend = aptt.End
                If tskstrt.Year < fromdate.Year Then
                    skipitem = True
                End If
                If tskstrt.Year = fromdate.Year And tskstrt.Month < fromdate.Month Then
                    skipitem = True
                End If
                If tskstrt.Year = fromdate.Year And tskstrt.Month = fromdate.Month And tskstrt.Day < fromdate.Day Then
                    skipitem = True
                End If
                If tskend.Year > todate.Year Then
                    skipitem = True
                End If
                If tskend.Year = todate.Year And tskend.Month > todate.Month Then
                    skipitem = True
                End If
                If tskend.Year = todate.Year And tskend.Month = todate.Month And tskend.Day > todate.Day Then
                    skipitem = True
                End If
                If skipitem Then
                    Continue For
                End If
                ' The row title is the subject, followed by the location in brackets when one is
                ' set.
                If aptt.Location = "" Then
                    msppPrj.PutCell(milcnt, 5, aptt.Subject)
                Else
                    msppPrj.putcell(milcnt, 5, aptt.Subject & " (" & aptt.Location & ")")
                End If
                ' Here strt holds the end date text and fin holds the start date text, formatted
                ' the same way as task dates.
                tday = aptt.End.Day
                tmnth = aptt.End.Month
                tyear = aptt.End.Year
                tsday = aptt.Start.Day
                tsmnth = aptt.Start.Month
                tsyear = aptt.Start.Year
                strt = tyear & "/" & tmnth & "/" & tday
                fin = tsyear & "/" & tsmnth & "/" & tsday
                Select Case datefmt
                    Case "0"
                        strt = tmnth & "/" & tday & "/" & tyear
                        fin = tsmnth & "/" & tsday & "/" & tsyear
                    Case "1"
                        strt = tday & "/" & tmnth & "/" & tyear
                        fin = tsday & "/" & tsmnth & "/" & tsyear
                    Case "2"
                        strt = tyear & "/" & tmnth & "/" & tday
                        fin = tsyear & "/" & tsmnth & "/" & tsday
                End Select
                ' Timed appointments get a start symbol (type 5) and an end symbol (type 6), each
                ' carrying its hour and minute. All-day ones get the same two symbols without
                ' times. The body always goes on the second symbol as notes.
                If aptt.AllDayEvent = False Then
                    msppPrj.addsymbol(milcnt, fin, 5, 3, 2)
                    msppPrj.setsymbolproperty(milcnt, 1, "symbolhour", aptt.Start.Hour)
                    msppPrj.setsymbolproperty(milcnt, 1, "symbolminute", aptt.Start.Minute)
                    msppPrj.addsymbol(milcnt, strt, 6)
                    msppPrj.setsymbolproperty(milcnt, 2, "symbolhour", aptt.End.Hour)
                    msppPrj.setsymbolproperty(milcnt, 2, "symbolminute", aptt.End.Minute)
                    msppPrj.setsymbolproperty(milcnt, 2, "symbolnotes", "Appointment Body: " & aptt.Body)
                Else
                    msppPrj.addsymbol(milcnt, fin, 5, 3, 2)
                    msppPrj.addsymbol(milcnt, strt, 6)
                    msppPrj.setsymbolproperty(milcnt, 2, "symbolnotes", "Appointment Body: " & aptt.Body)
                End If
                msppPrj.setstatusmessage("Reading Appt: " & CStr(milcnt))
                msppPrj.sortsymbols(milcnt)
                milcnt += 1
            End If
        Next
        ' For appointments, the schedule range is exactly the requested range. setrange only
        ' adjusts task ranges.
        strtdt = fromdate
        enddt = todate
setrange:
        ' Fills in and rounds the task range. If no due date was found (enddt still in 1900), the
        ' end is set two months after the schedule's current date. If no start was found, the
        ' start is set two months before the end. The start is then pulled back to day 1 of its
        ' month.
        If Not appointments Then
            If enddt.Year = 1900 Then
                newdate = msppPrj.getcurrentdate
                enddt = newdate.AddMonths(2)
            End If
            If strtdt.Year = 2099 Then
                strtdt = enddt
                strtdt = strtdt.AddMonths(-2)
            End If
            If strtdt.Year = 4501 Then
                strtdt = enddt
                strtdt = strtdt.AddMonths(-2)
            End If
            If strtdt.Day > 1 Then
                strtdt = strtdt.AddDays(-(strtdt.Day - 1))
            End If
            ' An end before day 30 is moved back by its own day number to the previous month's
            ' last day, then forward one month. So the 15th of a 31-day month that follows a
            ' 28-day month becomes the 28th; after a 30-day month it becomes the 30th.
            If enddt.Day < 30 Then
                enddt = enddt.AddDays(-(enddt.Day))
                enddt = enddt.AddMonths(1)
            End If
            ' If the end still lies before 1950, the range is rebuilt from fromdate: the end
            ' becomes three months after it, and the start becomes the first of fromdate's month.
            If enddt.Year < 1950 Then
                enddt = fromdate
                enddt = enddt.AddMonths(3)
                If enddt.Day < 30 Then enddt = enddt.AddDays(-(enddt.Day))
                strtdt = fromdate
                If strtdt.Day > 1 Then
                    strtdt = strtdt.AddDays(-(strtdt.Day - 1))
                End If
            End If
        End If
        If appointments Then
            ' Chooses the date headings from the span in days of the year. Under 15 days gives
            ' daily headings, and under 2 days adds hourly ones. Under 80 days gives daily
            ' headings on two levels, and under 180 days gives weekly ones. For example, a 10-day
            ' range gets daily headings only. DayOfYear ignores the year, so when the years
            ' differ, both heading levels are turned off below, whatever the span.
            If enddt.DayOfYear - strtdt.DayOfYear < 15 Then
                msppPrj.setdateheading(3, "daily", 4)
                msppPrj.setfontsize(8, 8)
                If enddt.DayOfYear - strtdt.DayOfYear < 2 Then
                    msppPrj.setdateheading(4, "hourly", 2)
                    msppPrj.setfontsize(9, 7)
                End If
            ElseIf enddt.DayOfYear - strtdt.DayOfYear < 80 Then
                msppPrj.setdateheading(3, "daily", 2)
                msppPrj.setfontsize(8, 7)
                msppPrj.setdateheading(4, "daily", 1)
                msppPrj.setfontsize(9, 7)
            ElseIf enddt.DayOfYear - strtdt.DayOfYear < 180 Then
                msppPrj.setdateheading(3, "weekly", 1)
                msppPrj.setfontsize(8, 7)
            End If
            If enddt.Year - strtdt.Year > 0 Then
                msppPrj.setdateheading(3, "none", 0)
                msppPrj.setdateheading(4, "none", 0)
            End If
        End If
        ' The final range is written in the schedule's date format. The year/month/day text stays
        ' as the default when the code is none of the three.
        strt = CStr(strtdt.Year) & "/" & CStr(strtdt.Month) & "/" & CStr(strtdt.Day)
        fin = CStr(enddt.Year) & "/" & CStr(enddt.Month) & "/" & CStr(enddt.Day)
        Select Case datefmt
            Case "0"
                strt = CStr(strtdt.Month) & "/" & CStr(strtdt.Day) & "/" & CStr(strtdt.Year)
                fin = CStr(enddt.Month) & "/" & CStr(enddt.Day) & "/" & CStr(enddt.Year)
            Case "1"
                strt = CStr(strtdt.Day) & "/" & CStr(strtdt.Month) & "/" & CStr(strtdt.Year)
                fin = CStr(enddt.Day) & "/" & CStr(enddt.Month) & "/" & CStr(enddt.Year)
            Case "2"
                strt = CStr(strtdt.Year) & "/" & CStr(strtdt.Month) & "/" & CStr(strtdt.Day)
                fin = CStr(enddt.Year) & "/" & CStr(enddt.Month) & "/" & CStr(enddt.Day)
        End Select
        msppPrj.setstartandenddates(strt, fin)
        ' Second pass: expands each recurring appointment into occurrence dates inside fromdate to
        ' todate, then writes one extra row per date. Non-recurring items are skipped, as are
        ' patterns that end before fromdate or start after todate. milcnt restarts at 1 and rx is
        ' reset for every item.
        If appointments Then
            For Each aptt In Folder.Items
                milcnt = 1
                ReDim rx(1)
                skipitem = False
                If aptt.Class = 26 Then
                    If aptt.IsRecurring Then
                        pattern = aptt.GetRecurrencePattern()
                        If pattern.PatternEndDate < fromdate Then skipitem = True
                        If pattern.PatternStartDate > todate Then skipitem = True
                    Else
                        skipitem = True
                    End If
                    If skipitem Then
                        Continue For
                    End If
                    ' RecurrenceType selects the walk: 0 daily, 1 weekly, 2 monthly, 3 monthly on
                    ' the nth weekday, 5 yearly and 6 yearly on the nth weekday. Each walk stops
                    ' once it passes PatternEndDate or todate. It keeps only dates after
                    ' PatternStartDate, since the first pass already wrote the item itself. Dates
                    ' outside the range, or matching a deleted exception, are dropped.
                    Select Case CInt(pattern.RecurrenceType)
                        Case 0
                            ' The first date tried is one interval after the pattern start, so the
                            ' start itself is not repeated. An Interval below 1 steps one day. For
                            ' Interval 3, the candidates are the start plus 3, 6, 9 days and so
                            ' on.
                            dtx = pattern.PatternStartDate
                            dtx = dtx.AddDays(pattern.Interval)
                            Do
                                If dtx > pattern.PatternEndDate Or dtx > todate Then Exit Do
                                If dtx >= fromdate And dtx <= todate Then
                                    ' A deleted exception removes a candidate only when its
                                    ' OriginalDate equals the candidate exactly, time included.
                                    ' Other exceptions do not change the dates.
                                    For d = 1 To pattern.Exceptions.Count
                                        If pattern.Exceptions.Item(d).Deleted = True Then
                                            If dtx = pattern.Exceptions.Item(d).OriginalDate Then
                                                GoTo nextdaily
                                            End If
                                        End If
                                    Next
                                    ' ReDim Preserve grows rx to milcnt + 1 slots, and the date
                                    ' goes into slot milcnt - 1. One trailing slot therefore
                                    ' always keeps the default Date and is skipped when the rows
                                    ' are written.
                                    ReDim Preserve rx(milcnt)
                                    rx(milcnt - 1) = dtx
                                    milcnt += 1
                                End If
nextdaily:
                                If pattern.Interval < 1 Then
                                    dtx = dtx.AddDays(1)
                                Else
                                    dtx = dtx.AddDays(pattern.Interval)
                                End If
                            Loop
                        Case 1
                            ' Weekly walk: rewinds to the Sunday of the start's week, then checks
                            ' Sunday through Saturday against DayOfWeekMask through bindays. After
                            ' Saturday it goes back to Sunday and jumps Interval weeks. Take a
                            ' Wednesday start, mask 34 (Monday and Friday) and Interval 2. The
                            ' first week gives only Friday, because Monday is before the start;
                            ' the next week is skipped, and the third week gives both Monday and
                            ' Friday.
                            dtx = pattern.PatternStartDate
                            If dtx.DayOfWeek = DayOfWeek.Sunday Then GoTo weekloop
                            Do
                                If dtx.DayOfWeek <> DayOfWeek.Sunday Then
                                    dtx = dtx.AddDays(-1)
                                Else
                                    Exit Do
                                End If
                            Loop
weekloop:
                            ' The outer loop ends when the week's Sunday passes PatternEndDate or
                            ' todate. Days within a week are still checked one by one against both
                            ' limits.
                            Do Until dtx > pattern.PatternEndDate Or dtx > todate
                                Do
                                    If dtx > pattern.PatternStartDate And dtx <= pattern.PatternEndDate Then
                                        If bindays(dtx.DayOfWeek) And pattern.DayOfWeekMask Then
                                            If dtx >= fromdate And dtx <= todate Then
                                                For d = 1 To pattern.Exceptions.Count
                                                    If pattern.Exceptions.Item(d).Deleted = True Then
                                                        If dtx = pattern.Exceptions.Item(d).OriginalDate Then
                                                            GoTo nextweekday
                                                        End If
                                                    End If
                                                Next
                                                ReDim Preserve rx(milcnt)
                                                rx(milcnt - 1) = dtx
                                                milcnt += 1
                                            End If
                                        End If
                                    End If
nextweekday:
                                    If dtx.DayOfWeek = DayOfWeek.Saturday Then Exit Do
                                    dtx = dtx.AddDays(1)
                                Loop
                                ' The inner loop stops on Saturday, so this rewind lands six days
                                ' back, on the same week's Sunday, before the interval jump.
                                If dtx.DayOfWeek <> DayOfWeek.Sunday Then
                                    Do
                                        If dtx.DayOfWeek <> DayOfWeek.Sunday Then
                                            dtx = dtx.AddDays(-1)
                                        Else
                                            Exit Do
                                        End If
                                    Loop
                                End If
                                If pattern.Interval < 1 Then
                                    dtx = dtx.AddDays(7)
                                Else
                                    dtx = dtx.AddDays(pattern.Interval * 7)
                                End If
                            Loop
                        Case 2
                            ' Monthly: each pass rewinds to day 1 and walks forward to DayOfMonth.
                            ' Take a pattern starting on the 20th with DayOfMonth 15: the first
                            ' result is the 15th of that same month, which is not after the start
                            ' and is dropped. The next month's 15th is kept. A DayOfMonth past the
                            ' end of a month, such as 31 in April, falls on its last day.
                            dtx = pattern.PatternStartDate
                            Do Until dtx > pattern.PatternEndDate Or dtx > todate
                                Do Until dtx.Day = 1
                                    dtx = dtx.AddDays(-1)
                                Loop
                                Do
                                    If dtx.Day = pattern.DayOfMonth Or dtx.Day = DateTime.DaysInMonth(dtx.Year, dtx.Month) Then
                                        Exit Do
                                    Else
                                        dtx = dtx.AddDays(1)
                                    End If
                                Loop
                                If dtx > pattern.PatternStartDate And dtx <= pattern.PatternEndDate Then
                                    If dtx >= fromdate And dtx <= todate Then
                                        For d = 1 To pattern.Exceptions.Count
                                            If pattern.Exceptions.Item(d).Deleted = True Then
                                                If dtx = pattern.Exceptions.Item(d).OriginalDate Then
                                                    GoTo nextmonthly
                                                End If
                                            End If
                                        Next
                                        ReDim Preserve rx(milcnt)
                                        rx(milcnt - 1) = dtx
                                        milcnt += 1
                                    End If
                                End If
nextmonthly:
                                If pattern.Interval < 1 Then
                                    dtx = dtx.AddMonths(1)
                                Else
                                    dtx = dtx.AddMonths(pattern.Interval)
                                End If
                            Loop
                        ' Nth weekday of the month: counts days from day 1 whose bit is in the
                        ' mask and stops on the Instance-th one. For example, Instance 2 with the
                        ' Tuesday bit (4) stops on the second Tuesday. Instance 5 is the last one,
                        ' the fourth in a month with only four. counter1 is reset after each month.
                        Case 3
                            Dim counter1 As Integer
                            counter1 = 0
                            dtx = pattern.PatternStartDate
                            ' The loop test uses the first day of dtx's month. A month whose first
                            ' day is within the limits is therefore searched, even if the pattern
                            ' or range ends partway through it.
                            Do Until dtx.AddDays(1 - dtx.Day) > pattern.PatternEndDate Or dtx.AddDays(1 - dtx.Day) > todate
                                Do Until dtx.Day = 1
                                    dtx = dtx.AddDays(-1)
                                Loop
                                Dim lastmatch As Date
                                lastmatch = dtx.Date
                                For d = 1 To DateTime.DaysInMonth(dtx.Year, dtx.Month)
                                    If bindays(dtx.DayOfWeek) And pattern.DayOfWeekMask Then
                                        counter1 += 1
                                        lastmatch = dtx
                                    End If
                                    If counter1 = pattern.Instance Then
                                        Exit For
                                    End If
                                    dtx = dtx.AddDays(1)
                                Next
                                ' When the month has fewer matches than Instance, dtx falls back
                                ' to the last match found. With no match at all, it stays on the
                                ' month's first day.
                                If counter1 <> pattern.Instance Then dtx = lastmatch
                                If dtx > pattern.PatternStartDate And dtx <= pattern.PatternEndDate Then
                                    If dtx >= fromdate And dtx <= todate Then
                                        For d = 1 To pattern.Exceptions.Count
                                            If pattern.Exceptions.Item(d).Deleted = True Then
                                                If dtx = pattern.Exceptions.Item(d).OriginalDate Then
                                                    GoTo nextnthweekday
                                                End If
                                            End If
                                        Next
                                        ReDim Preserve rx(milcnt)
                                        rx(milcnt - 1) = dtx
                                        milcnt += 1
                                    End If
                                End If
nextnthweekday:
                                If pattern.Interval < 1 Then
                                    dtx = dtx.AddMonths(1)
                                Else
                                    dtx = dtx.AddMonths(pattern.Interval)
                                End If
                                counter1 = 0
                            Loop
                        Case 5
                            ' Yearly on a fixed date: rewinds to the first day of the year, moves
                            ' by months to MonthOfYear and then by days to DayOfMonth. The date is
                            ' kept only if both the month and the day still match. The step is
                            ' Interval months, or 12 months when Interval is below 1.
                            dtx = pattern.PatternStartDate
                            Do Until dtx > pattern.PatternEndDate Or dtx > todate
                                Do Until dtx.DayOfYear = 1
                                    dtx = dtx.AddDays(-1)
                                Loop
                                Do
                                    If dtx.Month = pattern.MonthOfYear Then
                                        Exit Do
                                    Else
                                        dtx = dtx.AddMonths(1)
                                    End If
                                Loop
                                Do
                                    If dtx.Day = pattern.DayOfMonth Then
                                        Exit Do
                                    Else
                                        dtx = dtx.AddDays(1)
                                    End If
                                Loop
                                If dtx.Month = pattern.MonthOfYear And dtx.Day = pattern.DayOfMonth Then
                                    If dtx > pattern.PatternStartDate And dtx <= pattern.PatternEndDate Then
                                        If dtx >= fromdate And dtx <= todate Then
                                            For d = 1 To pattern.Exceptions.Count
                                                If pattern.Exceptions.Item(d).Deleted = True Then
                                                    If dtx = pattern.Exceptions.Item(d).OriginalDate Then
                                                        GoTo nextyearly
                                                    End If
                                                End If
                                            Next
                                            ReDim Preserve rx(milcnt)
                                            rx(milcnt - 1) = dtx
                                            milcnt += 1
                                        End If
                                    End If
                                End If
nextyearly:
                                If pattern.Interval < 1 Then
                                    dtx = dtx.AddMonths(12)
                                Else
                                    dtx = dtx.AddMonths(pattern.Interval)
                                End If
                            Loop
                        Case 6
                            ' Yearly on the nth weekday: finds MonthOfYear within dtx's year, then
                            ' counts mask days from that month's first day as in the monthly nth
                            ' case. When there are fewer matches than Instance, it falls back to
                            ' lastmatch. counter is reset after each pass, and the step is
                            ' Interval months, or one month below 1.
                            Dim counter As Integer
                            Dim lastmatch As Date
                            counter = 0
                            dtx = pattern.PatternStartDate
                            Do Until dtx.AddDays(1 - dtx.Day) > pattern.PatternEndDate Or dtx.AddDays(1 - dtx.Day) > todate
                                Do Until dtx.DayOfYear = 1
                                    dtx = dtx.AddDays(-1)
                                Loop
                                Do
                                    If dtx.Month = pattern.MonthOfYear Then
                                        Exit Do
                                    Else
                                        dtx = dtx.AddMonths(1)
                                    End If
                                Loop
                                For d = 1 To DateTime.DaysInMonth(dtx.Year, dtx.Month)
                                    If bindays(dtx.DayOfWeek) And pattern.DayOfWeekMask Then
                                        counter += 1
                                        lastmatch = dtx
                                    End If
                                    If counter = pattern.Instance Then
                                        Exit For
                                    End If
                                    dtx = dtx.AddDays(1)
                                Next
                                If counter <> pattern.Instance Then dtx = lastmatch
                                If dtx > pattern.PatternStartDate And dtx <= pattern.PatternEndDate Then
                                    If dtx >= fromdate And dtx <= todate Then
                                        For d = 1 To pattern.Exceptions.Count
                                            If pattern.Exceptions.Item(d).Deleted = True Then
                                                If dtx = pattern.Exceptions.Item(d).OriginalDate Then
                                                    GoTo nextyearlynth
                                                End If
                                            End If
                                        Next
                                        ReDim Preserve rx(milcnt)
                                        rx(milcnt - 1) = dtx
                                        milcnt += 1
                                    End If
                                End If
nextyearlynth:
                                If pattern.Interval < 1 Then
                                    dtx = dtx.AddMonths(1)
                                Else
                                    dtx = dtx.AddMonths(pattern.Interval)
                                End If
                                counter = 0
                            Loop
                    End Select
                    ' New rows are appended after the last used line, so they follow the rows
                    ' written by the first pass. Slots still holding the default Date are not
                    ' written.
                    If rx.Length > 0 Then
                        milcnt = msppPrj.getlastusedline + 1
                        For rxi = 0 To rx.Length - 1
                            dtx = rx(rxi)
                            If rx(rxi) <> #12:00:00 AM# Then
                                If aptt.Location = "" Then
                                    msppPrj.PutCell(milcnt, 5, aptt.Subject)
                                Else
                                    msppPrj.putcell(milcnt, 5, aptt.Subject & " (" & aptt.Location & ")")
                                End If
                                ' apend is the occurrence plus the item's Duration in minutes, so
                                ' a long enough duration puts the end symbol on a later day. For
                                ' example, an occurrence at midnight with 1500 minutes ends on the
                                ' next day. Hours and minutes for both symbols come from the
                                ' item's own Start and End.
                                apend = rx(rxi).AddMinutes(aptt.Duration)
                                tday = apend.Day
                                tmnth = apend.Month
                                tyear = apend.Year
                                tsday = rx(rxi).Day
                                tsmnth = rx(rxi).Month
                                tsyear = rx(rxi).Year
                                strt = tyear & "/" & tmnth & "/" & tday
                                fin = tsyear & "/" & tsmnth & "/" & tsday
                                Select Case datefmt
                                    Case "0"
                                        strt = tmnth & "/" & tday & "/" & tyear
                                        fin = tsmnth & "/" & tsday & "/" & tsyear
                                    Case "1"
                                        strt = tday & "/" & tmnth & "/" & tyear
                                        fin = tsday & "/" & tsmnth & "/" & tsyear
                                    Case "2"
                                        strt = tyear & "/" & tmnth & "/" & tday
                                        fin = tsyear & "/" & tsmnth & "/" & tsday
                                End Select
                                If aptt.AllDayEvent = False Then
                                    msppPrj.addsymbol(milcnt, fin, 5, 3, 2)
                                    msppPrj.setsymbolproperty(milcnt, 1, "symbolhour", aptt.Start.Hour)
                                    msppPrj.setsymbolproperty(milcnt, 1, "symbolminute", aptt.Start.Minute)
                                    msppPrj.addsymbol(milcnt, strt, 6)
                                    msppPrj.setsymbolproperty(milcnt, 2, "symbolhour", aptt.End.Hour)
                                    msppPrj.setsymbolproperty(milcnt, 2, "symbolminute", aptt.End.Minute)
                                    msppPrj.setsymbolproperty(milcnt, 2, "symbolnotes", "Appointment Body: " & aptt.Body)
                                Else
                                    msppPrj.addsymbol(milcnt, fin, 5, 3, 2)
                                    msppPrj.addsymbol(milcnt, strt, 6)
                                    msppPrj.setsymbolproperty(milcnt, 2, "symbolnotes", "Appointment Body: " & aptt.Body)
                                End If
                                msppPrj.setstatusmessage("Reading Appt: " & CStr(milcnt))
                                msppPrj.sortsymbols(milcnt)
                                milcnt += 1
                                ' The display is refreshed after the 5th, 10th, 15th and so on of
                                ' these rows, counted across all recurring items.
                                If rfcnt Mod 5 = 0 Then
                                    msppPrj.refresh()
                                End If
                                rfcnt += 1
                            End If
                        Next
                    End If
                End If
            Next
        End If
        ' Final layout for both import paths. Rows are sorted through sorttasksbycolumn, and
        ' appointment runs show times but hide years in the smart columns. The schedule is kept
        ' open on page 1 and the reference is released.
        msppPrj.refresh()
        msppPrj.sorttasksbycolumn(1, 2, 3, 0, 0, 0, 0)
        If appointments Then
            msppPrj.setmiscproperty("hidetimeinsmartcols", 0)
            msppPrj.setmiscproperty("hideyearsinsmartcols", 1)
        End If
        msppPrj.keepscheduleopen()
        msppPrj.setcurrentpage(1)
        msppPrj.refresh()
        msppPrj = Nothing
        Exit Sub
exporttasks:
        ' templateloaded is 1, so a type mismatch in this flow is reported with its own number and
        ' description.
        templateloaded = 1
        ' The export opens Outlook and asks for the target folder. It then attaches to the
        ' schedule document named by docpath through GetObject.
        appPrj = CreateObject("Outlook.application", "")
        nms = appPrj.GetNamespace("MAPI")
        Folder = nms.PickFolder()
        msppPrj = GetObject(docpath)
        msppPrj.use20columns()
        msppPrj.refresh()
        msppPrj.setstatusmessage("Initializing...")
        numlines = msppPrj.getnumberoflines
        ' Plain mode: each line with at least one symbol becomes a task named from column namecol,
        ' with the line's start and end dates. Lines without symbols create no task, but they
        ' still appear in the status count.
        If Not outlinenames Then
            For c = 1 To numlines
                numsym = msppPrj.getnumberofsymbolsinlinestring(c)
                If numsym <> 0 Then
                    tsdate = msppPrj.gettaskstartdate(c)
                    tedate = msppPrj.gettaskenddate(c)
                    pcnt = msppPrj.getpercentcomplete(c)
                    ' A percent outside 0 to 100 is stored as 0.
                    If pcnt < 0 Or pcnt > 100 Then
                        pcnt = 0
                    End If
                    ' CreateItem(3) makes a task item, which is saved into the default tasks
                    ' folder. It is moved only when the chosen folder's name differs from that
                    ' folder's name.
                    newtask = appPrj.CreateItem(3)
                    newtask.subject = msppPrj.getcelltext(c, namecol)
                    newtask.percentcomplete = pcnt
                    newtask.startdate = tsdate
                    newtask.duedate = tedate
                    newtask.save()
                    tskfold = nms.GetDefaultFolder(13)
                    If Folder.Name <> tskfold.name Then
                        newtask.move(Folder)
                    End If
                End If
                msppPrj.setstatusmessage("Reading Task: " & CStr(c))
            Next
        ElseIf outlinenames Then
            ' Outline mode: lvls holds the latest name seen at each outline level, for levels 0 to
            ' 19. Each task name joins levels 1 to lvl - 1 with " : " ahead of the row's own name.
            ' So a level-3 row "Test" under "Build" and "Design" becomes "Build : Design : Test".
            ' Rows here are exported whether or not they have symbols.
            ReDim lvls(19)
            For c = 1 To numlines
                tname = ""
                lvl = msppPrj.getoutlinelevelstring(c)
                lvls(lvl) = msppPrj.getcelltext(c, namecol)
                cname = msppPrj.getcelltext(c, namecol)
                For lvlcnt = 1 To lvl - 1
                    tname = tname & lvls(lvlcnt) & " : "
                Next
                tname &= cname
                ' Dates are read as text here, so an empty string marks a missing date. The text
                ' is converted when it is assigned to the task's date properties.
                sdate = msppPrj.gettaskstartdate(c)
                edate = msppPrj.gettaskenddate(c)
                ' A row with neither date is skipped. A row with only one date uses it as both the
                ' start and the end.
                If sdate = "" Then
                    If edate = "" Then
                        GoTo skiptsk
                    End If
                    sdate = edate
                End If
                If edate = "" Then edate = sdate
                pcnt = msppPrj.getpercentcomplete(c)
                If pcnt < 0 Or pcnt > 100 Then
                    pcnt = 0
                End If
                newtask = appPrj.CreateItem(3)
                newtask.subject = tname
                newtask.percentcomplete = pcnt
                newtask.startdate = sdate
                newtask.duedate = edate
                newtask.save()
                tskfold = nms.GetDefaultFolder(13)
                If Folder.Name <> tskfold.name Then
                    newtask.move(Folder)
                End If
skiptsk:
                msppPrj.setstatusmessage("Reading Task: " & CStr(c))
            Next
        End If
        msppPrj.refresh()
        msppPrj.keepscheduleopen()
        MsgBox("Export Complete!", MsgBoxStyle.MsgBoxSetForeground, "OlExport")
        msppPrj = Nothing
        appPrj = Nothing
        Exit Sub
badstart:
        ' Error 91 is the null-reference error. It is raised, for example, when the folder picker
        ' is closed and Folder is Nothing, and it ends the run with no message.
        If Err.Number = 91 Then
            GoTo quietend
        End If
        ' Error 429 is the runtime error for failing to create an ActiveX object, so it is
        ' reported as Outlook missing. A type mismatch (13) is reported as a missing template only
        ' while templateloaded is 0.
        If Err.Number = 287 Then
            errmsg = "Milestones was unable to gain access to Outlook." & vbCrLf & "You must allow access when prompted by Outlook in order to import tasks."
        ElseIf Err.Number = 429 Then
            errmsg = "Milestones was unable to complete the import process." & vbCrLf & "Make sure that Microsoft Outlook v.2002 or later is installed on this machine."
        ElseIf Err.Number = 13 Then
            If templateloaded = 0 Then
                errmsg = "Milestones was unable to load the required template." & vbCrLf & "Make sure that the default folder for Standard Templates contains 'olimport.mtp'" & vbCrLf & vbCrLf & "The settings for default folders can be found in Tools|Options|Folders," & vbCrLf & "and olimport.mtp is in the ...\MIVARA\Milestones Professional 2006\StandardTemplates folder."
            Else
                errmsg = "Error # " & Str(Err.Number) & " was generated by " & Err.Source & vbCrLf & Err.Description
            End If
        Else
            ' Any other number, and a type mismatch after the template has loaded, is shown with
            ' its number, source and description.
            errmsg = "Error # " & Str(Err.Number) & " was generated by " & Err.Source & vbCrLf & Err.Description
        End If
        ' Every handled error ends the run after its message; nothing is retried.
        MsgBox(errmsg, MsgBoxStyle.MsgBoxSetForeground, "Error")
        Exit Sub
' Ends the run without a message.
quietend:
    End Sub
End Module
