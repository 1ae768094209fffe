' Stand-in for the task server (BPA Platform, "Orbis") that QuavaVan.Orbis signs in to through
' CreateObject("Orbis.Session"). Each server is a task store file, App_Data/orbis/<server>.xml:
'   <TaskServer>
'     <User Name="..." Password="..." />
'     <Folder Name="..."> <Task ID="1" Name="..." Disabled="false"> <Variable Name="..." Value="..." Flags="1" /> </Task> <Folder .../> </Folder>
'   </TaskServer>
' Flags: 1 input, 2 output. A task that is queued or run is written back into the file as a
' <Run Task="1" Type="Queue|Sync|Async" At="..."> element with the variable values it was given.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

''' <summary>A session on one task server: its folders and its tasks.</summary>
<ProgId("Orbis.Session")>
Public Class Session
    Private Shared ReadOnly StoreLock As New Object
    Private store As XDocument
    Private file As String

    ''' <summary>Opens the task store of the server; TaskCenter sign-in (1) needs a user of the store with that password.</summary>
    Public Sub Connect(server As String, authentication As Integer, username As String, password As String)
        file = Path.Combine(Exact.Data.HostDatabase.WebRoot, "App_Data", "orbis", If(server, "").Trim() & ".xml")
        If String.IsNullOrWhiteSpace(server) OrElse Not IO.File.Exists(file) Then Throw New InvalidOperationException("Task server " & server & " not found.")
        SyncLock StoreLock
            store = XDocument.Load(file)
        End SyncLock
        If authentication = 1 AndAlso Not store.Root.Elements("User").Any(Function(u) CStr(u.@Name) = username AndAlso CStr(u.@Password) = password) Then
            Throw New UnauthorizedAccessException("Login failed for user " & username & ".")
        End If
    End Sub

    Public ReadOnly Property Folders As Items
        Get
            Return New Items(store.Root.Elements("Folder").Select(Function(f) CObj(New Folder(Me, f))))
        End Get
    End Property

    Public Function OpenTaskItem(taskID As Integer) As TaskItem
        Dim t = store.Root.Descendants("Task").FirstOrDefault(Function(x) CInt(x.@ID) = taskID)
        If t Is Nothing Then Throw New ArgumentException("Task " & taskID & " not found.")
        Return New TaskItem(Me, t)
    End Function

    ''' <summary>Keeps a run of a task, with the variable values it was given, in the store file.</summary>
    Friend Sub Record(task As TaskItem, type As String)
        Dim run As New XElement("Run", New XAttribute("Task", task.TaskID), New XAttribute("Type", type), New XAttribute("At", DateTime.Now.ToString("s")))
        For Each v As Variable In task.Variables
            run.Add(New XElement("Variable", New XAttribute("Name", v.Name), New XAttribute("Value", If(If(v.ParameterValue, v.Value), ""))))
        Next
        SyncLock StoreLock
            Dim current = XDocument.Load(file)
            current.Root.Add(run)
            current.Save(file)
        End SyncLock
    End Sub
End Class

''' <summary>A numbered list whose items are found by position or by name.</summary>
Public Class Items
    Implements IEnumerable

    Private ReadOnly list As List(Of Object)

    Friend Sub New(values As IEnumerable(Of Object))
        list = values.ToList()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Object) As Object
        Get
            If TypeOf index Is String Then Return list.First(Function(x) String.Equals(CallByName(x, "Name", CallType.Get), index, StringComparison.OrdinalIgnoreCase))
            Return list(CInt(index))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function
End Class

Public Class Folder
    Private ReadOnly session As Session
    Private ReadOnly element As XElement

    Friend Sub New(session As Session, element As XElement)
        Me.session = session
        Me.element = element
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return element.@Name
        End Get
    End Property

    Public ReadOnly Property Contents As Items
        Get
            Return New Items(element.Elements("Task").Select(Function(t) CObj(New TaskItem(session, t))))
        End Get
    End Property

    Public ReadOnly Property ChildFolders As Items
        Get
            Return New Items(element.Elements("Folder").Select(Function(f) CObj(New Folder(session, f))))
        End Get
    End Property
End Class

Public Class TaskItem
    Private ReadOnly session As Session
    Private ReadOnly element As XElement
    Private mVariables As Items

    Friend Sub New(session As Session, element As XElement)
        Me.session = session
        Me.element = element
    End Sub

    Public ReadOnly Property TaskID As Integer
        Get
            Return CInt(element.@ID)
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return element.@Name
        End Get
    End Property

    Public ReadOnly Property Disabled As Boolean
        Get
            Return element.@Disabled = "true"
        End Get
    End Property

    ''' <summary>The task's variables; values given to them are kept for the run.</summary>
    Public ReadOnly Property Variables As Items
        Get
            If mVariables Is Nothing Then mVariables = New Items(element.Elements("Variable").Select(Function(v) CObj(New Variable With {.Name = v.@Name, .Value = v.@Value, .VarFlags = CInt(If(v.@Flags, "0"))})))
            Return mVariables
        End Get
    End Property

    Public Sub QueueTask()
        session.Record(Me, "Queue")
    End Sub

    Public Sub RunSync()
        session.Record(Me, "Sync")
    End Sub

    Public Sub RunAsync(taskID As Integer)
        session.Record(Me, "Async")
    End Sub
End Class

Public Class Variable
    Public Property Name As String
    Public Property Value As Object
    Public Property VarFlags As Integer
    Public Property ParameterValue As Object
End Class
