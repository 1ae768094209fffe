Imports Exact.Data
Imports Exact.Core

Namespace ActionHandlers
    ''' <summary>
    ''' Deletes the Request whose Guid arrives in the "ID" parameter. It tries the repository
    ''' business component first and, if that fails, removes the rows directly with SQL.
    ''' </summary>
    <ActionAttribute("Request", 16, "Delete", 16636, "Delete an existing request.", 421125)> _
    Public Class RequestDelete
        Implements IAction

        ''' <summary>
        ''' The connection is read only by the DeleteByQuery fallback; InitAction stores it.
        ''' </summary>
        Private conn As EDLConnection
        Private env As Exact.Core.Environment

        ''' <summary>
        ''' InitAction must run before SingleDocumentAction, because both delete paths read env or
        ''' conn. The merge object is not kept by this action.
        ''' </summary>
        Public Sub InitAction(ByRef conn As Exact.Data.EDLConnection, ByRef env As Exact.Core.Environment, ByRef mergeObject As IMerge) Implements IAction.InitAction
            Me.conn = conn
            Me.env = env
        End Sub

        Public Sub SingleDocumentAction(ByRef Document As RalnoNo.Actions.BinaryDocument, ByRef Params As System.Collections.Generic.List(Of RalnoNo.Actions.ActionParam)) Implements RalnoNo.Actions.IAction.SingleDocumentAction
            Dim req As New Exact.Repository.BusinessComponent(env, "Request")
            Try
                ' SingleOrDefault throws if the list holds more than one "ID" parameter, so the ID
                ' must appear exactly once. Any exception from the component delete sends control
                ' to the SQL fallback, and the original exception is discarded.
                req.Delete(Params.SingleOrDefault(Function(x) x.Name = "ID").Value)
            Catch ex As Exception
                DeleteByQuery(Params.SingleOrDefault(Function(x) x.Name = "ID").Value)
            End Try
        End Sub

        Private Sub DeleteByQuery(ID As Object)
            ' Commit is reached only after both statements complete. Any failure rolls back and
            ' rethrows the original exception through the bare Throw, keeping its stack trace.
            Dim trans = conn.CreateTransaction(IsolationLevel.ReadUncommitted)
            Try
                ' RequestTasks rows that point at the request are deleted before the Absences row
                ' that carries the same ID.
                conn.ExecUnsecure("delete from RequestTasks where RequestID = @P1", ID)
                conn.ExecUnsecure("delete from Absences where ID = @P1", ID)
                trans.Commit()
            Catch
                trans.Rollback()
                Throw
            End Try
        End Sub

        Private mPossibleActionParams As List(Of PossibleActionParam) = Nothing
        ''' <summary>
        ''' Builds the single mandatory Guid parameter "ID" that SingleDocumentAction looks up. The
        ''' PossibleActionParams getter calls it lazily.
        ''' </summary>
        Private Sub InitPossibeActionParams()
            mPossibleActionParams = New List(Of PossibleActionParam)

            'Name, Datatype, Mandatory, Caption, CaptionTermID
            mPossibleActionParams.Add(New PossibleActionParam With {.Name = "ID", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = True, .Caption = "Request", .CaptionTermID = 16})
        End Sub
        Public Sub MultipleDocumentsAction(ByRef Document As System.Collections.Generic.List(Of RalnoNo.Actions.BinaryDocument), ByRef Params As System.Collections.Generic.List(Of RalnoNo.Actions.ActionParam)) Implements RalnoNo.Actions.IAction.MultipleDocumentsAction
            ' No implementation, no multiple document action
        End Sub

        Public ReadOnly Property PossibleActionParams As List(Of PossibleActionParam) Implements IAction.PossibleActionParams
            Get
                If mPossibleActionParams Is Nothing Then
                    InitPossibeActionParams()
                End If
                Return mPossibleActionParams
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Opens an existing Request with an edit lock and copies every supplied parameter onto its
    ''' properties. It then saves the record and attaches any uploaded files afterwards.
    ''' </summary>
    <ActionAttribute("Request", 16, "Edit", 25319, "Edit an existing request.", 421126)> _
    Public Class RequestEdit
        Implements IAction

        Private conn As EDLConnection
        Private env As Exact.Core.Environment

        Public Sub InitAction(ByRef conn As Exact.Data.EDLConnection, ByRef env As Exact.Core.Environment, ByRef mergeObject As IMerge) Implements IAction.InitAction
            Me.conn = conn
            Me.env = env
        End Sub

        Public Sub SingleDocumentAction(ByRef Document As RalnoNo.Actions.BinaryDocument, ByRef Params As System.Collections.Generic.List(Of RalnoNo.Actions.ActionParam)) Implements RalnoNo.Actions.IAction.SingleDocumentAction
            ' Holds the list passed in the "Attachments" parameter. It stays Nothing when no
            ' attachments are given, and then no attachment step runs.
            Dim addDocument As List(Of BinaryDocument) = Nothing
            Dim Request As New Exact.Repository.BusinessComponent(env, "Request")


            Request.Edit(Params.SingleOrDefault(Function(x) x.Name = "ID").Value,
                Exact.Repository.ERLockMode.EditLock,
                Exact.Repository.EREditOptions.EditOnly)


            For Each p In Params
                ' "ID" only selects the record and "Type" is left untouched when editing.
                ' Parameters whose value is Nothing are skipped, so they never clear an existing
                ' property.
                If p.Name <> "Type" AndAlso p.Name <> "ID" AndAlso Not p.Value Is Nothing Then
                    If (p.Name = "RequestComments" OrElse p.Name = "WorkflowComments") Then
                        ' Comment fields append rather than overwrite. For example, stored
                        ' "Approved" plus incoming "Checked" becomes "Approved", two newlines,
                        ' then "Checked". An empty field simply takes the new text.
                        If String.IsNullOrEmpty(Request.Prop(p.Name).Value) Then
                            Request.Prop(p.Name).Value = p.Value
                        Else
                            Request.Prop(p.Name).Value &= vbNewLine & vbNewLine & p.Value
                        End If

                    ElseIf p.Name = "Attachments" Then
                        ' Attachments are not a Request property, so the value is kept aside. If
                        ' "Attachments" appears twice, the last list wins.
                        addDocument = p.Value
                    Else
                        ' DateTime properties receive the value after it passes through
                        ' SharedFunctions.FormatToSQLDate. Every other type is assigned as-is.
                        If Request.Prop(p.Name).BasicType = Exact.Repository.ERBasicType.DateTime Then
                            Request.Prop(p.Name).Value = SharedFunctions.FormatToSQLDate(p.Value)
                        Else
                            Request.Prop(p.Name).Value = p.Value
                        End If
                    End If
                End If
            Next

            ' Saves all property changes at once. Files are attached only after this call
            ' succeeds, so a failed update adds no attachments.
            Request.Update()

            If Not addDocument Is Nothing AndAlso addDocument.Count > 0 Then
                Dim Doc As New Exact.Documents.Common.DocFunctionsInc(env)
                For Each f In addDocument
                    ' Each file is attached under the request's ID property, using its own file
                    ' name and byte data.
                    Doc.InsertDocumentAttachment(Request.Prop("ID").Value, 1, f.FileName, f.Data)
                Next
            End If
            Request = Nothing
        End Sub

        Private mPossibleActionParams As List(Of PossibleActionParam) = Nothing
        Public Sub MultipleDocumentsAction(ByRef Document As System.Collections.Generic.List(Of RalnoNo.Actions.BinaryDocument), ByRef Params As System.Collections.Generic.List(Of RalnoNo.Actions.ActionParam)) Implements RalnoNo.Actions.IAction.MultipleDocumentsAction
            ' No implementation, no multiple document action
        End Sub

        Public ReadOnly Property PossibleActionParams As List(Of PossibleActionParam) Implements IAction.PossibleActionParams
            Get
                If mPossibleActionParams Is Nothing Then
                    ' Edit and Create share one parameter builder. Edit passes (False, True) and
                    ' Create passes (True, False).
                    mPossibleActionParams = SharedFunctions.GetPossibleActionParamsRequest(False, True)
                End If
                Return mPossibleActionParams
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Creates a new Request of the given "Type" and fills its properties from the parameters in
    ''' the same way as RequestEdit. It then saves the record and attaches files.
    ''' </summary>
    <ActionAttribute("Request", 16, "Create", 20180, "Create a new request.", 421127)> _
    Public Class RequestCreate
        Implements IAction

        Private conn As EDLConnection
        Private env As Exact.Core.Environment

        Public Sub InitAction(ByRef conn As Exact.Data.EDLConnection, ByRef env As Exact.Core.Environment, ByRef mergeObject As IMerge) Implements IAction.InitAction
            Me.conn = conn
            Me.env = env
        End Sub

        Public Sub SingleDocumentAction(ByRef Document As RalnoNo.Actions.BinaryDocument, ByRef Params As System.Collections.Generic.List(Of RalnoNo.Actions.ActionParam)) Implements RalnoNo.Actions.IAction.SingleDocumentAction
            Dim addDocument As List(Of BinaryDocument) = Nothing
            Dim Request As New Exact.Repository.BusinessComponent(env, "Request")

            ' The new record is started with its Type. The loop below therefore skips "Type", and
            ' a missing Type parameter fails here on the Nothing result.
            Request.AddNew("Type", Params.SingleOrDefault(Function(x) x.Name = "Type").Value)
            For Each p In Params
                If p.Name <> "Type" AndAlso p.Name <> "ID" AndAlso Not p.Value Is Nothing Then
                    If (p.Name = "RequestComments" OrElse p.Name = "WorkflowComments") Then
                        If String.IsNullOrEmpty(Request.Prop(p.Name).Value) Then
                            Request.Prop(p.Name).Value = p.Value
                        Else
                            Request.Prop(p.Name).Value &= vbNewLine & vbNewLine & p.Value
                        End If

                    ElseIf p.Name = "ProcessFlowTemplate" Then
                        Request.Prop(p.Name).Value = p.Value
                        Request.Prop("Stage").Value = 1
                        Request.Prop("EntryGuid").Value = Guid.NewGuid()

                    ElseIf p.Name = "Attachments" Then
                        addDocument = p.Value

                    Else
                        If Request.Prop(p.Name).BasicType = Exact.Repository.ERBasicType.DateTime Then
                            Request.Prop(p.Name).Value = SharedFunctions.FormatToSQLDate(p.Value)
                        Else
                            Request.Prop(p.Name).Value = p.Value
                        End If
                    End If
                End If
            Next

            ' The record is saved before attachments are added, so the ID read below belongs to
            ' the stored request.
            Request.Update()

            If Not addDocument Is Nothing AndAlso addDocument.Count > 0 Then
                Dim Doc As New Exact.Documents.Common.DocFunctionsInc(env)
                For Each f In addDocument
                    ' Every file in the Attachments list becomes an attachment of the newly saved
                    ' request.
                    Doc.InsertDocumentAttachment(Request.Prop("ID").Value, 1, f.FileName, f.Data)
                Next
            End If
            Request = Nothing
        End Sub

        Private mPossibleActionParams As List(Of PossibleActionParam) = Nothing
        Public Sub MultipleDocumentsAction(ByRef Document As System.Collections.Generic.List(Of RalnoNo.Actions.BinaryDocument), ByRef Params As System.Collections.Generic.List(Of RalnoNo.Actions.ActionParam)) Implements RalnoNo.Actions.IAction.MultipleDocumentsAction
            ' No implementation, no multiple document action
        End Sub

        Public ReadOnly Property PossibleActionParams As List(Of PossibleActionParam) Implements IAction.PossibleActionParams
            Get
                If mPossibleActionParams Is Nothing Then
                    ' The list is built on first access and reused for the life of this action
                    ' instance.
                    mPossibleActionParams = SharedFunctions.GetPossibleActionParamsRequest(True, False)
                End If
                Return mPossibleActionParams
            End Get
        End Property
    End Class
End Namespace
