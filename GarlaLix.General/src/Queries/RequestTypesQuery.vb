' Builds the list of request types used by the calendar by joining GarlaLixRequestTypes to the
' absence type tables, filtering on usage and activity flags, and mapping each row to a
' RequestType with defaulted flags. A locally configured default type is appended when the query
' did not return it. Types that invite a contact person also get a dictionary of extra account and
' contact field settings read from RequestFieldOptions. Columns are read by position through
' private enums whose order must match the select lists.
Imports GarlaLix.General.Models.Settings
Imports GarlaLix.General.StaticStrings
Imports GarlaTor.General.StaticStrings
Namespace Queries
Public Class RequestTypesQuery

    Private env As Exact.Core.Environment
    Private conn As Exact.Data.EDLConnection

    Public Sub New(ByRef env As Exact.Core.Environment, ByRef conn As Exact.Data.EDLConnection)
        Me.env = env
        Me.conn = conn
    End Sub

    ''' <summary>
    ''' Ordinals are column indexes in the GetRequestTypes select list, 0 for t.ID through 17 for
    ''' c.InviteLater; any added or reordered column needs the same change here.
    ''' </summary>
    Private Enum Fields
        ID

        Description
        DescriptionTermID
        ShowAs
        ShowAsDescription
        ShowAsTermId
        UsePriority
        InviteContactperson
        UseColor

        Color

        MainDescription
        MainTermID
        LocationField

        UseReminder
        PlanAbsence
        BalanceUse
        SynergyLeading
        InviteLater
    End Enum

    ''' <summary>
    ''' Same positional scheme for the four columns of the GetExtraCustomerFields query.
    ''' </summary>
    Private Enum ContactFields
        FieldID
        RefType
        Selection
        SelectionOption_1
    End Enum

    ''' <summary>
    ''' RequestType -1 returns every matching type; 0 or more limits the query to that LinkID. The
    ''' result is Nothing, not an empty list, when no row matches and no default type is added.
    ''' </summary>
    Public Function GetRequestTypes(Optional RequestType As Integer = -1) As List(Of GarlaLix.General.Models.Settings.RequestType)
        Dim items As List(Of GarlaLix.General.Models.Settings.RequestType) = Nothing

        Dim q As New Exact.Data.QueryBuilder(conn) With {
            .Select = $"t.ID, t.Description, t.DescriptionTermID, c.ShowAs, ddShowAs.Description, ddShowAs.TermId, c.UsePriority, c.InviteContactperson, c.UseColor, c.Color, mt.Description, mt.DescriptionTermID, c.LocationField, c.UseReminder, t.PlanAbsence, t.BalanceUse, c.SynergyLeading, c.InviteLater",
            .From = $"GarlaLixRequestTypes c"
        }
        q.AppendFrom(Exact.Data.JoinType.Inner, "AbsenceTypes t", "t.ID = c.LinkID")
        ' A left join, so a type without a ShowAs entry in DDTests is kept with a NULL description
        ' and term ID.
        q.AppendFrom(Exact.Data.JoinType.Left, "DDTests ddShowAs", "ddShowAs.Tablename = 'GarlaLixRequestTypes' and ddShowAs.FieldName = 'ShowAs' and ddShowAs.DatabaseChar = c.ShowAs")
        q.AppendFrom(Exact.Data.JoinType.Inner, "AbsenceMainTypes mt", "mt.ID = t.MainType")
        ' IsNull makes a NULL flag count as 0, so such rows are excluded.
        q.AppendWhere("IsNull(c.UseType, 0)", 1)
        q.AppendWhere("IsNull(t.UseInCalendar, 0)", 1)
        q.AppendWhere("t.Active", 1)
        If RequestType > -1 Then
            q.AppendWhere("c.LinkID", RequestType)
        End If
        q.OrderBy = "t.ID"

        Dim rs = conn.Query(q)
        If rs IsNot Nothing Then
            items = New List(Of GarlaLix.General.Models.Settings.RequestType)

            For i = 0 To UBound(rs)
                Dim MainDescription = env.Term.String(rs(i, Fields.MainTermID), rs(i, Fields.MainDescription))
                Dim Description = env.Term.String(rs(i, Fields.DescriptionTermID), rs(i, Fields.Description))
                ' PlanAbsence is true for any nonzero value; PlanAbsenceNegative only when
                ' BalanceUse is exactly 0.
                Dim item As New GarlaLix.General.Models.Settings.RequestType With {
                    .DescriptionCategory = MainDescription,
                    .DescriptionType = Description,
                    .ID = rs(i, Fields.ID),
                    .ShowAs = rs(i, Fields.ShowAs),
                    .ShowAsDescription = rs(i, Fields.ShowAsDescription),
                    .ShowAsTermId = rs(i, Fields.ShowAsTermId),
                    .UsePriority = rs(i, Fields.UsePriority),
                    .InviteContactPerson = rs(i, Fields.InviteContactperson),
                    .UseColor = rs(i, Fields.UseColor),
                    .Color = rs(i, Fields.Color),
                    .LocationField = rs(i, Fields.LocationField),
                    .LocationFieldName = "",
                    .PlanAbsence = rs(i, Fields.PlanAbsence) <> 0,
                    .PlanAbsenceNegative = (rs(i, Fields.BalanceUse) = 0)
                }
                ' The property name is looked up only for a positive field ID; 0 or a negative
                ' value is reset to Nothing.
                If item.LocationField.HasValue AndAlso item.LocationField.Value > 0 Then
                    item.LocationFieldName = conn.QueryUnsecure("select Property from RequestFields where ID = @P1", item.LocationField.Value, Exact.Data.EDLQueryOptions.PreferNoLocking)
                Else
                    item.LocationField = Nothing
                End If

                ' A NULL UseReminder defaults to True, while NULL SynergyLeading and InviteLater
                ' below default to False.
                If rs(i, Fields.UseReminder) Is Nothing Then
                    item.UseReminder = True
                Else
                    item.UseReminder = rs(i, Fields.UseReminder)
                End If
                item.SynergyLeading = rs(i, Fields.SynergyLeading) IsNot Nothing AndAlso CInt(rs(i, Fields.SynergyLeading)) <> 0
                ' InviteLater is forced true whenever InviteContactPerson is set, whatever the
                ' stored column holds.
                item.InviteLater = item.InviteContactPerson OrElse (rs(i, Fields.InviteLater) IsNot Nothing AndAlso CInt(rs(i, Fields.InviteLater)) <> 0)
                ' Types that do not invite a contact person get an empty dictionary, never
                ' Nothing.
                If item.InviteContactPerson Then
                    item.ExtraCustomerAndContactsFields = GetExtraCustomerFields(item.ID)
                Else
                    item.ExtraCustomerAndContactsFields = New Dictionary(Of Settings.AccountAndContactFields, RequestTypeContacts)
                End If
                items.Add(item)

            Next
        End If

        ' -1, the default, disables the extra type. Example: with setting 12, GetRequestTypes(-1)
        ' lacking ID 12 appends type 12 after the ID-ordered rows, and GetRequestTypes(5) never
        ' adds it.
        Dim TypeToAdd As Integer = env.Setting(Exact.Core.SettingType._Local, "GarlaLixCalendarDefType", -1)
        If TypeToAdd > -1 AndAlso (RequestType = -1 OrElse (RequestType > -1 AndAlso RequestType = TypeToAdd)) AndAlso (items Is Nothing OrElse Not items.Any(Function(x) x.ID = TypeToAdd)) Then
            ' Only descriptions are read; the added type skips the UseType, UseInCalendar and
            ' Active filters and takes the fixed flags below.
            Dim rsType = conn.QueryUnsecure($"select mt.Description, mt.DescriptionTermID, t.Description, t.DescriptionTermID from AbsenceTypes t inner join AbsenceMainTypes mt on mt.ID = t.MainType where t.ID = @P1", TypeToAdd, Exact.Data.EDLQueryOptions.ForceMasterOnly)
            If rsType IsNot Nothing Then
                Dim item As New GarlaLix.General.Models.Settings.RequestType With {
                    .ID = TypeToAdd,
                    .DescriptionCategory = env.Term.String(rsType(1), rsType(0)),
                    .DescriptionType = env.Term.String(rsType(3), rsType(2)),
                    .InviteContactPerson = True,
                    .UseColor = False,
                    .UsePriority = False,
                    .UseReminder = True,
                    .InviteLater = True
                }
                item.ExtraCustomerAndContactsFields = GetExtraCustomerFields(item.ID)

                If items Is Nothing Then
                    items = New List(Of GarlaLix.General.Models.Settings.RequestType)
                End If
                items.Add(item)
            End If
        End If
        Return items

    End Function

    Private Function GetExtraCustomerFields(typeId As Integer) As Dictionary(Of Settings.AccountAndContactFields, RequestTypeContacts)

        ' The WHERE keeps only FieldID 30 and 31, so RefType becomes 3 for 30 and 4 for 31, and
        ' SelectionOption_1 is NULL for 30 and 30 for 31 only when IsLeadingAccount is 1.
        Dim q As String = "select
	rfo.FieldID, 
	case when rfo.FieldID = 30 then 3 when rfo.FieldID = 31 then 4 else rfo.RefType end as RefType, 
	rfo.Selection, 
	case when rfo.FieldID between 72 and 81 then 
		case when rfo.RefType = 3 then NULL else case when IsNull(rfo.SelectionOption_1, 0) <= 0 then 30 else 71 + rfo.SelectionOption_1 end end 
		else case when rfo.FieldID = 30 then null when rfo.IsLeadingAccount = 1 then 30 else null end
	end as SelectionOption_1
from RequestFieldOptions rfo
where 
	rfo.RequestType = @P1
	and (rfo.FieldID between 30 and 31) -- or rfo.FieldID between 72 and 81)
	-- and ((rfo.FieldID between 30 and 31 and rfo.RefType is null) or rfo.RefType in (3, 4))
order by rfo.FieldID"
        Dim rs = conn.QueryUnsecure(q, typeId)
        If rs IsNot Nothing Then
            Dim items As New Dictionary(Of Settings.AccountAndContactFields, RequestTypeContacts)
            For i = 0 To UBound(rs)
                Dim FieldID As Settings.AccountAndContactFields = rs(i, ContactFields.FieldID)
                Dim RefType As RequestTypeContacts.RefTypes = rs(i, ContactFields.RefType)
                Dim Selection As String = rs(i, ContactFields.Selection)
                Dim LinkedAccountField As Settings.AccountAndContactFields? = Nothing
                If rs(i, ContactFields.SelectionOption_1) IsNot Nothing Then
                    LinkedAccountField = rs(i, ContactFields.SelectionOption_1)
                End If
                ' Dictionary.Add throws on a repeated key, so the query must return at most one
                ' row per FieldID.
                items.Add(FieldID, New RequestTypeContacts With {
                          .FieldID = FieldID,
                          .RefType = RefType,
                          .ExtraWhereClause = Selection,
                          .LinkedAccountField = LinkedAccountField
                          })


            Next
            Return items
        Else
            Return New Dictionary(Of Settings.AccountAndContactFields, RequestTypeContacts)
        End If
    End Function

End Class
End Namespace
