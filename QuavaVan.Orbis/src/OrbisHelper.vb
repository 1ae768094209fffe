' Wraps a late-bound session to a task server, so folder trees, task parameters and task runs can
' be read and started through typed model objects. Every public method except Dispose calls
' OpenConnection first and then works through the untyped _Session object. GetTasks and
' TestConnection release the session through CloseConnection when they finish, and Dispose
' releases it once. GetTasks builds the folder model recursively through GetFolders, which turns
' each server folder into one model folder holding its tasks and its nested child folders.
Imports QuavaVan.Orbis.Models

Partial Public Class OrbisHelper
    Implements IDisposable

    Public Enum AuthenticationModes
        TaskCenter = 1
        Windows = 2
    End Enum

    Public Enum CallTypes
        Queue = 0
        Synch = 1
        Asynch = 2
        ''' <summary>
        ''' Other shares the value 0 with Queue, so CallTask runs a call made with Other as a queued
        ''' task.
        ''' </summary>
        Other = Queue
    End Enum

    Private _server As String
    Private _username As String
    Private _password As String

    Private _authentication As AuthenticationModes

    ''' <summary>
    ''' These are bit masks tested against a variable's VarFlags; a variable can carry both bits at
    ''' once.
    ''' </summary>
    Private Const TpfIn = 1
    Private Const TpfOut = 2

    ''' <summary>
    ''' Declared without a type, so it is an Object and every member used on it is resolved at run
    ''' time.
    ''' </summary>
    Private _Session = Nothing

    Public Sub New(ByRef connectionInfo As OrbisConnectionInfo)
        Me.New(connectionInfo.Server, connectionInfo.Username, connectionInfo.Password)
    End Sub

    Public Sub New(server As String, username As String, password As String)
        _server = server
        ' Both constructors always choose TaskCenter authentication.
        _authentication = AuthenticationModes.TaskCenter
        _username = username
        _password = password
    End Sub

    Private Sub CloseConnection()
        If _Session IsNot Nothing Then
            Try
                ' Dropping the reference and forcing a collection lets the runtime release the
                ' session object.
                _Session = Nothing
                GC.Collect()
            Catch ex As Exception
                'Ignore errors while closing the connection
            End Try
        End If
    End Sub

    Public Sub TestConnection()
        Try
            OpenConnection()

            CloseConnection()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns one top-level model folder for each root folder except those named "System", each
    ''' with its own subtree nested inside it.
    ''' </summary>
    Public Function GetTasks() As List(Of Orbis.Models.Folder)
        OpenConnection()

        'the return variable
        Dim result As New List(Of Models.Folder)

        'Recursively add the root and the subfolders
        Dim FoldersCount = _Session.Folders.Count
        For j = 0 To FoldersCount - 1
            Dim root = _Session.Folders.Item(j)

            'Don't get system folders
            If root.Name = "System" Then Continue For

            Dim folders = GetFolders(root)
            If folders IsNot Nothing AndAlso folders.Count > 0 Then
                result.AddRange(folders)
            End If
        Next

        CloseConnection()

        Return result
    End Function

    ''' <summary>
    ''' Always returns a list with exactly one folder, so the caller's AddRange attaches just that
    ''' folder. Tasks and ChildFolders are assigned only when the server folder has contents or
    ''' children; otherwise they keep the model's defaults.
    ''' </summary>
    Private Function GetFolders(ByRef root) As List(Of Models.Folder)
        'the result of this recursive function
        Dim result As New List(Of Models.Folder)

        Dim folder As New Models.Folder() With {
            .Name = root.Name
        }

        'add the tasks
        If root.Contents IsNot Nothing AndAlso root.Contents.Count > 0 Then
            folder.Tasks = New List(Of Models.Task)
            For i = 0 To root.Contents.Count - 1
                Dim task = root.Contents.Item(i)

                Dim item As New Models.Task With {
                    .ID = task.TaskID,
                    .Name = task.Name,
                    .Disabled = task.Disabled,
                    .ParametersRead = False
                }

                folder.Tasks.Add(item)
            Next
        End If

        'recursively add subfolder tasks
        If root.ChildFolders IsNot Nothing AndAlso root.ChildFolders.Count > 0 Then
            Dim ChildFoldersCount = root.ChildFolders.Count

            If folder.ChildFolders Is Nothing Then folder.ChildFolders = New List(Of Models.Folder)

            For i = 0 To ChildFoldersCount - 1
                ' Each recursive call yields a single folder with its whole subtree already built,
                ' so the tree's nesting is preserved.
                Dim subfolders = GetFolders(root.ChildFolders.Item(i))
                If subfolders IsNot Nothing AndAlso subfolders.Count > 0 Then
                    folder.ChildFolders.AddRange(subfolders)
                End If
            Next
        End If

        result.Add(folder)

        Return result
    End Function

    Public Function GetTaskParameters(TaskID As Integer) As List(Of Models.TaskParameter)
        ' Stays Nothing when the task has no variables, so callers must handle a null result as
        ' well as a list.
        Dim result As List(Of Models.TaskParameter) = Nothing
        Try
            OpenConnection()

            Dim ThisTask = _Session.OpenTaskItem(TaskID)

            'Exctract the task parameters
            If ThisTask.Variables IsNot Nothing AndAlso ThisTask.Variables.Count > 0 Then
                result = New List(Of Models.TaskParameter)

                Dim Count = ThisTask.Variables.Count()
                For i = 0 To Count - 1
                    Dim ThisParam As New Models.TaskParameter()
                    Dim ThisVar = ThisTask.Variables.Item(i)

                    ThisParam.Name = ThisVar.Name
                    ThisParam.Value = ThisVar.Value

                    ' For example, VarFlags 3 sets both bits: this test marks the parameter Input,
                    ' and the next one upgrades it to InputOutput. VarFlags 2 gives Output, and
                    ' VarFlags 0 assigns no direction at all.
                    If (ThisVar.VarFlags And TpfIn) = TpfIn Then
                        ThisParam.Direction = Models.TaskParameter.Directions.Input
                    End If

                    If (ThisVar.VarFlags And TpfOut) = TpfOut Then
                        If ThisParam.Direction = Models.TaskParameter.Directions.Input Then
                            ThisParam.Direction = Models.TaskParameter.Directions.InputOutput
                        Else
                            ThisParam.Direction = Models.TaskParameter.Directions.Output
                        End If
                    End If

                    result.Add(ThisParam)
                Next
            End If
        Catch ex As Exception
            Throw
        Finally
            GC.Collect()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Any exception is rethrown to the caller, so True is returned only when setting the
    ''' parameters and starting the task both succeed.
    ''' </summary>
    Public Function CallTask(TaskID As Integer, CallType As CallTypes, ByRef Params As Dictionary(Of String, Object)) As Boolean
        Try
            OpenConnection()

            Dim ThisTask = _Session.OpenTaskItem(TaskID)

            'Set parameters
            If Params IsNot Nothing AndAlso Params.Count > 0 Then
                For Each Param In Params
                    ' Each parameter is looked up by its dictionary key as the variable name, and
                    ' the value is written before the task is started.
                    ThisTask.Variables.Item(Param.Key).ParameterValue = Param.Value
                Next
            End If

            'Call the task
            Select Case CallType
                Case CallTypes.Queue
                    ThisTask.QueueTask()
                Case CallTypes.Synch
                    ThisTask.RunSync()
                Case CallTypes.Asynch
                    ThisTask.RunAsync(TaskID)
            End Select
        Catch ex As Exception
            Throw
        Finally
            GC.Collect()
        End Try

        Return True
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes sure the connection is closed only once, however many times Dispose is
        ' called.
        If Not Me.disposedValue Then
            Me.disposedValue = True

            CloseConnection()
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
