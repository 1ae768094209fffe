' Builds the parameter catalogues that actions on requests and on documents can accept, and
' converts date text into a SQL-style date string. The request catalogue changes with two flags:
' it adds an ID, a Type and a process-flow parameter only in certain create and edit combinations,
' and it makes Description mandatory when creating. The document catalogue is fixed. Each entry is
' a new PossibleActionParam built with an object initializer, so its Name setter checks every name
' while the list is built, and a bad name would throw at that point. The date helper is
' independent of both catalogues.
Imports System.Globalization

Module SharedFunctions

    ''' <summary>
    ''' Each call returns a new list. The 68 entries from EmployeeID through Attachments are always
    ''' present, and the flags add up to two more. With IsCreate only, Type and ProcessFlowTemplate
    ''' are added (70 entries). With IsEdit only, a mandatory ID is added (69). With both, an
    ''' optional ID and Type are added (70). With neither, the list has just the 68.
    ''' </summary>
    Public Function GetPossibleActionParamsRequest(IsCreate As Boolean, IsEdit As Boolean) As List(Of PossibleActionParam)
        ' Entries keep their Add order: ID first, then Type, then the fixed fields.
        ' ProcessFlowTemplate comes just before Attachments, which is always last.
        Dim possibleActionParams As New List(Of PossibleActionParam)

        ' ID is offered whenever IsEdit is true. The branches only decide whether it is mandatory,
        ' which it is when editing without creating.
        If IsCreate = False AndAlso IsEdit Then
            ' Caption is given non-empty text, so CaptionTermID returns the supplied ID rather
            ' than the 0 that an empty caption forces; the same holds for every entry below.
            possibleActionParams.Add(New PossibleActionParam With {.Name = "ID", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = True, .Caption = "Request", .CaptionTermID = 16})
            'Request ==> 16
        ElseIf IsCreate Then
            ' With both flags set, ID is added as optional; with IsCreate alone, no ID is added at
            ' all.
            If IsEdit Then
                ' Same Guid-typed ID as in the edit-only branch; only Mandatory differs.
                possibleActionParams.Add(New PossibleActionParam With {.Name = "ID", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Request", .CaptionTermID = 16})
                'Request ==> 16
            End If
        End If

        ' Both halves of this condition reduce to IsCreate, so Type is offered, and is mandatory,
        ' exactly when creating, whatever IsEdit is.
        If (IsCreate AndAlso IsEdit = False) OrElse (IsCreate AndAlso IsEdit) Then
            possibleActionParams.Add(New PossibleActionParam With {.Name = "Type", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = True, .Caption = "Type", .CaptionTermID = 3801})
            'Type ==> 3801
        End If

        ' From here through WorkflowComments the entries are the same for every flag combination,
        ' except that Description's Mandatory takes the value of IsCreate. Dates with times use
        ' DateTime; durations, amounts and quantities use Double; the account, contact and
        ' document references use Guid.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "EmployeeID", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "Resource", .CaptionTermID = 12})
        'Resource ==> 12

        possibleActionParams.Add(New PossibleActionParam With {.Name = "Status", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "Status", .CaptionTermID = 4332})
        'Status ==> 4332
        possibleActionParams.Add(New PossibleActionParam With {.Name = "SecurityLevel", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "Security level", .CaptionTermID = 209})
        'Security Level ==> 209
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Description", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = IsCreate, .Caption = "Description", .CaptionTermID = 4243})
        'Description ==> 4243
        possibleActionParams.Add(New PossibleActionParam With {.Name = "CustomerID", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Account", .CaptionTermID = 8})
        'Account ==> 8
        possibleActionParams.Add(New PossibleActionParam With {.Name = "CustomerContactID", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Contact person", .CaptionTermID = 8484})
        'Contact person ==> 8484
        possibleActionParams.Add(New PossibleActionParam With {.Name = "StartDate", .DataType = PossibleActionParam.DataTypes.DateTime, .Mandatory = False, .Caption = "Start date + time", .CaptionTermID = 6})
        'Start date + time ==> 6
        possibleActionParams.Add(New PossibleActionParam With {.Name = "EndDate", .DataType = PossibleActionParam.DataTypes.DateTime, .Mandatory = False, .Caption = "End date + time", .CaptionTermID = 7})
        'End date + time ==> 7
        possibleActionParams.Add(New PossibleActionParam With {.Name = "StartDateActual", .DataType = PossibleActionParam.DataTypes.DateTime, .Mandatory = False, .Caption = "Start date actual + time", .CaptionTermID = 421164})
        'Start date actual + time ==> 421164
        possibleActionParams.Add(New PossibleActionParam With {.Name = "EndDateActual", .DataType = PossibleActionParam.DataTypes.DateTime, .Mandatory = False, .Caption = "End date actual + time", .CaptionTermID = 421165})
        'End date actual + time ==> 421165
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Hours", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Duration", .CaptionTermID = 5910})
        'Duration ==> 5910
        possibleActionParams.Add(New PossibleActionParam With {.Name = "HoursActual", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Duration Actual", .CaptionTermID = 421166})
        'Duration Actual ==> 421166
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Amount", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Amount", .CaptionTermID = 4182})
        'Amount ==> 4182
        possibleActionParams.Add(New PossibleActionParam With {.Name = "AmountActual", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Amount actual", .CaptionTermID = 421167})
        'Amount actual ==> 421167
        possibleActionParams.Add(New PossibleActionParam With {.Name = "DocID", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Document", .CaptionTermID = 7226})
        'Document ==> 7226
        possibleActionParams.Add(New PossibleActionParam With {.Name = "ItemCode", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Item", .CaptionTermID = 8702})
        'Item ==> 8702
        possibleActionParams.Add(New PossibleActionParam With {.Name = "ItemCount", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Quantity", .CaptionTermID = 9616})
        'Quantity ==> 9616
        possibleActionParams.Add(New PossibleActionParam With {.Name = "ItemCode_2", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Item 2", .CaptionTermID = 421162})
        'Item 2 ==> 421162
        possibleActionParams.Add(New PossibleActionParam With {.Name = "ItemCount_2", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Quantity 2", .CaptionTermID = 421168})
        'Quantity 2 ==> 421168
        possibleActionParams.Add(New PossibleActionParam With {.Name = "ProjectNumber", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Project", .CaptionTermID = 8657})
        'Project ==> 8657
        possibleActionParams.Add(New PossibleActionParam With {.Name = "RequestComments", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Request comments", .CaptionTermID = 37487})
        'Request comments ==> 37487
        possibleActionParams.Add(New PossibleActionParam With {.Name = "WorkflowComments", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Workflow comments", .CaptionTermID = 421163})
        'Workflow comments ==> 421163

        'Freefields
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeBoolField_01", .DataType = PossibleActionParam.DataTypes.NoYes, .Mandatory = False, .Caption = "Boolfield1", .CaptionTermID = 38495})
        ' The five free boolean fields use DataTypes.NoYes, not YesNo, and their term IDs run from
        ' 38495 to 38499 in field order.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeBoolField_02", .DataType = PossibleActionParam.DataTypes.NoYes, .Mandatory = False, .Caption = "Boolfield2", .CaptionTermID = 38496})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeBoolField_03", .DataType = PossibleActionParam.DataTypes.NoYes, .Mandatory = False, .Caption = "Boolfield3", .CaptionTermID = 38497})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeBoolField_04", .DataType = PossibleActionParam.DataTypes.NoYes, .Mandatory = False, .Caption = "Boolfield4", .CaptionTermID = 38498})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeBoolField_05", .DataType = PossibleActionParam.DataTypes.NoYes, .Mandatory = False, .Caption = "Boolfield5", .CaptionTermID = 38499})
        ' Free date fields use Date rather than the DateTime used by StartDate and EndDate; their
        ' term IDs run from 38505 to 38509.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeDateField_01", .DataType = PossibleActionParam.DataTypes.Date, .Mandatory = False, .Caption = "Datefield1", .CaptionTermID = 38505})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeDateField_02", .DataType = PossibleActionParam.DataTypes.Date, .Mandatory = False, .Caption = "Datefield2", .CaptionTermID = 38506})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeDateField_03", .DataType = PossibleActionParam.DataTypes.Date, .Mandatory = False, .Caption = "Datefield3", .CaptionTermID = 38507})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeDateField_04", .DataType = PossibleActionParam.DataTypes.Date, .Mandatory = False, .Caption = "Datefield4", .CaptionTermID = 38508})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeDateField_05", .DataType = PossibleActionParam.DataTypes.Date, .Mandatory = False, .Caption = "Datefield5", .CaptionTermID = 38509})
        ' Ten free Guid fields, with term IDs 421137 to 421146 in order.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeGuidField_01", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Guidfield1", .CaptionTermID = 421137})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeGuidField_02", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Guidfield2", .CaptionTermID = 421138})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeGuidField_03", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Guidfield3", .CaptionTermID = 421139})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeGuidField_04", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Guidfield4", .CaptionTermID = 421140})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeGuidField_05", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Guidfield5", .CaptionTermID = 421141})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeGuidField_06", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Guidfield6", .CaptionTermID = 421142})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeGuidField_07", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Guidfield7", .CaptionTermID = 421143})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeGuidField_08", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Guidfield8", .CaptionTermID = 421144})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeGuidField_09", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Guidfield9", .CaptionTermID = 421145})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeGuidField_10", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Guidfield10", .CaptionTermID = 421146})
        ' Five free integer fields, with term IDs 38490 to 38494.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeIntField_01", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "NumberIntField1", .CaptionTermID = 38490})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeIntField_02", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "NumberIntField2", .CaptionTermID = 38491})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeIntField_03", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "NumberIntField3", .CaptionTermID = 38492})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeIntField_04", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "NumberIntField4", .CaptionTermID = 38493})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeIntField_05", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "NumberIntField5", .CaptionTermID = 38494})
        ' Free number fields are Double, with term IDs 38500 to 38504. Together with the integer,
        ' boolean and date blocks, they fill 38490 to 38509 without gaps.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeNumberField_01", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Numberfield1", .CaptionTermID = 38500})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeNumberField_02", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Numberfield2", .CaptionTermID = 38501})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeNumberField_03", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Numberfield3", .CaptionTermID = 38502})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeNumberField_04", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Numberfield4", .CaptionTermID = 38503})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeNumberField_05", .DataType = PossibleActionParam.DataTypes.Double, .Mandatory = False, .Caption = "Numberfield5", .CaptionTermID = 38504})
        ' Fifteen free text fields, with term IDs 421147 to 421161, continuing directly after the
        ' Guid block's 421146.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_01", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield1", .CaptionTermID = 421147})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_02", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield2", .CaptionTermID = 421148})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_03", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield3", .CaptionTermID = 421149})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_04", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield4", .CaptionTermID = 421150})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_05", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield5", .CaptionTermID = 421151})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_06", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield6", .CaptionTermID = 421152})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_07", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield7", .CaptionTermID = 421153})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_08", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield8", .CaptionTermID = 421154})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_09", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield9", .CaptionTermID = 421155})
        ' The zero-padded two-digit suffixes keep name order the same as numeric order, and they
        ' use only characters that PossibleActionParam.Name accepts.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_10", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield10", .CaptionTermID = 421156})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_11", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield11", .CaptionTermID = 421157})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_12", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield12", .CaptionTermID = 421158})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_13", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield13", .CaptionTermID = 421159})
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_14", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield14", .CaptionTermID = 421160})
        ' Last free field. The seven term IDs 421162 to 421168, used above for the second item,
        ' actual and workflow-comment fields, follow directly after this block's 421161.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "FreeTextField_15", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Textfield15", .CaptionTermID = 421161})

        ' The process-flow template is offered only for a pure create; whenever IsEdit is set,
        ' even together with IsCreate, it is left out.
        If IsCreate AndAlso IsEdit = False Then
            possibleActionParams.Add(New PossibleActionParam With {.Name = "ProcessFlowTemplate", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Process flow", .CaptionTermID = 15706})
            'Process flow ==> 15706
        End If
        ' Attachments is the only entry that uses DataTypes.Documents, and it is added last in
        ' every flag combination.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Attachments", .DataType = PossibleActionParam.DataTypes.Documents, .Mandatory = False, .Caption = "Attachments", .CaptionTermID = 445})
        'Attachments ==> 445

        Return possibleActionParams
    End Function

    ''' <summary>
    ''' Fixed list of eleven parameters for document actions, independent of any flag. Type, Subject
    ''' and Filename are the mandatory ones.
    ''' </summary>
    Public Function GetPossibleActionParamsDocument() As List(Of PossibleActionParam)
        ' Built fresh on each call, like the request list, so no entry objects are shared between
        ' calls.
        Dim possibleActionParams As New List(Of PossibleActionParam)

        ' Several request-list concepts appear here under other names with the same caption and
        ' term ID: Person for EmployeeID, Associate for CustomerID, AccContactID for
        ' CustomerContactID, ProjectNr for ProjectNumber, and Item for ItemCode. A value keyed by
        ' one list's name therefore won't match the other list.
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Type", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = True, .Caption = "Type", .CaptionTermID = 3801})
        'Type ==> 3801
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Class_01", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Assortment", .CaptionTermID = 222})
        'Assortment ==> 222
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Item", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Item", .CaptionTermID = 8702})
        'Item ==> 8702
        possibleActionParams.Add(New PossibleActionParam With {.Name = "ProjectNr", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Project", .CaptionTermID = 8657})
        'Project ==> 8657
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Associate", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Account", .CaptionTermID = 8})
        'Account ==> 8
        possibleActionParams.Add(New PossibleActionParam With {.Name = "AccContactID", .DataType = PossibleActionParam.DataTypes.Guid, .Mandatory = False, .Caption = "Contact person", .CaptionTermID = 8484})
        'Contact person ==> 8484
        possibleActionParams.Add(New PossibleActionParam With {.Name = "SecurityLevel", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "Security level", .CaptionTermID = 209})
        'Security Level ==> 209
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Person", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "Resource", .CaptionTermID = 12})
        'Resource ==> 12
        possibleActionParams.Add(New PossibleActionParam With {.Name = "OpportunityID", .DataType = PossibleActionParam.DataTypes.Integer, .Mandatory = False, .Caption = "Opportunity", .CaptionTermID = 34831})
        'Opportunity ==> 34831
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Subject", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = True, .Caption = "Subject", .CaptionTermID = 213})
        'Subject ==> 213
        possibleActionParams.Add(New PossibleActionParam With {.Name = "Filename", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = True, .Caption = "Filename", .CaptionTermID = 35018})
        'File name ==> 35018
        Return possibleActionParams
    End Function

    ''' <summary>
    ''' Converts a date written in one of three day-first nl-NL patterns to yyyy-MM-dd text. Any
    ''' other input is returned unchanged.
    ''' </summary>
    Public Function FormatToSQLDate(DateToFormat As String) As String
        Dim FormattedDateString As String = Nothing
        ' Patterns are matched exactly: dd and MM need two digits, the second pattern adds hours
        ' and minutes, and the third takes the full month name as the nl-NL culture spells it.
        ' Forms such as d-M-yyyy, or ones with slash separators, don't match.
        Dim Formats() As String = New String() {"dd-MM-yyyy", "dd-MM-yyyy HH:mm", "dd MMMM yyyy"}
        Dim ThisDateTime As DateTime

        ' With DateTimeStyles.None, leading or trailing spaces are not allowed, so padded input
        ' fails to parse, and Nothing simply fails too. A new nl-NL culture object is created on
        ' every call.
        If DateTime.TryParseExact(DateToFormat, Formats, CultureInfo.CreateSpecificCulture("nl-NL"), DateTimeStyles.None, ThisDateTime) Then
            ' Only the date part is written, so input in the dd-MM-yyyy HH:mm pattern loses its
            ' time.
            FormattedDateString = ThisDateTime.ToString("yyyy-MM-dd")
        Else
            'Return back to caller; if SQLEscape is required, it will be done by caller of this function
            FormattedDateString = DateToFormat
        End If
        ' Returns either the reformatted date or the original input, which is Nothing if Nothing
        ' was passed.
        Return FormattedDateString
    End Function
End Module
