Imports Exact.Core
Imports Exact.Data

''' <summary>
''' Generates definitions without a user, for the scheduled jobs: one definition by its HID, the
''' definitions of a group by the group's HID, or every definition. Only definitions set to run in a
''' background job take part; their documents are stored by the generation itself (such a
''' definition must save its document). What goes wrong is written to the process log.
''' </summary>
Public Class GenerateBackground
    Private ReadOnly env As Environment
    Private ReadOnly conn As EDLConnection
    Private ReadOnly processName As String

    Public Sub New(ByRef env As Environment)
        AsposeLoader.EnsureLoaded()
        Me.env = env
        Me.conn = env.Connection
        processName = "RalnoNo.Jobs"
    End Sub

    Public Sub GenerateDefinitionInBackground(HID As Integer)
        Dim id = conn.QueryUnsecure("select ID from RalnoNoDefs where HID = @P1 and RunInBackgroundJob = 1", HID, EDLQueryOptions.SingleValue)
        If id Is Nothing Then
            env.LogProcess(processName, ProcessLogTypes.Error, String.Format(env.Term.String(0, "Definition {0} not found or not set to run in a background job."), HID))
            Return
        End If
        Generate(id)
    End Sub

    Public Sub GenerateDefinitionGroupInBackground(HID As Integer)
        Dim groupID = conn.QueryUnsecure("select ID from RalnoNoGroups where HID = @P1", HID, EDLQueryOptions.SingleValue)
        If groupID Is Nothing Then
            env.LogProcess(processName, ProcessLogTypes.Error, String.Format(env.Term.String(0, "Definition group {0} not found."), HID))
            Return
        End If
        GenerateAll("select d.ID from RalnoNoGroupDefs gd inner join RalnoNoDefs d on d.ID = gd.DefID where gd.GroupID = @P1 and d.RunInBackgroundJob = 1 order by gd.DisplayOrder", groupID)
    End Sub

    Public Sub GenerateDefinitionsInBackground()
        GenerateAll("select ID from RalnoNoDefs where RunInBackgroundJob = 1 and Status = 'R' order by HID", Nothing)
    End Sub

    Private Sub GenerateAll(sql As String, parameter As Object)
        Dim ids = conn.QueryUnsecure(sql, parameter, EDLQueryOptions.FirstColumn)
        If ids Is Nothing Then Return
        For Each id In CType(ids, Object())
            Generate(id)
        Next
    End Sub

    ''' <summary>Generates one definition; its errors and notes go to the process log, its count of documents too.</summary>
    Private Sub Generate(definitionID As Object)
        Dim definition = DefinitionHelpers.GetDefinition(definitionID, conn, True, True)
        If definition Is Nothing Then Return
        definition.ProcessLogName = processName
        Dim generator As New DocumentGenerator(env, conn)
        Dim results = generator.Generate(definition, New MergeConfiguration With {.DefinitionID = definition.ID})
        For Each message In results.Errors
            env.LogProcess(processName, ProcessLogTypes.Error, definition.HID & " " & definition.Title & ": " & message)
        Next
        For Each message In results.Notifications
            env.LogProcess(processName, ProcessLogTypes.Error_Message, definition.HID & " " & definition.Title & ": " & message)
        Next
        Dim count = If(results.Documents Is Nothing, 0, results.Documents.Count)
        env.LogProcess(processName, ProcessLogTypes.Information, definition.HID & " " & definition.Title & ": " & results.Result.ToString() & ", " & count & " " & env.Term.String(0, "document(s)"))
    End Sub
End Class
