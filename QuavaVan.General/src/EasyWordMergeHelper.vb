Imports Exact.Core
Imports Exact.Data

''' <summary>
''' Stateless helper pair: GetAvailableMerges lists the merge definitions a caller can run and the
''' parameters each expects, and ExecuteWordMerge runs one of them using the definition ID and
''' parameter IDs that list hands out.
''' </summary>
Public Module EasyWordMergeHelper
    ''' <summary>
    ''' Returns Nothing when the group query yields nothing, but returns an empty list when groups
    ''' exist and none keep a usable definition, so callers must handle both.
    ''' </summary>
    Public Function GetAvailableMerges(ByRef env As Exact.Core.Environment) As List(Of QuavaVan.General.Models.EasyWordMergeGroups)
        Dim qry As New RalnoNo.General.Queries.DefinitionGroupQueries(env)
        ' Asks only for released definitions; dev, test and archived ones are excluded from the
        ' listing.
        Dim lstGroups = qry.GetGroups(New RalnoNo.General.Queries.DefinitionGroupQueries.GetGroupsCommand With {
           .IncludeDefinitions = True,
           .IncludeDefinitions_Dev = False,
           .IncludeDefinitions_Archived = False,
           .IncludeDefinitions_Released = True,
           .IncludeDefinitions_Test = False,
           .IncludeNoGroup = True
       })

        If lstGroups Is Nothing OrElse lstGroups.Count = 0 Then Return Nothing

        Dim lstReturn As New List(Of QuavaVan.General.Models.EasyWordMergeGroups)

        For Each group In lstGroups

            ' Groups without definitions are skipped before any per-definition lookup is done.
            If group.Definitions Is Nothing OrElse group.Definitions.Count = 0 Then Continue For

            ' The description is resolved through env.Term from TitleTermID, with Title passed as
            ' the fallback text.
            Dim tmpGroup As New QuavaVan.General.Models.EasyWordMergeGroups With
                {
                    .Description = env.Term.String(group.TitleTermID, group.Title),
                    .Definitions = New List(Of QuavaVan.General.Models.EasyWordMerge)
                }

            For Each def In group.Definitions
                ' Each definition is loaded again to read its selection fields, so the listing
                ' costs one lookup per definition.
                Dim definitionData = RalnoNo.Merge.DefinitionHelpers.GetDefinition(def.ID, env.Connection, False, False, False)
                ' A definition with no selection fields is left out entirely, so parameterless
                ' definitions never appear in this list.
                If definitionData Is Nothing OrElse definitionData.SelectionFields Is Nothing OrElse definitionData.SelectionFields.Count = 0 Then Continue For

                ' The ID uses the "B" GUID format, braces with hyphens, which Guid.Parse in
                ' ExecuteWordMerge accepts back.
                Dim tmpDefinition As New QuavaVan.General.Models.EasyWordMerge With
                        {
                            .Name = def.Title,
                            .ID = def.ID.ToString("B"),
                            .Parameters = New List(Of Models.EasyWordMergeParameter)
                        }

                For Each field In definitionData.SelectionFields
                    ' Parameter ID is the selection field's ID, the key ExecuteWordMerge looks up
                    ' in its parameters dictionary; order follows SelectionFields, and
                    ' DisplayOrder is only copied into Position, not used for sorting.
                    tmpDefinition.Parameters.Add(New QuavaVan.General.Models.EasyWordMergeParameter With
                                                         {
                                                             .ID = field.ID,
                                                             .Position = field.DisplayOrder,
                                                             .Caption = field.Caption,
                                                             .TermId = field.CaptionID,
                                                             .Topic = field.Topic
                                                         })
                Next

                tmpGroup.Definitions.Add(tmpDefinition)
            Next

            ' Groups whose definitions were all filtered out are dropped.
            If tmpGroup.Definitions.Count > 0 Then
                lstReturn.Add(tmpGroup)
            End If

        Next

        Return lstReturn

    End Function

    ''' <summary>
    ''' Execute EasyWordMerge with the provided parameters
    ''' </summary>
    Public Function ExecuteWordMerge(ByRef env As Exact.Core.Environment, ByVal DefinitionID As String, ByVal parameters As Dictionary(Of String, Object)) As QuavaVan.General.Models.ExecuteTask.Result

        ' A blank ID or an unknown definition yields an ErrorResult instead of an exception; a
        ' non-empty string that is not a GUID makes Guid.Parse throw a FormatException before the
        ' lookup.
        If String.IsNullOrWhiteSpace(DefinitionID) OrElse RalnoNo.Merge.DefinitionHelpers.GetDefinition(Guid.Parse(DefinitionID), env.Connection, False, False, False) Is Nothing Then Return New QuavaVan.General.Models.ExecuteTask.ErrorResult(New List(Of String) From {env.Term.ConstructTerm(20005, "Missing", 421008, ":WordMerge Definition")})

        Dim docGen As New RalnoNo.Merge.DocumentGenerator(env, env.Connection)
        ' The definition is loaded a second time with different flags; the first load above only
        ' checked that it exists.
        Dim definition = RalnoNo.Merge.DefinitionHelpers.GetDefinition(DefinitionID, env.Connection, True, True, False)

        Dim mergeConfiguration As New RalnoNo.Merge.MergeConfiguration With
            {
                .DefinitionID = definition.ID,
                .Format = definition.SelectedOutputFormat
            }

        ' Selection fields
        If definition.SelectionFields IsNot Nothing Then

            ' Loop through any parameters and set them in the mergeconfiguration
            If parameters?.Count > 0 Then
                ' A Nothing dictionary skips the loop because parameters?.Count > 0 evaluates to
                ' Nothing, which If treats as not True.
                For Each field In definition.SelectionFields

                    ' Only keys matching a field ID are applied, placed under the field's
                    ' ColumnName; extra keys are ignored, unmatched fields stay unset, and key
                    ' matching is case-sensitive.
                    If parameters.ContainsKey(field.ID) Then mergeConfiguration.AddSelectionField(field.ColumnName, parameters(field.ID))

                Next
            End If
        End If


        Dim mergeresult = docGen.Generate(definition, mergeConfiguration)

        ' Errors take precedence: any text collected here turns the whole call into an
        ' ErrorResult.
        Dim errors As New Text.StringBuilder
        Dim result As New Text.StringBuilder


        ' Each failure kind is both logged against the current HttpContext and added to errors; a
        ' result value outside these four leaves both builders empty and ends as an OkResult with
        ' empty text.
        If mergeresult.Result = RalnoNo.Merge.MergeResults.Results.NoDefinition Then
            env.LogError(Web.HttpContext.Current, env.Term.ConstructTerm(20005, "Missing", 421008, ":WordMerge Definition"))
            errors.AppendLine(env.Term.ConstructTerm(20005, "Missing", 421008, ":WordMerge Definition"))
        ElseIf mergeresult.Result = RalnoNo.Merge.MergeResults.Results.NoDataFound Then
            env.LogError(Web.HttpContext.Current, env.Term.String(421055, "No data found to generate a document."))
            errors.AppendLine(env.Term.String(421055, "No data found to generate a document."))
        ElseIf mergeresult.Result = RalnoNo.Merge.MergeResults.Results.Errors Then

            ' All merge error lines are joined with line breaks and logged as a single entry.
            Dim strErrors As New Text.StringBuilder
            For Each strError In mergeresult.Errors
                strErrors.AppendLine(strError)
            Next
            env.LogError(Web.HttpContext.Current, strErrors.ToString)
            errors.Append(strErrors)

        ElseIf mergeresult.Result = RalnoNo.Merge.MergeResults.Results.Generated Then

            Dim strMerge As New System.Text.StringBuilder
            ' For example, three generated documents give "3 documents created" under the default
            ' text, followed by a line break.
            strMerge.AppendLine(String.Format(env.Term.String(421259, "{0} documents created"), mergeresult.Documents.Count))
            result.Append(strMerge)
        End If
        ' All error text goes back as one string in a single-item list.
        If errors.Length > 0 Then Return New QuavaVan.General.Models.ExecuteTask.ErrorResult(New List(Of String) From {errors.ToString})

        Return New QuavaVan.General.Models.ExecuteTask.OkResult(result.ToString)

    End Function


End Module
