''' <summary>
''' Admin-only page that searches stored terms by language, ID and description text, and lists the
''' matches. Every request loads the language dropdown first. A postback then needs a language and
''' at least one filter before SearchLanguages runs. SearchLanguages stores the result array in
''' list.Data, and OnGetData reads it by the Fields positions, so those positions must follow the
''' query's select order.
''' </summary>
Public Class GarlaTorTermsSearch
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Column indexes into the search result, in the same order as SearchLanguages selects them;
    ''' changing either order without the other mixes up the columns.
    ''' </summary>
    Private Enum Fields
        ID
        Description
        Source
        SourceDescription
        SourceTermID
    End Enum

    Protected Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True

        If Not env.IsAdmin Then
            ' Eerst een check of je wel admin bent, zo nee, foutmelding en uit het systeem geschopt.
            AccessDenied()
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Runs before the postback checks, so the dropdown is filled even when validation stops
        ' the search.
        InitLanguages()
        If IsPostBack Then

            If Languages.Value Is Nothing Then
                ErrorMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", cfLanguages.CaptionID, ":" & cfLanguages.Caption))
                Exit Sub
            End If

            ' Either filter is enough; the search is refused only when both ID and text are empty.
            If (SearchID.Value Is Nothing AndAlso SearchTerm.Value Is Nothing) Then
                ErrorMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", csFilter.CaptionID, ":" & csFilter.Caption))
                Exit Sub
            End If
            SearchLanguages()
        End If
    End Sub

    Private Sub InitLanguages()
        Dim query As New Exact.Data.QueryBuilder(conn)
        query.Distinct = True
        query.Select = "l.taalcode, l.oms_org"
        query.From = "GarlaTorExactTerms t"
        query.AppendFrom(Exact.Data.JoinType.Inner, "Taal l", "l.taalcode = t.LanguageCode")
        query.OrderBy = "l.oms_org"
        Dim data As Object = conn.Query(query)
        If data IsNot Nothing Then
            ' The result is a two-dimensional array: column 0 is the language code, column 1 its
            ' description.
            For i As Integer = 0 To UBound(data)
                Languages.ListItems.Add(New Exact.Web.UI.Controls.ListItem(data(i, 0).ToString, data(i, 1).ToString))
            Next

            ' The default is set only on first load, so it does not replace the user's choice on
            ' postback.
            If Not IsPostBack Then
                Languages.ValidationDefault = term.Language
            End If
        End If

    End Sub

    Private Sub SearchLanguages()
        Dim query As New Exact.Data.QueryBuilder(conn)
        Dim Selectparams As New List(Of Object)
        Selectparams.Add(Languages.Value)

        With query
            .Select = String.Concat(
                "t.ID, ",
                "t.Description, ",
                "t.Source, ",
                "dd.Description, ",
                "dd.TermID"
            )
            .From = "GarlaTorExactTerms t"
            .AppendFrom(Exact.Data.JoinType.Inner, "DDTests dd", "dd.TableName = 'GarlaTorExactTerms' and dd.FieldName = 'Source' and dd.DatabaseChar = t.Source")
            ' Parameter 1 is always the language, since it is the first value in Selectparams.
            .AppendWhereParameter("LanguageCode", 1)
            If SearchID.Value IsNot Nothing Then
                Selectparams.Add(SearchID.Value)
                ' Parameter numbers follow Selectparams.Count: with both filters, the ID is 2 and
                ' the text is 3; with text alone, the text is 2.
                .AppendWhereParameter("t.ID", Selectparams.Count)
            End If
            If SearchTerm.Value IsNot Nothing Then
                ' The % on both sides matches descriptions that contain the text anywhere.
                Selectparams.Add("%" & SearchTerm.Value & "%")
                .AppendWhereParameter("t.Description", Exact.Data.Operators.Like, Selectparams.Count)
            End If
            .AppendOrderBy("t.ID")

        End With
        list.Data = conn.Query(query, Selectparams.ToArray)

    End Sub

    Protected Sub OnGetData(sender As Object, e As EventArgs)

        If list.Data IsNot Nothing Then
            With list
                For i As Integer = 0 To UBound(list.Data)
                    .RowStart(i)
                    .RowCell(list.Data(i, Fields.ID), "style=""text-align: right;""")
                    .RowCell(list.Data(i, Fields.Description))
                    .RowCellTerm(list.Data(i, Fields.SourceTermID), list.Data(i, Fields.SourceDescription))
                    .RowEnd()
                Next
            End With
        End If

    End Sub

End Class
