' Stand-in for the host's request page (WflRequest.aspx): one request of the host's Request entity,
' with the fields of its request type (RequestTypeFields: caption, default, choices), the buttons
' that the extensions look up (btnBar with btnSave, btnDelete, btnReject, ...) and the field
' RequestID that holds the request's ID. A new request takes its type and any field from the
' query string. The request's parameter table (XmlData) is kept in XMLData under the request's ID.
Imports System.Web.UI.WebControls
Imports Exact.Web.UI.Controls

Public Class WflRequest
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents bc As BCDataSource
    Protected WithEvents RequestID As InputField
    Protected WithEvents Type As InputField
    Protected WithEvents Status As InputField
    Protected WithEvents csFields As CardSection
    Protected WithEvents XmlData As MemoField

    Private ReadOnly defaults As New Dictionary(Of BaseValidatedControl, String)

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Dim id = If(IsPostBack, Request.Form("BCKey"), Request.QueryString("ID"))
        Dim requestType = If(String.IsNullOrEmpty(id) OrElse Request.QueryString("BCAction") = "0", Request.QueryString("Type"), CStr(conn.QueryUnsecure("select Type from Absences where ID = @P1", id, Exact.Data.EDLQueryOptions.SingleValue)))
        Dim fields = conn.QueryUnsecure("select FieldName, Caption, DefaultValue, Options from RequestTypeFields where AbsenceTypesID = @P1 order by Sequence", requestType, Exact.Data.EDLQueryOptions.Rows)
        If fields Is Nothing Then Return
        For i = 0 To UBound(fields)
            Dim name = CStr(fields(i, 0))
            Dim input As BaseValidatedControl
            If fields(i, 3) IsNot Nothing Then
                Dim combo As New ComboBox
                For Each item In CStr(fields(i, 3)).Split(";"c)
                    combo.ListItems.Add(New Exact.Web.UI.Controls.ListItem(item.Split(","c)(0), item.Split(","c)(1)))
                Next
                input = combo
            ElseIf name.StartsWith("FreeBoolField") Then
                input = New Exact.Web.UI.Controls.CheckBox
            ElseIf name.StartsWith("FreeDateField") OrElse name.EndsWith("Date") Then
                input = New DateField
            ElseIf name = "DocID" OrElse name = "RelatedRequestID" Then
                input = New BrowseField
            ElseIf name = "RequestComments" Then
                input = New MemoField
            Else
                input = New InputField
            End If
            input.ID = name
            Dim field As New CardField With {.ID = "cf" & name, .Caption = CStr(fields(i, 1))}
            field.Controls.Add(input)
            ' The comments are a multi-line memo with the host's full-screen button.
            If name = "RequestComments" Then field.Controls.Add(New System.Web.UI.LiteralControl("<button type=""button"" onclick=""SysSetFullscreen('RequestComments')"">Full screen</button>"))
            csFields.Controls.Add(field)
            defaults(input) = If(Request.QueryString(name), CStr(fields(i, 2)))
        Next
    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        bc.Apply()
        RequestID.Value = If(bc.BusinessComponent.IsNewRecord, Nothing, bc.Prop("ID").Value)
        If Not IsPostBack AndAlso RequestID.Value IsNot Nothing Then XmlData.Value = conn.QueryUnsecure("select Data from XMLData where ID = @P1", RequestID.Value, Exact.Data.EDLQueryOptions.SingleValue)
        If Not IsPostBack AndAlso bc.BusinessComponent.IsNewRecord Then
            Type.Value = Request.QueryString("Type")
            For Each d In defaults.Where(Function(x) x.Value IsNot Nothing AndAlso x.Key.Value Is Nothing)
                d.Key.Value = d.Value
            Next
        End If
    End Sub

    ''' <summary>The parameter table of the request is stored under the request's ID.</summary>
    Private Sub bc_AfterUpdate(sender As Object, e As EventArgs) Handles bc.AfterUpdate
        Dim id = bc.Prop("ID").Value
        conn.ExecUnsecure("delete from XMLData where ID = @P1", id)
        If XmlData.Value IsNot Nothing Then conn.ExecUnsecure("insert into XMLData (ID, Data, Syscreated, Syscreator) values (@P1, @P2, @P3, @P4)", New Object() {id, XmlData.Value, Date.Now, env.ResourceID})
    End Sub
End Class
