' Stand-in for SAP Business One's UI API (SAPbouiCOM) and for the client around it: only the members
' the add-on calls. Commands typed on standard input (open, click, event, quit; see README.md) are
' carried out on the UI thread once the add-on's message loop pumps.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace SAPbouiCOM

Public Enum BoEventTypes
    et_CLICK = 6
    et_FORM_LOAD = 16
End Enum

Public Enum BoFormItemTypes
    it_BUTTON = 4
End Enum

Public Enum BoMessageTime
    bmt_Medium = 1
    bmt_Long = 2
End Enum

Public Enum BoStatusBarMessageType
    smt_Warning = 1
    smt_Error = 2
End Enum

Public Enum BoAppEventTypes
    aet_ShutDown = 1
    aet_CompanyChanged = 2
    aet_LanguageChanged = 3
    aet_ServerTerminition = 4
End Enum

Public Class SboGuiApi
    Public Sub Connect(connectionString As String)
        ' Only rejects an empty string; the UI API also fails on a connection string it cannot
        ' use.
        If String.IsNullOrEmpty(connectionString) Then Throw New ArgumentException("Connection string is empty.")
    End Sub

    Public Function GetApplication() As Application
        Return New Application()
    End Function
End Class

Public Class ItemEvent
    Public FormUID, ItemUID As String
    Public FormType As Integer
    Public EventType As BoEventTypes
    Public BeforeAction, ActionSuccess As Boolean
End Class

