' Builds, for one definition ID, the inventory of merge tags a template can use: document start
' and end markers, top-level value columns, lists with their columns, employee fields and charts.
' ReadInventory creates the inventory, adds the two document markers and then calls four private
' readers. Each reader queries definition tables through QueryBuilder on the shared connection and
' appends to its own collection in the inventory. Column rows from both the definition and the
' list tables pass through BuildColumnTag, which sets the field name prefix and can drop a row.
' Visible texts come from env.Term, each lookup giving a fallback text.
Imports Exact.Data
Imports Exact.Common
Imports Exact.Core
Imports Exact.Repository

''' <summary>
''' FieldName is the text the tag carries, such as "TableStart:Main"; DisplayName may add a list or
''' level prefix, while Caption keeps the short label.
''' </summary>
Public Class TemplateTag
    Property FieldName As String
    Property DisplayName As String
    Property Caption As String

    Public Sub New(FieldName As String, DisplayName As String, Caption As String)
        Me.FieldName = FieldName
        Me.DisplayName = DisplayName
        Me.Caption = Caption
    End Sub
End Class

''' <summary>
''' NoDataStartTag and NoDataEndTag are only assigned when the list's UseNoData flag is true;
''' otherwise they stay Nothing.
''' </summary>
Public Class TemplateTagList
    Property Name As String
    Property Description As String
    Property StartTag As TemplateTag
    Property EndTag As TemplateTag
    Property NoDataStartTag As TemplateTag
    Property NoDataEndTag As TemplateTag
    Property Columns As New List(Of TemplateTag)
End Class

''' <summary>
''' ListName comes from the joined list row, and TypeCaption is the localized chart type text.
''' </summary>
Public Class TemplateTagChart
    Property Name As String
    Property Description As String
    Property ListName As String
    Property TypeCaption As String
    Property Tag As TemplateTag
End Class

''' <summary>
''' The collections are created with the object, so the readers can call Add without null checks.
''' </summary>
Public Class TemplateTagInventory
    Property DocumentStart As TemplateTag
    Property DocumentEnd As TemplateTag
    Property Columns As New List(Of TemplateTag)
    Property Lists As New List(Of TemplateTagList)
    Property EmployeeFields As New List(Of TemplateTag)
    Property Charts As New List(Of TemplateTagChart)
End Class

