' Builds the text of a VB-style macro script from a stored definition, in which each defined
' field, table region and chart becomes a parameterless public Sub that inserts a MERGEFIELD at
' the current selection. GenerateScript checks that the definition exists, then queries its
' columns, lists, list columns, charts and in-use employee fields in turn and appends Subs for the
' result rows to one StringBuilder. A header and a shared helper Sub, which every generated Sub
' calls, come first. The variable part of each Sub name passes through
' ReplaceIllegalCharsFromFunctionName, whose character and keyword lists sit in module fields
' filled on first use.
Imports Exact.Data
Imports Exact.Common

Public Module VBScriptFunctions
    Private Enum EnvVarsColumns
        ResourceID = 0
        UserID = 1
        ReportToID = 2
        Initials = 3
        FirstName = 4
        MiddleName = 5
        LastName = 6
        FullName = 7
        Email = 8
        Phone = 9
        PredDescription = 10
        JobDescription = 11
        Signature = 12
    End Enum

    ''' <summary>
    ''' Reserved words that would clash as generated Sub names; built on the first call to
    ''' ReplaceIllegalCharsFromFunctionName and kept for the module's lifetime.
    ''' </summary>
    Private NotAllowedFunctionNames As List(Of String) = Nothing
    ''' <summary>
    ''' Punctuation that becomes an underscore in a generated name; filled lazily like the keyword
    ''' list, and any character not listed here that is not a letter or digit is dropped.
    ''' </summary>
    Private ReplaceWithUnderscore As List(Of String) = Nothing

    ''' <summary>
    ''' Returns the whole script as one string, with Subs in a fixed order: document start/end,
    ''' plain columns by alias, lists by name, charts by name, then employee fields by level and
    ''' column. Throws when the definition or its columns are missing.
    ''' </summary>
    Public Function GenerateScript(ByRef conn As EDLConnection, ByRef env As Exact.Core.Environment, ByVal DefinitionID As String) As String
        Dim qb As QueryBuilder

        qb = New QueryBuilder(conn)
        With qb
            .Select = "ID"
            .From = "RalnoNoDefs"
            .AppendWhereParameter("ID", EDLDataType.String)
        End With

        ' The definition row is only checked for existence; the ID itself is never read back.
        If conn.Query(qb, DefinitionID, EDLQueryOptions.SingleRow) Is Nothing Then
            Throw New Exception("Definition not found.")
        End If

        With New System.Text.StringBuilder

            ' *** General ***
            qb = New QueryBuilder(conn)
            With qb
                .Select = "Alias, DataType, BinaryType, BinaryAction"
                .From = "RalnoNoDefColumns"
                .AppendWhereParameter("DefID", EDLDataType.String)
                ' Columns whose BinaryType is F, M or E are left out; only those whose IntegerType
                ' is V or null are included.
                .AppendWhere("IsNull(BinaryType, '')", Operators.NotIn_, New String() {"F", "M", "E"})
                .AppendWhere("IsNull(IntegerType, 'V')", "V")
                .OrderBy = "Alias"
            End With
            ' Query results are indexed (row, column) in Select order, so General(Idx, 1) is
            ' DataType and General(Idx, 3) is BinaryAction; Nothing means no rows.
            Dim General As Object = conn.Query(qb, DefinitionID)
            If General Is Nothing Then
                Throw New Exception("Missing columns")
            End If

            .AppendLine("Option Explicit")
            .AppendLine("' Easy WordMerge")
            ' The header carries the current date and time, so two calls for the same definition
            ' never yield identical text.
            .AppendLine("' Generated: " & DateTime.Now.ToLongDateString & " on " & DateTime.Now.ToLongTimeString)
            .AppendLine("")

            ' Generated helper: it inserts a MERGEFIELD named sName, and when a different,
            ' non-empty display name is given it steps back over the closing character, selects
            ' the Len(sName) characters before it and types the display name over them.
            .AppendFormat("Private Sub mEasyWMAddMailmergeField(sName As String, sDisplayName as String, Optional ByVal bCheckSpace As Boolean = True){0}", vbCrLf)
            .AppendFormat("{0}Selection.Fields.Add Range:=Selection.Range, Type:=wdFieldEmpty, Text:=""MERGEFIELD """""" & sName & """"""  "", PreserveFormatting:=True{1}", vbTab, vbCrLf)
            .AppendFormat("{0}If Len(sDisplayName) > 0 And sName <> sDisplayName Then{1}", vbTab, vbCrLf)
            .AppendFormat("{0}{0}Selection.MoveLeft Unit:=wdCharacter, Count:=1{1}", vbTab, vbCrLf)
            .AppendFormat("{0}{0}Selection.MoveLeft Unit:=wdCharacter, Count:=Len(sName), Extend:=wdExtend{1}", vbTab, vbCrLf)
            .AppendFormat("{0}{0}Selection.TypeText Text:=sDisplayName{1}", vbTab, vbCrLf)
            .AppendFormat("{0}End If{1}", vbTab, vbCrLf)
            .AppendLine("End Sub")
            .AppendLine("")

            ' *** Lists ***
            qb = New QueryBuilder(conn)
            With qb
                .Select = "ID, Name, UseNoData"
                .From = "RalnoNoDefLists"
                .AppendWhereParameter("DefID", EDLDataType.String)
                .OrderBy = "Name"
            End With
            Dim Lists As Object = conn.Query(qb, DefinitionID)

            Dim ListQB As New QueryBuilder(conn)
            With ListQB
                .Select = "Alias, DataType, BinaryType, BinaryAction"
                .From = "RalnoNoDefListColumns"
                .AppendWhereParameter("ListID", EDLDataType.String)
                .OrderBy = "Alias"
            End With

            ' AppendFormat returns the same StringBuilder, so the dotted calls inside this With
            ' keep appending to the script being built.
            With .AppendFormat("Public Sub Document_{1}(){0}", vbCrLf, ReplaceIllegalCharsFromFunctionName(env.Term.String(8847, "Start")))
                ' The whole document is wrapped in a table region named Main, with the looked-up
                ' term as its visible label.
                .AppendFormat("{0}Call mEasyWMAddMailmergeField(""TableStart:{3}"", ""{2}"", False){1}", vbTab, vbCrLf, env.Term.String(421033, "Start of document"), "Main")
                .AppendLine("End Sub")
                .AppendLine("")
            End With
            With .AppendFormat("Public Sub Document_{1}(){0}", vbCrLf, ReplaceIllegalCharsFromFunctionName(env.Term.String(8558, "End")))
                .AppendFormat("{0}Call mEasyWMAddMailmergeField(""TableEnd:{3}"", ""{2}"", False){1}", vbTab, vbCrLf, env.Term.String(421034, "End of document"), "Main")
                .AppendLine("End Sub")
                .AppendLine("")
            End With

            ' UBound on the two-dimensional result gives the last row index, so a single row still
            ' yields one pass.
            For Idx As Integer = 0 To UBound(General)
                If Not (General(Idx, 1) = "Byte[]" AndAlso General(Idx, 2) IsNot Nothing AndAlso General(Idx, 2) = "D" AndAlso General(Idx, 3) IsNot Nothing AndAlso General(Idx, 3) <> "I") Then
                    With .AppendFormat("Public Sub {1}(){0}", vbCrLf, ReplaceIllegalCharsFromFunctionName(General(Idx, 0)))
                        ' Binary columns get a Document: or Image: prefix on the field name, while
                        ' the display label stays the bare alias.
                        If General(Idx, 1) = "Byte[]" Then
                            If General(Idx, 2) IsNot Nothing AndAlso General(Idx, 2) = "D" Then
                                .AppendFormat("{0}Call mEasyWMAddMailmergeField(""Document:{2}"", ""{2}""){1}", vbTab, vbCrLf, General(Idx, 0))
                            Else
                                .AppendFormat("{0}Call mEasyWMAddMailmergeField(""Image:{2}"", ""{2}""){1}", vbTab, vbCrLf, General(Idx, 0))

                            End If
                        Else
                            .AppendFormat("{0}Call mEasyWMAddMailmergeField(""{2}"", ""{2}""){1}", vbTab, vbCrLf, General(Idx, 0))
                        End If
                        .AppendLine("End Sub")
                        .AppendLine("")
                    End With
                End If
            Next

            If Lists IsNot Nothing Then
                For Idx As Integer = 0 To UBound(Lists)
                    Dim ListName As String = Lists(Idx, 1)
                    ' When set, each list also gets a second region with a _NoData suffix
                    ' alongside its normal start and end Subs.
                    Dim UseNoData As Boolean = Lists(Idx, 2)
                    ' The same list-column query is reused for every list, with the list ID as its
                    ' parameter; lists without columns get no Subs at all.
                    Dim List As Object = conn.Query(ListQB, Lists(Idx, 0))
                    If List IsNot Nothing Then
                        With .AppendFormat("Public Sub {2}_{1}(){0}", vbCrLf, ReplaceIllegalCharsFromFunctionName(env.Term.String(8847, "Start")), ReplaceIllegalCharsFromFunctionName(ListName))
                            ' The label is "ListName:term", so a list named Orders with the
                            ' default term shows as "Orders:Start".
                            .AppendFormat("{0}Call mEasyWMAddMailmergeField(""TableStart:{3}"", ""{3}:{2}"", False){1}", vbTab, vbCrLf, env.Term.String(8847, "Start"), ListName)
                            .AppendLine("End Sub")
                            .AppendLine("")
                        End With
                        With .AppendFormat("Public Sub {2}_{1}(){0}", vbCrLf, ReplaceIllegalCharsFromFunctionName(env.Term.String(8558, "End")), ReplaceIllegalCharsFromFunctionName(ListName))
                            .AppendFormat("{0}Call mEasyWMAddMailmergeField(""TableEnd:{3}"", ""{3}:{2}"", False){1}", vbTab, vbCrLf, env.Term.String(8558, "End"), ListName)
                            .AppendLine("End Sub")
                            .AppendLine("")
                        End With

                        If UseNoData Then
                            With .AppendFormat("Public Sub {2}_NoData_{1}(){0}", vbCrLf, ReplaceIllegalCharsFromFunctionName(env.Term.String(8847, "Start")), ReplaceIllegalCharsFromFunctionName(ListName))
                                .AppendFormat("{0}Call mEasyWMAddMailmergeField(""TableStart:{3}_NoData"", ""{3} (No data):{2}"", False){1}", vbTab, vbCrLf, env.Term.String(8847, "Start"), ListName)
                                .AppendLine("End Sub")
                                .AppendLine("")
                            End With
                            With .AppendFormat("Public Sub {2}_NoData_{1}(){0}", vbCrLf, ReplaceIllegalCharsFromFunctionName(env.Term.String(8558, "End")), ReplaceIllegalCharsFromFunctionName(ListName))
                                .AppendFormat("{0}Call mEasyWMAddMailmergeField(""TableEnd:{3}_NoData"", ""{3} (No data):{2}"", False){1}", vbTab, vbCrLf, env.Term.String(8558, "End"), ListName)
                                .AppendLine("End Sub")
                                .AppendLine("")
                            End With
                        End If

                        For pIdx As Integer = 0 To UBound(List)
                            ' Each list column becomes ListName_Alias, both parts sanitised, and
                            ' its label is prefixed with the list name in the same way as the
                            ' region labels.
                            With .AppendFormat("Public Sub {2}_{1}(){0}", vbCrLf, ReplaceIllegalCharsFromFunctionName(List(pIdx, 0)), ReplaceIllegalCharsFromFunctionName(ListName))
                                If List(pIdx, 1) = "Byte[]" Then
                                    If List(pIdx, 2) IsNot Nothing AndAlso List(pIdx, 2) = "D" Then
                                        .AppendFormat("{0}Call mEasyWMAddMailmergeField(""Document:{2}"", ""{3}:{2}""){1}", vbTab, vbCrLf, List(pIdx, 0), ListName)
                                    Else
                                        .AppendFormat("{0}Call mEasyWMAddMailmergeField(""Image:{2}"", ""{3}:{2}""){1}", vbTab, vbCrLf, List(pIdx, 0), ListName)
                                    End If
                                Else
                                    .AppendFormat("{0}Call mEasyWMAddMailmergeField(""{2}"", ""{3}:{2}""){1}", vbTab, vbCrLf, List(pIdx, 0), ListName)
                                End If
                                .AppendLine("End Sub")
                                .AppendLine("")
                            End With
                        Next
                    End If
                Next
            End If

            ' *** Charts ***
            qb = New QueryBuilder(conn)
            With qb
                .Select = "Name"
                .From = "RalnoNoDefCharts"
                .AppendWhereParameter("DefID", EDLDataType.String)
                .OrderBy = "Name"
            End With
            Dim Charts As Object = conn.Query(qb, DefinitionID)
            If Charts IsNot Nothing Then
                For chIDx As Integer = 0 To UBound(Charts)
                    ' Charts get a Chart_ Sub prefix and a Chart: field prefix, and skip the
                    ' display-name overwrite because the third helper argument is False.
                    With .AppendFormat("Public Sub Chart_{1}(){0}", vbCrLf, ReplaceIllegalCharsFromFunctionName(Charts(chIDx, 0)))
                        .AppendFormat("{0}Call mEasyWMAddMailmergeField(""Chart:{2}"", ""{2}"", False){1}", vbTab, vbCrLf, Charts(chIDx, 0))
                        .AppendLine("End Sub")
                        .AppendLine("")
                    End With
                Next
            End If

            ' *** Employee Fields ***
            qb = New QueryBuilder(conn)
            With qb
                .Select = "Level, ColumnName, DisplayName, DisplayNameTermID"
                .From = "RalnoNoDefEmployeeFields"
                .AppendWhereParameter("DefID", EDLDataType.String)
                ' Only rows flagged InUse are turned into Subs.
                .AppendWhere("InUse", 1)
                .OrderBy = "Level, ColumnName"
            End With
            Dim EmployeeFields As Object = conn.Query(qb, DefinitionID)
            If EmployeeFields IsNot Nothing Then
                Dim ID, ColName, DispName As String
                Dim TermID As Integer
                Dim Person As String = env.Term.String(12, "Person")
                Dim ReportTo As String = env.Term.String(29906, "Manager")
                For ef As Integer = 0 To UBound(EmployeeFields)
                    ID = EmployeeFields(ef, 0)
                    ColName = EmployeeFields(ef, 1)
                    DispName = EmployeeFields(ef, 2)
                    TermID = EmployeeFields(ef, 3)
                    Dim FnName, FnDispName As String
                    ' The display label comes from the row's TermID, with the stored DispName
                    ' passed as the default text.
                    Dim DisplayName As String = env.Term.String(TermID, DispName)
                    ' A Level value of E names the person's own field; any other level is prefixed
                    ' with both terms, so with the default terms an Email column becomes Sub
                    ' Person_Manager_Email with label "Person(Manager):Email".
                    If ID = "E" Then
                        FnName = Person
                        FnDispName = Person
                    Else
                        FnName = Person & "_" & ReportTo
                        FnDispName = Person & "(" & ReportTo & ")"
                    End If

                    .AppendFormat("Public Sub {1}_{2}(){0}", vbCrLf, ReplaceIllegalCharsFromFunctionName(FnName), ReplaceIllegalCharsFromFunctionName(DisplayName))
                    .AppendFormat("{0}Call mEasyWMAddMailmergeField(""{2}"", ""{3}:{4}""){1}", vbTab, vbCrLf, ColName, FnDispName, DisplayName)
                    .AppendLine("End Sub")
                    .AppendLine("")
                Next
            End If

            ' Returned from inside the With, so the builder's text is the function result.
            Return .ToString()

        End With

    End Function

    ''' <summary>
    ''' Turns free text into an identifier: letters are kept, digits and underscores only after the
    ''' first kept character, listed punctuation becomes an underscore unless nothing is kept yet,
    ''' and everything else is dropped. For "2nd Quarter (Q1)" this yields "nd_Quarter__Q1". An
    ''' empty input returns an empty string, and a null input fails on ToCharArray.
    ''' </summary>
    Private Function ReplaceIllegalCharsFromFunctionName(ByVal sName As String) As String


        If ReplaceWithUnderscore Is Nothing Then
            ReplaceWithUnderscore = New List(Of String) From {"%", " ", "-", "=", "+", "!", "@", "#", "$", "^", "&", "*", "(", ")", "'", """", "\", "|", "?", "/", "<", ">", ".", ","}
        End If

        Dim Result As String = ""
        Dim temp As Integer = 0
        For Each c As Char In sName.ToCharArray
            If Char.IsDigit(c) OrElse Char.IsNumber(c) OrElse c.ToString = "_" Then
                If Result.Length > 0 Then
                    Result &= c.ToString
                End If
            ElseIf Char.IsLetter(c) Then
                Result &= c.ToString
            Else
                If ReplaceWithUnderscore.Contains(c.ToString) AndAlso Result.Length > 0 Then
                    Result &= "_"
                End If
            End If
            temp += 1
        Next

        ' Only one trailing underscore is removed, so "ab.." gives "ab_".
        If Result.EndsWith("_") Then
            Result = Result.Substring(0, Result.Length - 1)
        End If

        Result = Result.Replace(" ", "_")

        If NotAllowedFunctionNames Is Nothing Then
            NotAllowedFunctionNames = New List(Of String) From {"private", "public", "sub", "function", "end", "stop", "type", "dim", "declare", "set", "let", "as", "if", "then", "elseif",
                                                    "select", "case", "string", "in", "integer", "int", "double", "boolean", "null",
                                                    "do", "loop", "for", "next", "each", "while", "wend", "date", "time", "datevalue", "timevalue",
                                                    "day", "month", "year", "weekday", "hour", "minute", "second", "now", "redim", "error",
                                                    "err", "on", "mod", "module", "class", "form", "left", "mid", "right"}
        End If

        ' The keyword check ignores case, so "End" becomes "End_" while "Ending" is left alone.
        If NotAllowedFunctionNames.Contains(Result.ToLower) Then
            Result &= "_"
        End If

        Return Result

    End Function

End Module
