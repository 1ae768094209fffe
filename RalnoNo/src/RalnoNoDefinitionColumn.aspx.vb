Imports System.Web
Imports System.Web.SessionState

Imports Exact.Data
Imports Exact.Core
Imports Exact.Common
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports Exact.Documents.Common
Imports Exact.Repository
Imports Exact.Security.Document

Imports RalnoNo.General

Partial Class RalnoNoDefinitionColumn
    Inherits Exact.Web.UI.Page.Base

#Region "DataSource Handling"
    Private mDataHelper As DataHelper = Nothing

    ' Initialize a new DataHelper if it has not yet been instantiated
    Private ReadOnly Property DataHelper As DataHelper
        Get
            If mDataHelper Is Nothing Then mDataHelper = New DataHelper(conn, env)
            Return mDataHelper
        End Get
    End Property
#End Region


#Region "Method definitions"

    ' Method to set readonly options
    Private Sub SetReadOnly()
        ' This only ever sets ReadOnly to True, so calling it twice can add restrictions but never
        ' lift them.
        Dim DefSatus As Object

        'Determine if the user has edit access
        If Not Security.HasDefinitionEditRights(env) Then [ReadOnly] = True

        'Check the record status
        If Not bc.Prop("DefID").Value Is Nothing Then
            ' The status is looked up again on the second call, after bc.Apply, so a definition ID
            ' loaded by Apply is checked too.
            DefSatus = DataHelper.SingleValue("RalnoNoDefs", "ID", bc.Prop("DefID").Value, "Status")
            If (DefSatus = "R") OrElse (DefSatus = "A") Then [ReadOnly] = True
        End If
    End Sub

    ' Page init
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True

        ' Default env
        AppUserLicenseType = UserLicenseType.AppDataEntry
        AppSecurityLevel = 10

        ' The dirty check is turned off again at the end of Page_Load.
        RenderDirtyCheck = DirtyCheck.None
        IgnoreCallStack = True
    End Sub

    ' Page load
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Ensure security has page access
        If Not Security.HasPageAccess(env) Then AccessDenied()

        ' Do not allow Select, PrintPreview, Print or Delete actions.
        If bc.Action = BCDataSourceAction.Select _
        OrElse bc.Action = BCDataSourceAction.PrintPreview _
        OrElse bc.Action = BCDataSourceAction.Print _
        OrElse bc.Action = BCDataSourceAction.Delete Then
            AccessDenied()
        End If

        ' Set readonly options
        SetReadOnly()

        ' For view we always Edit
        If Not [ReadOnly] Then
            If bc.Action = BCDataSourceAction.View _
            OrElse bc.Action = BCDataSourceAction.Insert Then
                ' View and Insert are switched to Edit only when the page is writable, so a
                ' read-only page keeps its original action.
                bc.Action = BCDataSourceAction.Edit
            End If
        End If

        'Reset the value for BinaryAction if required
        If IsPostBack AndAlso DataType.Value = "Byte[]" Then
            ' This runs before bc.Apply, so the saved BinaryAction follows the posted BinaryType:
            ' "D" stores "I", and any other choice clears it.
            If BinaryType.Value = "D" Then
                BinaryAction.Value = "I"
                bc.Prop("BinaryAction").Value = "I"
            Else
                BinaryAction.Value = Nothing
                bc.Prop("BinaryAction").Value = Nothing
            End If
        End If

        ' Process screen
        bc.Apply()

        ' Set readonly options
        SetReadOnly()

        ' Init default controls 
        InitControls()

        ' Close window if edit and no errors
        If Not [ReadOnly] _
        AndAlso bc.Action = BCDataSourceAction.Edit _
        AndAlso bc.Errors.Count = 0 Then
            ' This is set only when the page is writable, the action is Edit and Apply reported no
            ' errors.
            DoClose.Value = 1
        End If

        ' Disable dirty check
        RenderDirtyCheck = DirtyCheck.None
    End Sub

    ' Initialization.
    Private Sub InitControls()
        Dim QB As QueryBuilder

        'Set the header caption.
        hdr.Caption = term.ConstructTerm(421026, "Definition Security: Column", , bc.Prop("DefIDTitle").Value)

        'Restrict formatting options
        QB = New QueryBuilder(conn) 'SELECT DatabaseChar, Description, TermID FROM DDTests WHERE TableName = 'RalnoNoDefColumns' AND FieldName = 'FormattingOptions' ORDER BY SeqNr
        QB.Select = "DatabaseChar, Description, TermID"
        QB.From = "DDTests"
        QB.AppendWhere("TableName", "RalnoNoDefColumns")
        QB.AppendWhere("FieldName", "FormattingOptions")
        QB.OrderBy = "SeqNr"

        'Restrict the value to match the data type
        cfPreventDoubleSpacing.Visible = False
        If DataType.Value = "Integer" Then
            QB.AppendWhere("DatabaseChar", Operators.IN, New Object() {"7", "8", "A"})
        ElseIf DataType.Value = "Double" Then
            QB.AppendWhere("DatabaseChar", Operators.IN, New Object() {"5", "6"})
        ElseIf DataType.Value = "DateTime" Then
            QB.AppendWhere("DatabaseChar", Operators.IN, New Object() {"2", "3", "4", "9"})
        ElseIf DataType.Value = "String" Then
            QB.AppendWhere("DatabaseChar", Operators.IN, New Object() {"0", "1", "E"})
            cfPreventDoubleSpacing.Visible = True
        ElseIf DataType.Value = "Boolean" Then
            QB.AppendWhere("DatabaseChar", Operators.IN, New Object() {"B", "C", "D"})
        Else
            'Remove the field
            cfFormattingOptions.Visible = False
        End If

        'Set the formatting options
        FormattingOptions.ListValues = QB.SQL

        'Format the binary type
        Select Case DataType.Value
            Case "Byte[]"
                With BinaryType
                    ' The current value is saved before the items are added and set again
                    ' afterwards, so a value read earlier can match one of the new items.
                    Dim prevValue As Object = .Value

                    .ListItems.Add(New ListItem("P", "Picture", 220)) 'Add Picture item. Above 200
                    .ListItems.Add(New ListItem("D", "Document", 7226)) 'Add Document item. Above 7200
                    ' A Byte[] column must have a binary type, while a Guid column may leave it
                    ' empty.
                    .AllowEmpty = False

                    .Value = prevValue
                End With

            Case "Guid"
                With BinaryType
                    Dim prevValue As Object = .Value

                    .ListItems.Add(New ListItem("M", "Document (Mergeable attachment)", 421264)) 'Add Mergeable attachment item
                    .ListItems.Add(New ListItem("E", "Document (Existing document)", 421275)) 'Add Existing document item
                    .AllowEmpty = True

                    .Value = prevValue
                End With

                'Reset the binary action
                BinaryAction.Value = Nothing

            Case Else
                'Hide the binary type card field
                cfBinaryType.Visible = False

                'Reset the binary action
                BinaryAction.Value = Nothing
        End Select

        'Integer types
        If DataType.Value = "Integer" Then
            With IntegerType
                'Set the initial value
                If .Value Is Nothing Then .Value = "V"
                Dim prevValue As Object = .Value

                .ListItems.Add(New ListItem("V", "Use value", 421277)) 'Add value type
                .ListItems.Add(New ListItem("D", "Document action", 421278)) 'Add document action type
                .AllowEmpty = False

                .Value = prevValue
            End With

        Else
            'Hide the Integer Type card field
            cfIntegerType.Visible = False

            'Set the value to indicate a value
            IntegerType.Value = "V"
        End If

        'If the Prevent doublespacing card field is hiddent make sure that the property is false.
        'When the value is not true, the value will be converted into a single space.
        If Not cfPreventDoubleSpacing.Visible Then PreventDoubleSpacing.Value = False


        ''''''''''''''''''''''''' Finally '''''''''''''''''''''''''''
        ' set the buttons
        If [ReadOnly] Then btnSave.Visible = False
    End Sub
#End Region

End Class
