' Reaches the project search object that a search page holds in its non-public SearchObject field
' and drives it through the same query steps a normal search run takes, so that its query builder
' is filled. If neither of the two button checks reports a click, it returns True at once and
' leaves qbSearch as it was. Otherwise it may first prepare child-project filtering, then runs
' OnQuery and the private BuildQuery with page controls looked up by ID, and finally reads the
' filled builder back into qbSearch. GetQueryBuilderForCreateDefinition hands out only what an
' earlier FindQueryBuilder stored there.
Imports Exact.Project
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports System.Reflection
Imports System.Web.UI
Imports Exact.Data
Imports System.Web
Imports RalnoNo.General
Imports Exact

''' <summary>
''' page, search, qbSearch and the two button-check functions are not declared here and come from
''' outside this class.
''' </summary>
Public Class ProSearchExtension
	Inherits SearchExtensionBase
	
	Public Overrides ReadOnly Property UsesCodeBehind As Boolean
		Get
			Return False
		End Get
	End Property
	
	Public Overrides ReadOnly Property SearchButtonBarName As String
		Get
			Return "sbButton"
		End Get
	End Property
	
	''' <summary>
	''' The same text is used at the end of FindQueryBuilder as the name of the non-public field
	''' read from the ProSearch object, so changing it changes which field is looked up.
	''' </summary>
	Public Overrides ReadOnly Property QueryBuilderName As String
		Get
			Return "qbMain"
		End Get
	End Property
	
	''' <summary>
	''' Returns False when a reflection lookup or cast fails. Returns True when no relevant button
	''' was clicked, or when a QueryBuilder was read from the search object.
	''' </summary>
	Public Overrides Function FindQueryBuilder() As Boolean
		Dim sWorkField As FieldInfo
		sWorkField = Nothing
		' Only a non-public instance field with this exact name on the page's runtime type is
		' found; otherwise GetField returns Nothing.
		sWorkField = page.GetType.GetField("SearchObject", BindingFlags.NonPublic Or BindingFlags.Instance)
		If sWorkField Is Nothing Then
			Return False
		End If
		Dim objProSearch As ProSearch
		' TryCast gives Nothing both when the field is empty and when it holds some other type,
		' and both cases end the method with False.
		objProSearch = TryCast(sWorkField.GetValue(page), ProSearch)
		If objProSearch Is Nothing Then
			Return False
		End If
		Dim UseChildrenSearch As Boolean
		Dim dummyRes As Guid
		Dim dummyRev As Guid
		' The two Guid outputs are thrown away; only the Boolean result matters. OrElse skips the
		' second check when the first already returns True.
		UseChildrenSearch = RalnoNoMergeStartButtonClicked(dummyRes, dummyRev) OrElse RalnoNoGenerateDefinitionButtonClicked()
		' On this path qbSearch is not assigned, so a later GetQueryBuilderForCreateDefinition
		' sees whatever an earlier call left there.
		If Not UseChildrenSearch Then
			Return True
		End If
		Dim cvChildCheckbox As CheckBox
		' Either control may be absent. TryCast then yields Nothing, and the condition below
		' treats a missing control as unchecked.
		cvChildCheckbox = TryCast(page.FindControl("FilterChildren"), CheckBox)
		Dim ChildProj As InputField
		ChildProj = TryCast(page.FindControl("ChildProj"), InputField)
		' Child preparation runs when either control converts to True. CBool throws if a present
		' control's Value cannot be converted to Boolean.
		If (cvChildCheckbox IsNot Nothing AndAlso CBool(cvChildCheckbox.Value)) OrElse (ChildProj IsNot Nothing AndAlso CBool(ChildProj.Value)) Then
			' Arguments are matched by position, so their order has to follow the PrepareChildren
			' signature. Here the second argument is the TableCount list, and SearchResultsList
			' appears near the end. DirectCast passes Nothing through for a missing control but
			' throws if a control exists with a different type.
			objProSearch.PrepareChildren(search, DirectCast(page.FindControl("TableCount"), ListView), DirectCast(page.FindControl("Msg"), BCErrorMessages), DirectCast(page.FindControl("GroupBy"), ComboBox), DirectCast(page.FindControl("scDocs"), SearchColumn), DirectCast(page.FindControl("scReqs"), SearchColumn), DirectCast(page.FindControl("Quick"), InputField), DirectCast(page.FindControl("View"), InputField), page, DirectCast(page.FindControl("QuickSearch"), InputField), DirectCast(page.FindControl("ResID"), InputField), DirectCast(page.FindControl("Children"), InputField), DirectCast(page.FindControl("Requests"), InputField), DirectCast(page.FindControl("scDesc"), SearchColumn), DirectCast(page.FindControl("scStartdate"), SearchColumn), DirectCast(page.FindControl("scAccount"), SearchColumn), DirectCast(page.FindControl("scDivision"), SearchColumn), DirectCast(page.FindControl("scJobgroup"), SearchColumn), DirectCast(page.FindControl("FromMgrRpt"), InputField), DirectCast(page.FindControl("Assortment"), ComboBox), DirectCast(page.FindControl("Manager"), InputField), DirectCast(page.FindControl("Division"), BrowseField), DirectCast(page.FindControl("CostCenter"), BrowseField), DirectCast(page.FindControl("bInvolve"), InputField), DirectCast(page.FindControl("MgrRptGroupBy"), InputField), DirectCast(page.FindControl("Status"), CheckBoxList), DirectCast(page.FindControl("RestrictionField1"), InputField), DirectCast(page.FindControl("RestrictionValue1"), InputField), cvChildCheckbox, ChildProj, DirectCast(page.FindControl("RandomSearch"), InputField), DirectCast(page.FindControl("RandomStart"), ImageButtonList), DirectCast(page.FindControl("ItemAssortment"), InputField), DirectCast(page.FindControl("Description"), InputField), DirectCast(page.FindControl("FilterRemarks"), CheckBox), DirectCast(page.FindControl("DescriptionOperator"), ImageButtonList), DirectCast(page.FindControl("Project"), InputField), DirectCast(page.FindControl("Group"), InputField), DirectCast(page.FindControl("Group2"), InputField), DirectCast(page.FindControl("Group3"), InputField), DirectCast(page.FindControl("Group4"), InputField), DirectCast(page.FindControl("ItemCode"), BrowseField), DirectCast(page.FindControl("CostUnit"), BrowseField), DirectCast(page.FindControl("Jobgroup"), ComboBox), DirectCast(page.FindControl("ProjType"), CheckBoxList), DirectCast(page.FindControl("Security"), InputField), DirectCast(page.FindControl("Resource"), BrowseField), DirectCast(page.FindControl("FromAccount"), InputField), DirectCast(page.FindControl("Customer"), BrowseField), DirectCast(page.FindControl("FromOpportunity"), InputField), DirectCast(page.FindControl("Opportunity"), InputField), DirectCast(page.FindControl("Evaluation"), ComboBox), DirectCast(page.FindControl("Confirmation"), ComboBox), DirectCast(page.FindControl("Proposal"), ComboBox), DirectCast(page.FindControl("PRStartDate"), DateRange), DirectCast(page.FindControl("scProject"), SearchColumn), DirectCast(page.FindControl("scCostcenter"), SearchColumn), DirectCast(page.FindControl("scItem"), SearchColumn), DirectCast(page.FindControl("scParent"), SearchColumn), DirectCast(page.FindControl("scAssortment"), SearchColumn), DirectCast(page.FindControl("scProjectmanager"), SearchColumn), DirectCast(page.FindControl("scAccountmanager"), SearchColumn), DirectCast(page.FindControl("scStatus"), SearchColumn), DirectCast(page.FindControl("scType"), SearchColumn), DirectCast(page.FindControl("SearchResultsList"), ListView), DirectCast(page.FindControl("Address_Continent"), InputField), DirectCast(page.FindControl("Address_Country"), InputField))
		End If
		' This runs on every clicked path, whether or not children were prepared. It takes the
		' same kinds of controls as PrepareChildren, except that SearchResultsList is in second
		' place and there is no TableCount.
		objProSearch.OnQuery(search, DirectCast(page.FindControl("SearchResultsList"), ListView), DirectCast(page.FindControl("Msg"), BCErrorMessages), DirectCast(page.FindControl("GroupBy"), ComboBox), DirectCast(page.FindControl("scDocs"), SearchColumn), DirectCast(page.FindControl("scReqs"), SearchColumn), DirectCast(page.FindControl("Quick"), InputField), DirectCast(page.FindControl("View"), InputField), page, DirectCast(page.FindControl("QuickSearch"), InputField), DirectCast(page.FindControl("ResID"), InputField), DirectCast(page.FindControl("Children"), InputField), DirectCast(page.FindControl("Requests"), InputField), DirectCast(page.FindControl("scDesc"), SearchColumn), DirectCast(page.FindControl("scStartdate"), SearchColumn), DirectCast(page.FindControl("scAccount"), SearchColumn), DirectCast(page.FindControl("scDivision"), SearchColumn), DirectCast(page.FindControl("scJobgroup"), SearchColumn), DirectCast(page.FindControl("FromMgrRpt"), InputField), DirectCast(page.FindControl("Assortment"), ComboBox), DirectCast(page.FindControl("Manager"), InputField), DirectCast(page.FindControl("Division"), BrowseField), DirectCast(page.FindControl("CostCenter"), BrowseField), DirectCast(page.FindControl("bInvolve"), InputField), DirectCast(page.FindControl("MgrRptGroupBy"), InputField), DirectCast(page.FindControl("Status"), CheckBoxList), DirectCast(page.FindControl("RestrictionField1"), InputField), DirectCast(page.FindControl("RestrictionValue1"), InputField), cvChildCheckbox, ChildProj, DirectCast(page.FindControl("RandomSearch"), InputField), DirectCast(page.FindControl("RandomStart"), ImageButtonList), DirectCast(page.FindControl("ItemAssortment"), InputField), DirectCast(page.FindControl("Description"), InputField), DirectCast(page.FindControl("FilterRemarks"), CheckBox), DirectCast(page.FindControl("DescriptionOperator"), ImageButtonList), DirectCast(page.FindControl("Project"), InputField), DirectCast(page.FindControl("Group"), InputField), DirectCast(page.FindControl("Group2"), InputField), DirectCast(page.FindControl("Group3"), InputField), DirectCast(page.FindControl("Group4"), InputField), DirectCast(page.FindControl("ItemCode"), BrowseField), DirectCast(page.FindControl("CostUnit"), BrowseField), DirectCast(page.FindControl("Jobgroup"), ComboBox), DirectCast(page.FindControl("ProjType"), CheckBoxList), DirectCast(page.FindControl("Security"), InputField), DirectCast(page.FindControl("Resource"), BrowseField), DirectCast(page.FindControl("FromAccount"), InputField), DirectCast(page.FindControl("Customer"), BrowseField), DirectCast(page.FindControl("FromOpportunity"), InputField), DirectCast(page.FindControl("Opportunity"), InputField), DirectCast(page.FindControl("Evaluation"), ComboBox), DirectCast(page.FindControl("Confirmation"), ComboBox), DirectCast(page.FindControl("Proposal"), ComboBox), DirectCast(page.FindControl("PRStartDate"), DateRange), DirectCast(page.FindControl("scProject"), SearchColumn), DirectCast(page.FindControl("scCostcenter"), SearchColumn), DirectCast(page.FindControl("scItem"), SearchColumn), DirectCast(page.FindControl("scParent"), SearchColumn), DirectCast(page.FindControl("scAssortment"), SearchColumn), DirectCast(page.FindControl("scProjectmanager"), SearchColumn), DirectCast(page.FindControl("scAccountmanager"), SearchColumn), DirectCast(page.FindControl("scStatus"), SearchColumn), DirectCast(page.FindControl("scType"), SearchColumn), DirectCast(page.FindControl("Address_Continent"), InputField), DirectCast(page.FindControl("Address_Country"), InputField))
		Dim buildMethod As MethodInfo
		' The method is found by name among non-public instance methods. GetMethod throws
		' AmbiguousMatchException if more than one overload with this name exists.
		buildMethod = objProSearch.GetType().GetMethod("BuildQuery", BindingFlags.NonPublic Or BindingFlags.Instance)
		If buildMethod IsNot Nothing Then
			' The arguments are an untyped Object array, so their count and order are checked only
			' at run time. The order differs from OnQuery: GroupBy comes first, and search sits
			' between scProject and scCostcenter. A wrong count or type makes Invoke throw, and an
			' exception inside BuildQuery arrives wrapped in TargetInvocationException.
			buildMethod.Invoke(objProSearch, New Object() {page.FindControl("GroupBy"), page.FindControl("SearchResultsList"), page.FindControl("QuickSearch"), page.FindControl("View"), page.FindControl("ResID"), page.FindControl("Children"), page.FindControl("Requests"), page.FindControl("scDesc"), page.FindControl("scStartdate"), page.FindControl("scAccount"), page.FindControl("scDivision"), page.FindControl("scJobgroup"), page.FindControl("FromMgrRpt"), page.FindControl("Assortment"), page.FindControl("Manager"), page.FindControl("Division"), page.FindControl("CostCenter"), page.FindControl("bInvolve"), page.FindControl("MgrRptGroupBy"), page.FindControl("Status"), page.FindControl("RestrictionField1"), page.FindControl("RestrictionValue1"), page.FindControl("Quick"), cvChildCheckbox, ChildProj, page.FindControl("RandomSearch"), page.FindControl("RandomStart"), page.FindControl("ItemAssortment"), page.FindControl("Description"), page.FindControl("FilterRemarks"), page.FindControl("DescriptionOperator"), page, page.FindControl("Project"), page.FindControl("Group"), page.FindControl("Group2"), page.FindControl("Group3"), page.FindControl("Group4"), page.FindControl("ItemCode"), page.FindControl("CostUnit"), page.FindControl("Jobgroup"), page.FindControl("ProjType"), page.FindControl("Security"), page.FindControl("Resource"), page.FindControl("FromAccount"), page.FindControl("Customer"), page.FindControl("FromOpportunity"), page.FindControl("Opportunity"), page.FindControl("Evaluation"), page.FindControl("Confirmation"), page.FindControl("Proposal"), page.FindControl("PRStartDate"), page.FindControl("scProject"), search, page.FindControl("scCostcenter"), page.FindControl("scItem"), page.FindControl("scParent"), page.FindControl("scAssortment"), page.FindControl("scProjectmanager"), page.FindControl("scAccountmanager"), page.FindControl("scStatus"), page.FindControl("scType"), page.FindControl("Address_Continent"), page.FindControl("Address_Country")})
		Else
			' OnQuery has already run on the search object at this point, and its effects stay
			' even though the method reports failure.
			Return False
		End If
		' The field variable is reused, now to read the builder field named by QueryBuilderName
		' from the search object instead of from the page.
		sWorkField = objProSearch.GetType.GetField(QueryBuilderName, BindingFlags.NonPublic Or BindingFlags.Instance)
		If sWorkField Is Nothing Then
			Return False
		Else
			' qbSearch is overwritten even when the cast yields Nothing, so a failed read clears
			' any builder kept from an earlier call.
			qbSearch = TryCast(sWorkField.GetValue(objProSearch), QueryBuilder)
			Return qbSearch IsNot Nothing
		End If
	End Function
	
	Public Overrides ReadOnly Property DoAddDefinitionButton As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' Does no lookup of its own and returns the builder last stored by FindQueryBuilder, which may
	''' be Nothing.
	''' </summary>
	Protected Friend Overrides Function GetQueryBuilderForCreateDefinition() As QueryBuilder
		Return qbSearch
	End Function

End Class