Public Module TemplateTagFunctions
    ''' <summary>
    ''' The readers don't use each other's output; each one only appends to its own collection of
    ''' the new inventory.
    ''' </summary>
    Public Function ReadInventory(ByRef conn As EDLConnection, ByRef env As Exact.Core.Environment, DefinitionID As String) As TemplateTagInventory
        Dim inventory As New TemplateTagInventory

        Dim txtDocumentStart As String = CType(env.Term, BaseTerm).String(421033, "Start of document")
        Dim txtDocumentEnd As String = CType(env.Term, BaseTerm).String(421034, "End of document")

        ' The document level uses the fixed name "Main", so its markers are "TableStart:Main" and
        ' "TableEnd:Main".
        inventory.DocumentStart = New TemplateTag("TableStart:Main", txtDocumentStart, txtDocumentStart)
        inventory.DocumentEnd = New TemplateTag("TableEnd:Main", txtDocumentEnd, txtDocumentEnd)

        ReadColumns(inventory, conn, DefinitionID)
        ReadLists(inventory, conn, env, DefinitionID)
        ReadEmployeeFields(inventory, conn, env, DefinitionID)
        ReadCharts(inventory, conn, env, DefinitionID)

        Return inventory
    End Function

    Private Sub ReadColumns(ByRef inventory As TemplateTagInventory, ByRef conn As EDLConnection, DefinitionID As String)
        Dim qb As New QueryBuilder(conn)

        'Load columns for DocumentStart.
        With qb
            .Select = "Alias, DataType, BinaryType, BinaryAction"
            .From = "RalnoNoDefColumns"
            ' Parameter 1 is bound to the DefinitionID value passed to conn.Query below.
            .AppendWhereParameter("DefID", 1)
            ' A null BinaryType becomes '', which is not in the set, so such rows are
            ' included.
            .AppendWhere("IsNull(BinaryType, '')", Operators.NotIn_, {"F", "M", "E"})
            ' A null IntegerType counts as 'V', so such rows pass this filter.
            .AppendWhere("IsNull(IntegerType, 'V')", "V") 'Only Values.
            .OrderBy = "Alias"
        End With
        ' The result is read as (row, column) in Select order, and Nothing is treated as no rows.
        Dim cols As Object = conn.Query(qb, DefinitionID, CType(0, EDLQueryOptions), Nothing, -1)

        If (Not cols Is Nothing) Then
            For i As Integer = 0 To UBound(cols)
                ' Passing Nothing as the list name gives a display name without a list prefix.
                Dim tagColumn As TemplateTag = BuildColumnTag(CType(cols(i, 0), String), cols(i, 1), cols(i, 2), cols(i, 3), Nothing)
                ' BuildColumnTag returns Nothing for document columns whose action is not 'I', and
                ' those columns are skipped.
                If (Not tagColumn Is Nothing) Then
                    inventory.Columns.Add(tagColumn)
                End If
            Next i
        End If
    End Sub

    Private Sub ReadLists(ByRef inventory As TemplateTagInventory, ByRef conn As EDLConnection, ByRef env As Exact.Core.Environment, DefinitionID As String)
        Dim qb As New QueryBuilder(conn)

        'Load lists.
        With qb
            .Select = "ID, Name, UseNoData, Description"
            .From = "RalnoNoDefLists"
            .AppendWhereParameter("DefID", 1)
            .OrderBy = "Name"
        End With
        Dim lists As Object = conn.Query(qb, DefinitionID, CType(0, EDLQueryOptions), Nothing, -1)

        If (Not lists Is Nothing) Then
            'Query that loads lists columns.
            Dim qbColumns As New QueryBuilder(conn)
            With qbColumns
                .Select = "Alias, DataType, BinaryType, BinaryAction"
                .From = "RalnoNoDefListColumns"
                .AppendWhereParameter("ListID", 1)
                .OrderBy = "Alias"
            End With

            Dim txtStart As String = CType(env.Term, BaseTerm).String(8847, "Start")
            Dim txtEnd As String = CType(env.Term, BaseTerm).String(8558, "End")

            For i As Integer = 0 To UBound(lists)
                Dim ListName As String = CType(lists(i, 1), String)
                Dim UseNoData As Boolean = CBool(lists(i, 2))

                Dim tagList As New TemplateTagList
                With tagList
                    .Name = ListName
                    .Description = CType(lists(i, 3), String)

                    ' For list "Orders" with the default texts: FieldName "TableStart:Orders",
                    ' DisplayName "Orders:Start", Caption "Start".
                    .StartTag = New TemplateTag("TableStart:" & ListName, ListName & ":" & txtStart, txtStart)
                    .EndTag = New TemplateTag("TableEnd:" & ListName, ListName & ":" & txtEnd, txtEnd)

                    If (UseNoData) Then
                        ' The no-data markers add the suffix "_NoData", e.g.
                        ' "TableStart:Orders_NoData" and "TableEnd:Orders_NoData".
                        .NoDataStartTag = New TemplateTag("TableStart:" & ListName & "_NoData", ListName & " (No data):" & txtStart, txtStart)
                        .NoDataEndTag = New TemplateTag("TableEnd:" & ListName & "_NoData", ListName & " (No data):" & txtEnd, txtEnd)
                    End If
                End With

                'Load columns.
                Dim cols As Object = conn.Query(qbColumns, lists(i, 0), CType(0, EDLQueryOptions), Nothing, -1)

                If (Not cols Is Nothing) Then
                    For j As Integer = 0 To UBound(cols)
                        Dim tagColumn As TemplateTag = BuildColumnTag(CType(cols(j, 0), String), cols(j, 1), cols(j, 2), cols(j, 3), ListName)
                        If (Not tagColumn Is Nothing) Then
                            tagList.Columns.Add(tagColumn)
                        End If
                    Next j
                End If

                ' The list is added even when it has no columns.
                inventory.Lists.Add(tagList)
            Next i
        End If
    End Sub

    Private Sub ReadEmployeeFields(ByRef inventory As TemplateTagInventory, ByRef conn As EDLConnection, ByRef env As Exact.Core.Environment, DefinitionID As String)
        Dim qb As New QueryBuilder(conn)
        'Load employee fields.
        With qb
            .Select = "Level, ColumnName, DisplayName, DisplayNameTermID"
            .From = "RalnoNoDefEmployeeFields"
            .AppendWhereParameter("DefID", 1)
            ' Only rows with InUse = 1 become tags.
            .AppendWhere("InUse", 1)
            .OrderBy = "Level, ColumnName"
        End With
        Dim fields As Object = conn.Query(qb, DefinitionID, CType(0, EDLQueryOptions), Nothing, -1)

        If (Not fields Is Nothing) Then
            Dim txtPerson As String = CType(env.Term, BaseTerm).String(12, "Person")
            Dim txtManager As String = CType(env.Term, BaseTerm).String(29906, "Manager")

            For i As Integer = 0 To UBound(fields)
                Dim level As String = CType(fields(i, 0), String)
                Dim FieldName As String = CType(fields(i, 1), String)
                ' The term ID from DisplayNameTermID selects the localized text, with the stored
                ' DisplayName as the fallback.
                Dim DisplayName As String = CType(env.Term, BaseTerm).String(CInt(fields(i, 3)), CType(fields(i, 2), String))
                Dim levelName As String
                ' Only level "E" counts as the person; any other value, including a null one,
                ' takes the manager form.
                If (level = "E") Then
                    levelName = txtPerson
                Else 'Manager level.
                    levelName = txtPerson & "(" & txtManager & ")"
                End If
                ' Example with default texts: a manager-level field shown as "Name" gets the
                ' caption "Person(Manager):Name".
                Dim caption As String = levelName & ":" & DisplayName
                ' FieldName is the raw column name with no prefix.
                inventory.EmployeeFields.Add(New TemplateTag(FieldName, caption, caption))
            Next i
        End If
    End Sub

    Private Sub ReadCharts(ByRef inventory As TemplateTagInventory, ByRef conn As EDLConnection, ByRef env As Exact.Core.Environment, DefinitionID As String)
        Dim qb As New QueryBuilder(conn)
        'Load charts.
        With qb
            .AppendSelect("c.Name, c.Description, l.Name as ListName, c.ChartType")
            .From = "RalnoNoDefCharts c"
            ' An inner join: a chart whose ListID matches no list row is not returned.
            .AppendFrom(JoinType.Join, "RalnoNoDefLists l", "l.ID = c.ListID")
            .AppendWhereParameter("c.DefID", 1)
            .AppendOrderBy("c.Name")
        End With
        Dim charts As Object = conn.Query(qb, DefinitionID, CType(0, EDLQueryOptions), Nothing, -1)

        If (Not charts Is Nothing) Then
            For i As Integer = 0 To UBound(charts)
                Dim ChartName As String = CType(charts(i, 0), String)

                ' Example: chart "Sales" gets the tag FieldName "Chart:Sales", with the name also
                ' used as DisplayName and Caption.
                inventory.Charts.Add(New TemplateTagChart With {.Name = ChartName,
                     .Description = CType(charts(i, 1), String),
                     .ListName = CType(charts(i, 2), String),
                     .TypeCaption = ChartTypeCaption(conn, env, charts(i, 3)),
                     .Tag = New TemplateTag("Chart:" & ChartName, ChartName, ChartName)})
            Next i
        End If
    End Sub

    ''' <summary>
    ''' A null chart type gives an empty caption. Otherwise the description row for the stored value
    ''' is looked up in DDTests by table and field name. The result is read as a single row,
    ''' Description at index 0 and TermId at index 1. When no row is found, the raw value's text is
    ''' returned.
    ''' </summary>
    Private Function ChartTypeCaption(ByRef conn As EDLConnection, ByRef env As Exact.Core.Environment, ChartType As Object) As String
        If (ChartType Is Nothing) Then
            ChartTypeCaption = String.Empty
        Else
            Dim qb As New QueryBuilder(conn)
            With qb
                .Top = 1
                .Select = "Description, TermId"
                .From = "DDTests"
                .AppendWhere("TableName", "RalnoNoDefCharts")
                .AppendWhere("FieldName", "ChartType")
                .AppendWhereParameter("DatabaseChar", 1)
            End With

            Dim chart_type As Object = conn.Query(qb, ChartType, CType(32, EDLQueryOptions), Nothing, -1)
            If (chart_type Is Nothing) Then
                ChartTypeCaption = ChartType.ToString()
            Else
                ChartTypeCaption = CType(env.Term, BaseTerm).String(CType(chart_type(1), Integer), CType(chart_type(0), String))
            End If
        End If
    End Function

    Private Function BuildColumnTag(ColumnAlias As String, DataType As Object, BinaryType As Object, BinaryAction As Object, ListName As String) As TemplateTag
        Dim FieldName As String = ColumnAlias

        ' Non-binary columns keep the bare alias. Binary columns with BinaryType "D" become
        ' "Document:" tags, and all other binary columns (including a null BinaryType) become
        ' "Image:" tags.
        If (Not DataType Is Nothing AndAlso DataType = "Byte[]") Then
            If (Not BinaryType Is Nothing AndAlso BinaryType = "D") Then
                ' A document column with a null BinaryAction is still kept; only a set value other
                ' than "I" drops it.
                If (Not BinaryAction Is Nothing AndAlso BinaryAction <> "I") Then
                    Return Nothing
                End If
                FieldName = "Document:" & ColumnAlias
            Else
                FieldName = "Image:" & ColumnAlias
            End If
        End If

        ' Top-level columns show only the alias.
        If (ListName Is Nothing) Then
            Return New TemplateTag(FieldName, ColumnAlias, ColumnAlias)
        End If

        ' Example: a document column "Contract" in list "Orders" gives FieldName
        ' "Document:Contract", DisplayName "Orders:Contract" and Caption "Contract".
        Return New TemplateTag(FieldName, ListName & ":" & ColumnAlias, ColumnAlias)
    End Function
End Module
