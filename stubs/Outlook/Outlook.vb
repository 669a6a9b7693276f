' Stand-in for Microsoft Outlook's automation interface (Microsoft.Office.Interop.Outlook), which no
' registry serves and which cannot run here. It holds only the members that OLIMPORT calls. Folders
' and their items live in one XML store file named by the environment variable OUTLOOK_STORE:
' <store current="FOLDER"><folder name="Tasks"><task Subject="..." DueDate="2026-03-02"/>...
' Item attributes are named as the members below; a date left out is Outlook's "none", 1/1/4501.

Friend Module Store
    Friend ReadOnly None As Date = #1/1/4501#

    ' Sets each writable member that an attribute of the element names.
    Friend Sub Fill(target As Object, element As XElement)
        For Each a In element.Attributes()
            Dim p = target.GetType().GetProperty(a.Name.LocalName)
            If p IsNot Nothing AndAlso p.CanWrite Then
                p.SetValue(target, Convert.ChangeType(a.Value, p.PropertyType, CultureInfo.InvariantCulture))
            End If
        Next
    End Sub
End Module

<ProgId("Outlook.Application")>
Public Class Application
    Friend ReadOnly Document As XDocument = XDocument.Load(Environment.GetEnvironmentVariable("OUTLOOK_STORE"))

    Public Function GetNamespace(Type As String) As [NameSpace]
        Return New [NameSpace](Me)
    End Function

    ' Nothing when the store names no current folder, as when Outlook shows no window.
    Public Function ActiveExplorer() As Explorer
        Dim name = Document.Root.@current
        Return If(name Is Nothing, Nothing, New Explorer(FindFolder(name)))
    End Function

    ' Item type 3, a task, is the only one made.
    Public Function CreateItem(ItemType As Integer) As Object
        Return New TaskItem(Me, New XElement("task"))
    End Function

    Friend Function FindFolder(name As String) As Folder
        Dim element = Document.Root.Elements("folder").FirstOrDefault(Function(f) f.@name = name)
        Return If(element Is Nothing, Nothing, New Folder(Me, element))
    End Function

    Friend Sub Write()
        Document.Save(Environment.GetEnvironmentVariable("OUTLOOK_STORE"))
    End Sub
End Class

Public Class [NameSpace]
    Private ReadOnly App As Application

    Friend Sub New(app As Application)
        Me.App = app
    End Sub

    ' Lists the folders and reads a name on standard input. An empty line, an unknown name or the
    ' end of input is a cancelled pick.
    Public Function PickFolder() As Folder
        For Each f In App.Document.Root.Elements("folder")
            Console.Error.WriteLine(f.@name)
        Next
        Console.Error.Write("Pick a folder: ")
        Dim name = Console.In.ReadLine()
        Return If(String.IsNullOrEmpty(name), Nothing, App.FindFolder(name))
    End Function

    ' 13 is the Tasks folder, 9 the Calendar.
    Public Function GetDefaultFolder(FolderType As Integer) As Folder
        Return App.FindFolder(If(FolderType = 13, "Tasks", "Calendar"))
    End Function
End Class

Public Class Explorer
    Public ReadOnly Property CurrentFolder As Folder

    Friend Sub New(folder As Folder)
        CurrentFolder = folder
    End Sub
End Class

Public Class Folder
    Private ReadOnly App As Application
    Friend ReadOnly Element As XElement

    Friend Sub New(app As Application, element As XElement)
        Me.App = app
        Me.Element = element
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Element.@name
        End Get
    End Property

    Public ReadOnly Property Items As Items
        Get
            Return New Items(App, Element)
        End Get
    End Property
End Class

' A list numbered from 1, as Outlook's collections are.
Public MustInherit Class OneBasedList(Of T)
    Implements IEnumerable
    Protected List As List(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Integer) As T
        Get
            Return List(Index - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.GetEnumerator()
    End Function
End Class

Public Class Items
    Inherits OneBasedList(Of Object)

    Friend Sub New(app As Application, folder As XElement)
        List = folder.Elements().Select(Function(e) If(e.Name = "task", CObj(New TaskItem(app, e)), New AppointmentItem(e))).ToList()
    End Sub
End Class

Public Class TaskItem
    Private ReadOnly App As Application
    Private ReadOnly Element As XElement
    Public ReadOnly Property [Class] As Integer = 48
    Public Property Subject As String = ""
    Public Property Body As String = ""
    Public Property Categories As String = ""
    Public Property Owner As String = ""
    Public Property Importance As Integer = 1
    Public Property Status As Integer
    Public Property PercentComplete As Integer
    Public Property StartDate As Date = None
    Public Property DueDate As Date = None
    Public Property DateCompleted As Date = None
    Public Property TotalWork As Integer
    Public Property ActualWork As Integer
    Public Property BillingInformation As String = ""

    Friend Sub New(app As Application, element As XElement)
        Me.App = app
        Me.Element = element
        Fill(Me, element)
    End Sub

    ' Writes the members into the store file; a new task goes into the Tasks folder.
    Public Sub Save()
        For Each p In Me.GetType().GetProperties().Where(Function(x) x.CanWrite)
            Element.SetAttributeValue(p.Name, p.GetValue(Me))
        Next
        If Element.Parent Is Nothing Then App.FindFolder("Tasks").Element.Add(Element)
        App.Write()
    End Sub

    Public Sub Move(DestFolder As Folder)
        Element.Remove()
        DestFolder.Element.Add(Element)
        App.Write()
    End Sub
End Class

Public Class AppointmentItem
    Private ReadOnly Element As XElement
    Public ReadOnly Property [Class] As Integer = 26
    Public Property Subject As String = ""
    Public Property Body As String = ""
    Public Property Location As String = ""
    Public Property Start As Date = None
    Public Property [End] As Date = None
    Public Property AllDayEvent As Boolean

    Friend Sub New(element As XElement)
        Me.Element = element
        Fill(Me, element)
    End Sub

    ' Minutes from Start to End.
    Public ReadOnly Property Duration As Integer
        Get
            Return CInt(([End] - Start).TotalMinutes)
        End Get
    End Property

    Public ReadOnly Property IsRecurring As Boolean
        Get
            Return Element.Element("recurrence") IsNot Nothing
        End Get
    End Property

    Public Function GetRecurrencePattern() As RecurrencePattern
        Return New RecurrencePattern(Element.Element("recurrence"))
    End Function
End Class

Public Class RecurrencePattern
    Public Property RecurrenceType As Integer
    Public Property PatternStartDate As Date
    Public Property PatternEndDate As Date = None
    Public Property Interval As Integer
    Public Property DayOfWeekMask As Integer
    Public Property DayOfMonth As Integer
    Public Property MonthOfYear As Integer
    Public Property Instance As Integer
    Public ReadOnly Property Exceptions As Exceptions

    Friend Sub New(element As XElement)
        Fill(Me, element)
        Exceptions = New Exceptions(element.Elements("exception").Select(Function(e) New Exception(e)).ToList())
    End Sub
End Class

Public Class Exceptions
    Inherits OneBasedList(Of Exception)

    Friend Sub New(list As List(Of Exception))
        Me.List = list
    End Sub
End Class

Public Class Exception
    Public Property Deleted As Boolean
    Public Property OriginalDate As Date

    Friend Sub New(element As XElement)
        Fill(Me, element)
    End Sub
End Class
