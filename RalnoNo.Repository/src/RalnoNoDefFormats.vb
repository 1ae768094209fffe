' Validates and maintains the document formats of a definition. PerformValidate checks one
' property per call. When SaveDocument is set, the document type must exist in
' BacoDiscussionFixedTypes and must not demand properties that a format cannot supply. The file
' name must be usable, and attribute values the type marks as mandatory must be present. A default
' format that does not save its document is rejected when the parent definition runs in a
' background job; the BackgroundJob field carries that outcome back to PerformValidate. After a
' save, PerformProcess keeps a single default format per DefID, and PerformDefault makes the first
' format of a definition the default.
Imports System.Text
Imports Exact.Common
Imports Exact.Data
Imports Exact.Repository

Public Class RalnoNoDefFormats
    Inherits RalnoNoErcBase
    ''' <summary>
    ''' Set only by SaveGeneratedDocument so PerformValidate can pick the background-job message. It
    ''' is reset before and after each SaveDocument/IsDefault check, so a stale value never leaks
    ''' into a later call.
    ''' </summary>
    Private BackgroundJob As Boolean = False
    ''' <summary>
    ''' The ordinals 0 to 5 index the result row read in ValidateDocumentType, so their order must
    ''' match the column order of the Select list there.
    ''' </summary>
    Private Enum DocTypeFields
        UseItemNumber
        UseFinancial
        UseOpportunity
        UseSmsContract
        UseSmsConfig
        UseVersion
    End Enum
#Region " Document Format Validations "
    ''' <summary>
    ''' This function checks if the document type is a valid BacoDisussion Type and also if its attributes can be used in RalnoNo
    ''' </summary>
    Private Function ValidateDocumentType(ByVal PropName As String, ByVal SaveDoc As Boolean, ByVal DocType As Integer?) As Boolean
        ' When the document is not saved, the type is neither required nor checked, and validation
        ' passes.
        If SaveDoc Then
            If Not DocType.HasValue Then
                Me.AddError(PropName, term.String(1795, "Mandatory") & " - " & term.ConstructTerm(7226, "Document", 3801, ":Type"))
                Return False
            End If

            Dim qbr As New QueryBuilder(conn)
            qbr.Select = "It_UseNumber, Fi_Use, Opportunity_Use, Sms_Contract_Use, Sms_Config_Use, VersionType"
            qbr.From = "BacoDiscussionFixedTypes"
            qbr.AppendWhereParameter("TypeID", 1)
            ' Parameter 1 of the where clause is bound to DocType. With SingleRecord, the result
            ' is Nothing when no row has that TypeID.
            Dim QueryResult = conn.Query(qbr, DocType, EDLQueryOptions.SingleRecord)
            If (QueryResult Is Nothing) Then
                Me.AddError(PropName, term.String(20006, "Invalid") & " - " & term.ConstructTerm(7226, "Document", 3801, ":Type"))
                Return False
            End If

            Dim Result As New StringBuilder

            ' A use-code of 2 means enabled and mandatory (see the codes listed in
            ' IsMandatoryPropertyInDocumentType). Each such property adds one line, so a type with
            ' It_UseNumber = 2 and Fi_Use = 2 yields two lines in a single error.
            If (QueryResult(DocTypeFields.UseItemNumber) = 2) Then
                Result.AppendLine(term.ConstructTerm(6057, "Serial Number", 1795, "Mandatory"))
            End If

            If (QueryResult(DocTypeFields.UseFinancial) = 2) Then
                Result.AppendLine(term.ConstructTerm(3426, "Financial", 1795, "Mandatory"))
            End If

            If (QueryResult(DocTypeFields.UseOpportunity) = 2) Then
                Result.AppendLine(term.ConstructTerm(34831, "Opportunity", 1795, "Mandatory"))
            End If

            If (QueryResult(DocTypeFields.UseSmsContract) = 2) Then
                Result.AppendLine(term.ConstructTerm(24882, "Service contract", 1795, "Mandatory"))
            End If

            If (QueryResult(DocTypeFields.UseSmsConfig) = 2) Then
                Result.AppendLine(term.ConstructTerm(38403, "Service Configuration", 1795, "Mandatory"))
            End If

            ' A VersionType of "U" is reported only when this format has no Version value.
            If (QueryResult(DocTypeFields.UseVersion) = "U") Then
                If (Me("Version") Is Nothing) Then
                    Result.AppendLine(term.ConstructTerm(3823, "Version", 1795, "Mandatory"))
                End If
            End If

            ' All unsupported properties are gathered into one message instead of stopping at the
            ' first.
            If (Result.Length > 0) Then
                Me.AddError(PropName, term.String(421063, "The following document type properties are not supported:") & vbCrLf & Result.ToString)
                Return False
            End If
        End If

        Return True

    End Function
