Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Xml.Serialization
Imports RalnoNo.Actions
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Page

Public Module ActionHelpers

#Region "Configurable Actions Parameters helpers"

    ' TEMP TEST
    Public Sub Actiontest(ByRef conn As EDLConnection, ByRef env As Environment)
        Dim params As New List(Of ActionParam)

        ' Add parameters for the CRM example action.
        params.Add(New ActionParam With {.Name = "Type", .Value = ActionParam.RequestTypes.ITS_Word, .ParamType = ActionParam.ParamTypes.ConstantValue})
        params.Add(New ActionParam With {.Name = "Description", .Value = "Omschrijving van verzoek", .ParamType = ActionParam.ParamTypes.ConstantValue})
        params.Add(New ActionParam With {.Name = "CustomerID", .Value = "[cmp_wwn]", .ParamType = ActionParam.ParamTypes.FieldCode})
        params.Add(New ActionParam With {.Name = "ProjectNumber", .Value = "[ProjectNumber]", .ParamType = ActionParam.ParamTypes.FieldCode})

        Dim xml = Params2XML(params)
        Dim paramort = XML2Params(xml)
    End Sub

    ''' <summary>
    ''' The serializer is built from the runtime type of params, so a Nothing list throws.
    ''' StringWriter is UTF-16, so the XML declaration says utf-16, and XML2Params reads this form
    ''' back.
    ''' </summary>
    Public Function Params2XML(ByRef params As List(Of ActionParam)) As String
        Dim s As New XmlSerializer(params.[GetType]())

        Dim w As New StringWriter()
        s.Serialize(w, params)
        Dim xml As String = w.ToString()
        w.Close()

        Return xml
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, for null, empty or blank input. XML that is not a
    ''' serialized List(Of ActionParam) makes Deserialize throw.
    ''' </summary>
    Public Function XML2Params(xml As String) As List(Of ActionParam)
        ' Check if xml isn't nothing, empty, or white space.
        If xml Is Nothing OrElse String.IsNullOrEmpty(xml) OrElse String.IsNullOrWhiteSpace(xml) Then
            Return Nothing
        End If

        Dim params As New List(Of ActionParam)
        ' This list is used only for its type; the deserialized list replaces it.
        Dim s As New XmlSerializer(params.[GetType]())

        Dim r As New StringReader(xml)

        params = DirectCast(s.Deserialize(r), List(Of ActionParam))
        r.Close()

        Return params
    End Function

#End Region

#Region "Configurable Actions DLLs helpers"

    ''' <summary>
    ''' One cache for the whole process, keyed "DllFullPath.className". It is only ever added to, and
    ''' each cached instance supplies the type for a new instance for every later caller.
    ''' </summary>
    Private ActionDLLsCache As Dictionary(Of String, IAction) = Nothing
    Private ReadOnly ActionDLLsCacheLock As New Object()

    ''' <summary>
    ''' Lists the DLL's IAction types by translated group title, then by translated action title.
    ''' Returns Nothing when no type implements IAction, and an empty list when such types carry no
    ''' ActionAttribute.
    ''' </summary>
    Public Function LoadActionsFromDLL(ByRef env As Environment, ByVal DllFullPath As String) As SortedList(Of String, AvailableActionGroup)
        Dim theActions As SortedList(Of String, AvailableActionGroup) = Nothing

        Dim Intf As Type = GetType(IAction)
        Dim LoadedAssembly As Assembly = System.Reflection.Assembly.LoadFrom(DllFullPath)
        Dim Filter As TypeFilter = AddressOf IActionFilter

        ' Loop all types of the assembly and ask for the Interface IAction
        For Each Tp As Type In LoadedAssembly.GetTypes
            Dim myIfaces() As Type = Tp.FindInterfaces(Filter, Intf)

            If (myIfaces IsNot Nothing) AndAlso (myIfaces.Length <> 0) Then
                For Each Intface As Type In myIfaces
                    If theActions Is Nothing Then
                        theActions = New SortedList(Of String, AvailableActionGroup)
                    End If

                    ' Only the first ActionAttribute of a type is used, because both paths below
                    ' leave the loop after it.
                    For Each a As ActionAttribute In System.Attribute.GetCustomAttributes(Tp).OfType(Of ActionAttribute)()
                        If (a IsNot Nothing) Then

                            Dim groupKey As String = env.Term.[String](a.GroupTermID, a.Group)

                            If (Not theActions.ContainsKey(groupKey)) Then
                                Dim grp = New AvailableActionGroup()
                                grp.Group = a.Group
                                grp.GroupTermID = a.GroupTermID
                                grp.Actions = New SortedList(Of String, AvailableAction)
                                theActions.Add(groupKey, grp)
                            End If

                            Dim actionKey As String = env.Term.[String](a.TitleTermID, a.Title)
                            ' When two actions share a translated title within one group, the one
                            ' found first in GetTypes order is kept.
                            If theActions(groupKey).Actions.ContainsKey(actionKey) Then
                                ' We must reject this action as it is a duplicate. (No code=code functions)
                                Exit For
                            End If

                            Dim item As New AvailableAction()
                            item.ClassName = Tp.Name
                            item.Title = a.Title
                            item.TitleTermID = a.TitleTermID
                            item.Description = a.Description
                            item.DescriptionTermID = a.DescriptionTermID
                            item.ImplementsSingleDocument = a.ImplementsSingleDocument
                            theActions(groupKey).Actions.Add(actionKey, item)
                            Exit For
                        End If
                    Next
                Next
            End If
        Next

        Return theActions
    End Function

    ''' <summary>
    ''' Load a class library (DLL) and initialize it to return an instance of IAction.
    ''' The DLL should have a IAction instance. Like for example RalnoNo.ActionTest1
    ''' </summary>
    Public Function LoadActionFromDLL(ByRef conn As EDLConnection, ByRef env As Environment, ByVal DllFullPath As String, ByVal className As String, ByRef mergeObject As IMerge) As IAction
        ' The key uses className as passed, while the type match is case-insensitive, so different
        ' casing gives separate cache entries.
        Dim cacheEntryName As String = $"{DllFullPath}.{className}"
        Dim theAction As IAction = Nothing

        ' First check if this action is in the cache and if so, return a new instance of its type.
        ' If it isn't then start the process to get it.
        Dim cachedAction As IAction = Nothing
        SyncLock ActionDLLsCacheLock
            If ActionDLLsCache IsNot Nothing Then
                ActionDLLsCache.TryGetValue(cacheEntryName, cachedAction)
            End If
        End SyncLock
        If cachedAction IsNot Nothing Then
            theAction = DirectCast(Activator.CreateInstance(cachedAction.GetType()), IAction)
            ' ALways reset the Action properties.
            theAction.InitAction(conn, env, mergeObject)
            Return theAction
        End If

        Dim Intf As Type = GetType(IAction)
        Dim LoadedAssembly As Assembly = System.Reflection.Assembly.LoadFrom(DllFullPath)
        Dim Filter As TypeFilter = AddressOf IActionFilter

        ' Loop all types of the assembly and ask for the Interface IAction
        For Each Tp As Type In LoadedAssembly.GetTypes
            If String.Compare(Tp.Name, className, True) = 0 Then

                Dim myIfaces() As Type = Tp.FindInterfaces(Filter, Intf)

                If (myIfaces IsNot Nothing) AndAlso (myIfaces.Length <> 0) Then
                    For Each Intface As Type In myIfaces
                        ' Needs a public parameterless constructor, or CreateInstance throws.
                        theAction = DirectCast(Activator.CreateInstance(Tp), IAction)
                        If theAction IsNot Nothing Then
                            theAction.InitAction(conn, env, mergeObject)
                        End If
                        Exit For
                    Next
                End If
            End If
        Next

        ' When no type matches, Nothing is returned and nothing is cached, so the next call loads
        ' the DLL again.
        If theAction IsNot Nothing Then
            SyncLock ActionDLLsCacheLock
                If ActionDLLsCache Is Nothing Then
                    ActionDLLsCache = New Dictionary(Of String, IAction)
                End If
                If Not ActionDLLsCache.ContainsKey(cacheEntryName) Then
                    ActionDLLsCache.Add(cacheEntryName, theAction)
                End If
            End SyncLock
        End If

        Return theAction
    End Function

    ''' <summary>
    ''' Matches by full type name through ToString, not by type identity.
    ''' </summary>
    Private Function IActionFilter(typeObj As Type, criteriaObj As [Object]) As Boolean
        If typeObj.ToString() = criteriaObj.ToString() Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

End Module