Public Class StatusBar
    Public Sub SetText(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
        ' Only prints the text and ignores Seconds and Type, where the client shows the text on
        ' its status bar.
        Console.WriteLine("status: " & Text)
    End Sub
End Class

Public Class Company
    Public Function GetDICompany() As SAPbobsCOM.Company
        Return New SAPbobsCOM.Company()
    End Function
End Class

Public Class Application
    Public Event ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event AppEvent(EventType As BoAppEventTypes)
    Public ReadOnly Forms As New Forms
    Public ReadOnly StatusBar As New StatusBar
    Public ReadOnly Company As New Company
    Private ReadOnly _input As New BlockingCollection(Of String)
    Private WithEvents _timer As New System.Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
    Private _formCount As Integer

    ''' <summary>
    ''' Input is read on a background thread, so that it is neither lost nor keeps the process up.
    ''' Mono's exit can wait forever for that thread's read, so the process ends on exit at once.
    ''' </summary>
    Friend Sub New()
        Console.SetOut(New StreamWriter(Console.OpenStandardOutput(), New UTF8Encoding(False)) With {.AutoFlush = True})
        Dim reader As New Thread(
            Sub()
                Dim line = Console.ReadLine()
                While line IsNot Nothing AndAlso line.Trim() <> "quit"
                    _input.Add(line)
                    line = Console.ReadLine()
                End While
                _input.CompleteAdding()
            End Sub) With {.IsBackground = True}
        reader.Start()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() _exit(Environment.ExitCode)
    End Sub

    <Runtime.InteropServices.DllImport("libc")>
    Private Shared Sub _exit(status As Integer)
    End Sub

    ''' <summary>End of input, or quit, shuts down as closing the client does.</summary>
    Private Sub _timer_Tick(sender As Object, e As EventArgs) Handles _timer.Tick
        Dim line As String = Nothing
        If _input.TryTake(line) Then
            Try
                Run(line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        ElseIf _input.IsCompleted Then
            _timer.Enabled = False
            RaiseEvent AppEvent(BoAppEventTypes.aet_ShutDown)
        End If
    End Sub

    Private Sub Run(words As String())
        If words.Length = 0 Then Return
        Select Case words(0)
            Case "open"
                _formCount += 1
                Dim f As New Form(Forms, "F" & _formCount, CInt(words(1)), words(2), words(3))
                RaiseItemEvent(f, "", BoEventTypes.et_FORM_LOAD)
                Console.WriteLine($"form {f.UniqueID} type {f.Type}")
                For Each itm In f.Items.All
                    Console.WriteLine($"item {itm.UniqueID} top={itm.Top} left={itm.Left} width={itm.Width} height={itm.Height} panes={itm.FromPane}-{itm.ToPane}" &
                                      If(TypeOf itm.Specific Is Button, " caption=" & itm.Specific.Caption, ""))
                Next
            Case "click"
                RaiseItemEvent(Forms.Item(words(1)), words(2), BoEventTypes.et_CLICK)
            Case "event"
                RaiseEvent AppEvent([Enum].Parse(GetType(BoAppEventTypes), words(1)))
            Case Else
                Console.WriteLine("unknown command: " & words(0))
        End Select
    End Sub

    Private Sub RaiseItemEvent(f As Form, itemUID As String, type As BoEventTypes)
        Dim pVal As New ItemEvent With {.FormUID = f.UniqueID, .FormType = f.Type, .ItemUID = itemUID, .EventType = type, .ActionSuccess = True}
        ' Raises only an after-action event and passes BubbleEvent as a literal, so a handler
        ' setting it to False cancels nothing; the client also raises the event with BeforeAction
        ' True and honours BubbleEvent.
        RaiseEvent ItemEvent(f.UniqueID, pVal, True)
    End Sub

    ''' <summary>With two or more buttons, the next input line holds the chosen button's number.</summary>
    Public Function MessageBox(Text As String, Optional DefaultBtn As Integer = 1, Optional Btn1Caption As String = "Ok", Optional Btn2Caption As String = "", Optional Btn3Caption As String = "") As Integer
        Console.WriteLine("message: " & Text)
        Dim captions = {Btn1Caption, Btn2Caption, Btn3Caption}.Where(Function(c) c <> "").ToList()
        If captions.Count < 2 Then Return 1
        For i = 0 To captions.Count - 1
            Console.WriteLine($"button {i + 1}: {captions(i)}")
        Next
        Dim line As String = Nothing
        ' Where the client shows a dialog, this takes the next line from the command queue and
        ' returns its number, or 0 once input has ended.
        Return If(_input.TryTake(line, Timeout.Infinite), CInt(Val(line)), 0)
    End Function

    ''' <summary>The client's window messages do not exist here.</summary>
    Public Sub RemoveWindowsMessage(msg As Integer, flag As Boolean)
    End Sub
End Class

Public Class Forms
    Inherits Dictionary(Of String, Form)
End Class

Public Class DBDataSource
    Private ReadOnly _row As DataRow
    Public ReadOnly TableName As String

    Friend Sub New(table As String, docEntry As String)
        TableName = table
        Dim rows = SAPbobsCOM.Query($"SELECT * FROM ""{table}"" WHERE ""DocEntry"" = @p0", docEntry).Rows
        If rows.Count > 0 Then _row = rows(0)
    End Sub

    Public Function GetValue([alias] As String, row As Integer) As String
        ' Ignores row and reads the document's only loaded record, or gives an empty string when
        ' none was found; the UI API reads the given record.
        Return If(_row Is Nothing, "", _row([alias]).ToString())
    End Function
End Class

Public Class DataSources
    Public ReadOnly DBDataSources As New List(Of DBDataSource)
End Class

Public Class Form
    Private ReadOnly _forms As Forms
    Public ReadOnly UniqueID As String
    Friend ReadOnly Type As Integer
    Public ReadOnly Items As New Items
    Public ReadOnly DataSources As New DataSources

    ''' <summary>Holds the system items that SystemItems.txt lists for the form type.</summary>
    Friend Sub New(forms As Forms, uid As String, type As Integer, table As String, docEntry As String)
        _forms = forms
        UniqueID = uid
        Me.Type = type
        DataSources.DBDataSources.Add(New DBDataSource(table, docEntry))
        For Each line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SystemItems.txt"))
            Dim v = line.Split(" "c)
            If v(0) = type.ToString() Then
                With Items.Add(v(1), Nothing)
                    .Top = v(2) : .Left = v(3) : .Width = v(4) : .Height = v(5) : .FromPane = v(6) : .ToPane = v(7)
                End With
            End If
        Next
        forms.Add(uid, Me)
    End Sub

    Public Sub Close()
        _forms.Remove(UniqueID)
        Console.WriteLine($"form {UniqueID} closed")
    End Sub
End Class

Public Class Items
    Friend ReadOnly All As New List(Of Item)

    Public Function Item(uid As String) As Item
        Dim found = All.Find(Function(i) i.UniqueID = uid)
        If found Is Nothing Then Throw New ArgumentException("No item " & uid)
        Return found
    End Function

    Public Function Add(uid As String, type As BoFormItemTypes) As Item
        If All.Exists(Function(i) i.UniqueID = uid) Then Throw New ArgumentException("Item " & uid & " already exists")
        All.Add(New Item With {.UniqueID = uid, .Specific = If(type = BoFormItemTypes.it_BUTTON, New Button(), Nothing)})
        Return All.Last()
    End Function
End Class

Public Class Item
    Public UniqueID As String
    Public Top, Left, Width, Height, FromPane, ToPane As Integer
    Public Visible As Boolean
    Public Specific As Object
End Class

Public Class Button
    Public Caption As String
End Class
End Namespace