#End Region
    Public Overrides Function PerformValidate(ByVal PropName As String) As Boolean
        ' Each call matches at most one property branch. Property names that no branch handles
        ' pass with True.
        If PropName = "DocumentType" Then
            Return ValidateDocumentType(PropName,
                                        CBool(Me("SaveDocument")),
                                        Me("DocumentType"))
        End If
        If PropName = "DocumentSubject" Then
            ' Trim makes a whitespace-only subject count as empty. The check applies only when the
            ' document is saved.
            If CBool(Me("SaveDocument")) AndAlso (Me("DocumentSubject") Is Nothing OrElse Len(Trim(CStr(Me("DocumentSubject")))) = 0) Then
                Me.AddError(PropName, term.String(1795, "Mandatory") & " - " & term.ConstructTerm(7226, "Document", 213, ":Subject"))
                Return False
            End If
        End If
        If PropName = "DocumentName" Then
            If CBool(Me("SaveDocument")) AndAlso (Me("DocumentName") Is Nothing OrElse Len(Trim(CStr(Me("DocumentName")))) = 0) Then
                Me.AddError(PropName, term.String(1795, "Mandatory") & " - " & term.ConstructTerm(7226, "Document", 35018, ":Filename"))
                Return False
            End If

            ' This runs only after the mandatory check, so IsValidFileName always receives a
            ' non-empty name.
            If CBool(Me("SaveDocument")) AndAlso (Me("DocumentName") IsNot Nothing AndAlso Len(Trim(CStr(Me("DocumentName")))) > 0) AndAlso Not IsValidFileName(Me("DocumentName")) Then
                Me.AddError(PropName, term.String(20006, "Invalid") & " - " & term.ConstructTerm(7226, "Document", 35018, ":Filename"))
                Return False
            End If
        End If
        If PropName = "ProjectNr" Then
            ' Fails only when the document is saved, a type is set, that type marks the attribute
            ' mandatory, and the value is Nothing. An empty string is not Nothing, so it passes
            ' here.
            If Not DocumentAtrributeValidation(PropName, CBool(Me("SaveDocument")), Me("DocumentType"), Me("ProjectNr")) Then
                Me.AddError(PropName, term.String(1795, "Mandatory") & " - " & term.ConstructTerm(8451, "Column", 8657, ":Project"))
                Return False
            End If
        End If
        If PropName = "Assortment" Then
            If Not DocumentAtrributeValidation(PropName, CBool(Me("SaveDocument")), Me("DocumentType"), Me("Assortment")) Then
                Me.AddError(PropName, term.String(1795, "Mandatory") & " - " & term.ConstructTerm(8451, "Column", 222, ":Assortment"))
                Return False
            End If
        End If
        If PropName = "ItemCode" Then
            If Not DocumentAtrributeValidation(PropName, CBool(Me("SaveDocument")), Me("DocumentType"), Me("ItemCode")) Then
                Me.AddError(PropName, term.String(1795, "Mandatory") & " - " & term.ConstructTerm(8451, "Column", 8702, ":Item"))
                Return False
            End If
        End If
        If PropName = "Associate" Then
            If Not DocumentAtrributeValidation(PropName, CBool(Me("SaveDocument")), Me("DocumentType"), Me("Associate")) Then
                Me.AddError(PropName, term.String(1795, "Mandatory") & " - " & term.ConstructTerm(8451, "Column", 8, ":Account"))
                Return False
            End If
        End If
        If PropName = "Resource" Then
            If Not DocumentAtrributeValidation(PropName, CBool(Me("SaveDocument")), Me("DocumentType"), Me("Resource")) Then
                Me.AddError(PropName, term.String(1795, "Mandatory") & " - " & term.ConstructTerm(8451, "Column", 12, ":Person"))
                Return False
            End If
        End If
        If PropName = "Opportunity" Then
            If Not DocumentAtrributeValidation(PropName, CBool(Me("SaveDocument")), Me("DocumentType"), Me("Opportunity")) Then
                Me.AddError(PropName, term.String(1795, "Mandatory") & " - " & term.ConstructTerm(8451, "Column", 34831, ":Opportunity"))
                Return False
            End If
        End If

        ' SaveGeneratedDocument returns False only after setting BackgroundJob to True, so every
        ' failure here gets the background-job message.
        If PropName = "SaveDocument" OrElse PropName = "IsDefault" Then
            BackgroundJob = False
            If Not SaveGeneratedDocument(PropName) Then
                If (BackgroundJob) Then
                    Me.AddError(PropName, term.String(19010, "Definition") & " -> " & term.String(421253, "Run in background job") & ": " & term.String(421258, "Generated document is not being saved")) 'Generated document is not being saved; Run in background job
                    BackgroundJob = False
                End If
                Return False
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' This function checks if the atribute can be used in RalnoNo and depends on documenttype
    ''' </summary>
    Private Function DocumentAtrributeValidation(ByVal PropName As String, ByVal SaveDoc As Boolean, ByVal DocType As Object, ByVal PropValue As Object) As Boolean
        ' A missing type passes here because ValidateDocumentType already reports it as mandatory.
        If Not SaveDoc Then
            Return True
        ElseIf DocType Is Nothing Then
            Return True
        ElseIf IsMandatoryPropertyInDocumentType(DocType, PropName) AndAlso PropValue Is Nothing Then
            Return False
        End If
        Return True
    End Function

    Private Function SaveGeneratedDocument(ByVal PropName As String) As Boolean

        ' Not binds tighter than And, so this reads as "not saving the document and is default."
        ' The query yields 0 for a definition with Status 'D'; otherwise it yields its
        ' RunInBackgroundJob value. Only a result of 1 blocks the format.
        If Not Me("SaveDocument") And Me("IsDefault") Then
            Dim QbSelect As New QueryBuilder(conn)
            QbSelect.AppendSelect("case when Status = 'D' then 0 else RunInBackgroundJob end")
            QbSelect.AppendFrom("RalnoNoDefs")
            QbSelect.AppendWhereParameter("ID", 1)

            If conn.Query(QbSelect, Me("DefID"), EDLQueryOptions.SingleValue) = 1 Then
                BackgroundJob = True
                Return False
            End If
        End If

        Return True
    End Function

#Region " File Name Validation "
    Private Function IsValidFileName(ByVal FileName As String) As Boolean
        Dim InvalidChars As New List(Of String) From
            {
                "\",
                "/",
                ":",
                "*",
                "?",
                """",
                "<",
                ">",
                "|"
            }

        ' Brackets hold parameter captions, so t1 counts the bracket depth and the invalid
        ' characters are checked only at depth 0. For example, "Inv [Date: dd/MM].pdf" passes,
        ' while "a:b [x]" fails at ":". A "]" at depth 0 does not lower the count below zero.
        If FileName.IndexOf("[") > -1 AndAlso FileName.IndexOf("]") > -1 Then
            'ValidateText contains parameter captions. Parameter caption can contain invalid characters for file name.
            Dim t1 As Integer = 0
            For Each c In FileName
                If CStr(c) = "[" Then
                    t1 += 1
                ElseIf CStr(c) = "]" Then
                    If t1 > 0 Then t1 -= 1
                ElseIf t1 = 0 AndAlso InvalidChars.Contains(c) Then
                    Return False
                End If
            Next
            Return True
        Else
            ' Without both brackets present, any of the nine characters anywhere in the name fails
            ' it.
            For Each c In InvalidChars
                If FileName.Contains(c) Then Return False
            Next
        End If

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Maps the property name to its use-code column in BacoDiscussionFixedTypes. Names that are
    ''' not mapped are never treated as mandatory.
    ''' </summary>
    Private Function IsMandatoryPropertyInDocumentType(ByVal DocType As Object, ByVal PropName As Object) As Boolean
        Dim Attribute As String = ""
        If PropName = "ProjectNr" Then
            Attribute = "Pr_Use"
        ElseIf PropName = "Assortment" Then
            Attribute = "As_Use"
        ElseIf PropName = "ItemCode" Then
            Attribute = "It_Use"
        ElseIf PropName = "Associate" Then
            Attribute = "Ac_Use"
        ElseIf PropName = "Resource" Then
            Attribute = "Re_Use"
        ElseIf PropName = "Opportunity" Then
            Attribute = "Opportunity_Use"
        Else
            Return False
        End If

        If Attribute.Length = 0 Then
            Return False
        End If
        ' Reads the use-code of that type for the chosen column. Only a value of 2 counts as
        ' mandatory.
        Dim result = DataHelper.SingleValue("BacoDiscussionFixedTypes", "TypeID", DocType, Attribute)
        Return result = 2  '0..not used; 1..disabled; 2..enabled, mandatory; 3..enabled, not mandatory
    End Function
    Public Overrides Sub PerformProcess(EditMode As EREditMode)
        ' Runs the default bookkeeping for every edit mode.
        UpdateDefaultFormat()
    End Sub
    Private Sub UpdateDefaultFormat()

        ' Both the definition and this record's ID are needed for either update, so nothing
        ' happens without them.
        If Me("DefID") Is Nothing OrElse Me("ID") Is Nothing Then
            Return
        End If

        ' When this format is the default, IsDefault is cleared on every other format of the same
        ' definition. Parameter 1 is DefID and parameter 2 is this ID, excluded by the not-equal
        ' condition.
        If CBool(Me("IsDefault")) Then
            Dim QbUpdate1 As New UpdateBuilder(conn)
            QbUpdate1.Table = "RalnoNoDefFormats"
            QbUpdate1.AppendSetValue("IsDefault", 0)
            QbUpdate1.AppendWhereParameter("DefID", 1)
            QbUpdate1.AppendWhereParameter("ID", Operators.NotEqual, 2)
            conn.Exec(QbUpdate1, New Object() {Me("DefID"), Me("ID")})
        End If

        ' If no format of the definition is default afterwards, this record becomes the default.
        ' For example, with formats A (default) and B, saving A with IsDefault turned off leaves
        ' no default, so A is set back to 1.
        If Not DataHelper.RecordExists("RalnoNoDefFormats", "DefID", Me("DefID"), "IsDefault", 1) Then
            Dim QbUpdate2 As New UpdateBuilder(conn)
            QbUpdate2.Table = "RalnoNoDefFormats"
            QbUpdate2.AppendSetValue("IsDefault", 1)
            QbUpdate2.AppendWhereParameter("ID", 1)
            conn.Exec(QbUpdate2, Me("ID"))
        End If
    End Sub
    Public Overrides Sub PerformDelete()

    End Sub
    ''' <summary>
    ''' IsDefault defaults to 1 when no definition is known or the definition has no formats yet, so
    ''' the first format becomes the default; later formats default to 0. Other properties get no
    ''' default.
    ''' </summary>
    Public Overrides Function PerformDefault(PropName As String) As Object
        If PropName = "IsDefault" Then
            If Me("DefID") Is Nothing Then
                Return 1
            ElseIf DataHelper.RecordExists("RalnoNoDefFormats", "DefID", Me("DefID")) Then
                Return 0
            Else
                Return 1
            End If
        Else
            Return Nothing
        End If
    End Function
End Class
