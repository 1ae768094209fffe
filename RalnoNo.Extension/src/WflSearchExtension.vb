' Supplies a search page's settings to the search base class and builds the query used when a
' search definition is created. The overridden properties name the query builder and header
' controls, turn off code-behind and request the add-definition button.
' GetQueryBuilderForCreateDefinition starts from a copy of the running search query (qbSearch).
' When the search has columns, it replaces that query's select list with expressions captioned
' through term. SplitColumnName strips any existing alias first so that a new alias can be
' applied.
Imports RalnoNo.General
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Public Class WflSearchExtension
    Inherits SearchExtensionBase
    Public Overrides ReadOnly Property QueryBuilderName As String
        Get
            Return "qb"
        End Get
    End Property
    Public Overrides ReadOnly Property UsesCodeBehind As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property DoAddDefinitionButton As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property HeaderControlName As String
        Get
            Return "hdrSrch"
        End Get
    End Property
    ''' <summary>
    ''' Builds a new builder on the same connection and copies the four clauses from qbSearch, so
    ''' only the new builder's select list is rebuilt below.
    ''' </summary>
    Protected Friend Overrides Function GetQueryBuilderForCreateDefinition() As QueryBuilder
        Dim qb As New QueryBuilder(Me.conn)
        qb.Select = Me.qbSearch.Select
        qb.From = Me.qbSearch.From
        qb.Where = Me.qbSearch.Where
        qb.OrderBy = Me.qbSearch.OrderBy
        ' If search is Nothing, has no column collection or has an empty one, the copied select
        ' list is returned unchanged.
        If (Not Me.search Is Nothing) Then
            If (Not Me.search.Columns Is Nothing) Then
                If Me.search.Columns.Count > 0 Then
                    ' The copied select list is cleared so that only the search columns make it
                    ' up, in the order Values yields them. Columns with a blank ColumnName add
                    ' nothing.
                    qb.Select = ""
                    For Each sc As SearchColumn In Me.search.Columns.Values
                        If Not String.IsNullOrWhiteSpace(sc.ColumnName) Then
                            ' For a single-expression column, its own alias is dropped and the
                            ' constructed caption is used instead, e.g. 'a.Name AS X' becomes
                            ' 'a.Name AS [caption]'.
                            If sc.ColumnCount = 1 Then ' and/or without control
                                Dim csColumnName As String = SplitColumnName(sc.ColumnName)
                                qb.AppendSelect(String.Format("{0} AS [{1}]", csColumnName, Me.term.ConstructTerm(sc.CaptionID, sc.Caption, sc.CaptionSuffixID, sc.CaptionSuffix)))
                            Else ' multiple controlls
                                ' A multi-control column holds one expression per control,
                                ' separated by commas; e.g. 'x.ID AS a, x.Code AS b' gives two
                                ' entries, and the second keeps its leading space.
                                Dim ar As String() = sc.ColumnName.Split(","c)
                                For i As Integer = 0 To UBound(ar)
                                    Dim csColumnName As String = SplitColumnName(ar(i))
                                    ' Every entry but the last is handled by column ID. The last
                                    ' entry gets the caption with the column's own suffix, as in
                                    ' the Else branch.
                                    If i < UBound(ar) Then ' skip last entry, this is the textbox control
                                        Select Case sc.ID
                                            Case "colAccount"
                                                qb.AppendSelect(String.Format("{0} AS [{1}]", csColumnName, Me.term.ConstructTerm(sc.CaptionID, sc.Caption, 0, ":ID")))
                                            ' These IDs reach empty Case blocks, so their leading
                                            ' entries add nothing to the select list.
                                            Case ("colAccountStatus"), ("colAccountType")
                                            Case ("colApprover"), ("colCreator")
                                            Case ("colDocument")
                                            Case ("colItemManager_1"), ("colItemManager_2")
                                            Case ("colModifier")
                                            Case ("colProcessor")
                                            Case ("colPriority")
                                            Case ("colProjectManager")
                                            Case ("colProjectStatus"), ("colProjectType")
                                            Case ("colRealizer")
                                            Case ("colRelatedReq")
                                            Case ("colResource")
                                            Case ("colStatus")
                                            Case ("colRejectedBy")
                                            Case ("colAmountFC")
                                                ' The leading entry is captioned with the 8509 /
                                                ' '-Currency' term added. The realized variant below
                                                ' also keeps the column's own suffix.
                                                qb.AppendSelect(String.Format("{0} AS [{1}]", csColumnName, Me.term.ConstructTerm(sc.CaptionID, sc.Caption, 8509, "-Currency")))
                                            Case ("colAmountFCRealized")
                                                qb.AppendSelect(String.Format("{0} AS [{1}]", csColumnName, Me.term.ConstructTerm(sc.CaptionID, sc.Caption, sc.CaptionSuffixID, sc.CaptionSuffix, 8509, "-Currency")))
                                            Case ("colContactName")
                                                qb.AppendSelect(String.Format("{0} AS [{1}]", csColumnName, Me.term.ConstructTerm(sc.CaptionID, sc.Caption, 0, ":ID")))
                                            Case ("colResellerCurrent"), ("colResellerHistorical")
                                                qb.AppendSelect(String.Format("{0} AS [{1}]", csColumnName, Me.term.ConstructTerm(sc.CaptionID, sc.Caption, sc.CaptionSuffixID, sc.CaptionSuffix, 0, "-ID")))
                                            ' Any other ID adds the bare expression without an
                                            ' alias.
                                            Case Else
                                                qb.AppendSelect(csColumnName)
                                        End Select
                                    Else
                                        ' The last entry, e.g. ' x.Code', is aliased with the
                                        ' caption and the column's own suffix.
                                        qb.AppendSelect(String.Format("{0} AS [{1}]", csColumnName, Me.term.ConstructTerm(sc.CaptionID, sc.Caption, sc.CaptionSuffixID, sc.CaptionSuffix)))
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return qb
    End Function

    ''' <summary>
    ''' Returns the text before the first ' as ', matched case-insensitively, or the whole name if
    ''' there is none; 'a.Name AS Foo' gives 'a.Name'. Everything after the first match is dropped.
    ''' </summary>
    Private Function SplitColumnName(ColumnName As String) As String
        If ColumnName.ToLower.IndexOf(" as ") > -1 Then
            Return ColumnName.Substring(0, ColumnName.ToLower.IndexOf(" as "))
        Else
            Return ColumnName
        End If

    End Function

End Class
