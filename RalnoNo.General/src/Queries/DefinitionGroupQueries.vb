' Loads definition groups from RalnoNoGroups into model objects ordered by DisplayOrder,
' optionally with a constant extra group row and each group's definitions. GetGroupsCommand
' carries the options. GetGroups unions the table query with the constant row, whose ID is the
' empty GUID and whose DisplayOrder is 999999999, then maps each result row by GroupFields
' positions. When definitions are requested, one DefinitionQueries instance and one command are
' reused for all groups, with only GroupID set per group.
Imports Exact.Core
Imports Exact.Data

Namespace Queries
Public Class DefinitionGroupQueries

  Private ReadOnly env As Environment
  Private ReadOnly conn As EDLConnection

#Region "Constructors"

  ''' <summary>Constructor.</summary>
  Public Sub New(ByRef env As Environment)
    Me.env = env
    Me.conn = env.Connection
  End Sub

#End Region 'Constructors

#Region "GetGroupsCommand"

  Public Class GetGroupsCommand
    Public Property IncludeNoGroup As Boolean = False 'Note: no group is sorted last in a union query (ID will be empty for this record, which is how we detect it)
    Public Property IncludeDefinitions As Boolean = False
    Public Property IncludeDefinitions_Dev As Boolean = False
    Public Property IncludeDefinitions_Test As Boolean = False
    Public Property IncludeDefinitions_Released As Boolean = False
    Public Property IncludeDefinitions_Archived As Boolean = False
  End Class

#End Region 'GetGroupsCommand

#Region "Properties"

  ''' <summary>
  ''' Member order must match the column order of both Select lists, because each value is read by
  ''' its enum index.
  ''' </summary>
  Private Enum GroupFields
    ID
    HID
    Title
    TitleTermID
    Description
    DisplayOrder
    Syscreated
    Syscreator
    Sysmodified
    Sysmodifier
    Sysguid
  End Enum


#End Region 'Properties

#Region "Methods"

  Public Function GetGroups() As List(Of Models.DefinitionGroup)
    Return GetGroups(Nothing)
  End Function

  ''' <summary>Get groups.</summary>
  ''' <remarks>Note: pass IncludeNoGroup to get this list as part of the group list (ID will be empty for this record, which is how we detect it).</remarks>
  Public Function GetGroups(cmd As GetGroupsCommand) As List(Of Models.DefinitionGroup)

    ' A Nothing command is treated as all options False.
    If cmd Is Nothing Then cmd = New GetGroupsCommand

    'Get this first in a union query
    Dim qb As New QueryBuilder(conn)
    With qb
      .Select = "ID, HID, Title, TitleTermID, Description, DisplayOrder, Syscreated, Syscreator, Sysmodified, Sysmodifier, Sysguid"
      .From = "RalnoNoGroups"
    End With
    Dim qbNoGroup As New QueryBuilder(conn)
    If cmd.IncludeNoGroup = True Then
      With qbNoGroup
        ' Column count and order must match the table query's Select for the union to line up;
        ' DisplayOrder 999999999 places this row after groups with smaller values.
        .Select = "'" & Guid.Empty.ToString & " ' as ID, 0 as HID, 'Definitions' as Title, 421029 as TitleTermID, NULL as Description, 999999999 as DisplayOrder, getdate() as Syscreated, 0 as Syscreator, getdate() as Sysmodified, 0 as Sysmodifier, newid() as Sysguid"
      End With
    End If

    Dim ub As New UnionBuilder(conn)
    With ub
      .AddQuery(qb)
      If cmd.IncludeNoGroup = True Then .AddQuery(qbNoGroup)
      .AppendSelect("*")
      .FromAlias = "d"
      .OrderBy = "DisplayOrder"
    End With

    Dim values As Object = conn.Query(ub)
    ' No rows gives Nothing rather than an empty list.
    If values Is Nothing Then Return Nothing

    Dim groups As New List(Of Models.DefinitionGroup)

    Dim dq As DefinitionQueries = Nothing
    Dim cmdGetDefinitions As DefinitionQueries.GetDefinitionsCommand = Nothing
    If cmd.IncludeDefinitions = True Then
      dq = New DefinitionQueries(env)
      cmdGetDefinitions = New DefinitionQueries.GetDefinitionsCommand With {
        .Include_Status_Dev = cmd.IncludeDefinitions_Dev,
        .Include_Status_Archived = cmd.IncludeDefinitions_Archived,
        .Include_Status_Released = cmd.IncludeDefinitions_Released,
        .Include_Status_Test = cmd.IncludeDefinitions_Test
      }
    End If

    For i = 0 To UBound(values)

      Dim g As New Models.DefinitionGroup

      ' Guid.Parse throws if the ID text is not in a GUID format.
      g.ID = Guid.Parse(values(i, GroupFields.ID).ToString)
      g.HID = CType(values(i, GroupFields.HID), Integer)
      g.Title = CType(values(i, GroupFields.Title), String)
      g.TitleTermID = CType(values(i, GroupFields.TitleTermID), Integer)
      g.Description = CType(values(i, GroupFields.Description), String)
      g.DisplayOrder = CType(values(i, GroupFields.DisplayOrder), Integer)
      g.Syscreated = CType(values(i, GroupFields.Syscreated), Date)
      g.Syscreator = CType(values(i, GroupFields.Syscreator), Integer)
      g.Sysmodified = CType(values(i, GroupFields.Sysmodified), Date)
      g.Sysmodifier = CType(values(i, GroupFields.Sysmodifier), Integer)
      g.Sysguid = Guid.Parse(values(i, GroupFields.Sysguid).ToString)

      ' Definitions stay Nothing, not an empty list, unless they are requested.
      g.Definitions = Nothing
      If cmd.IncludeDefinitions = True Then
        ' The shared command is overwritten for each group, so GetDefinitions sees only the
        ' current group's ID.
        cmdGetDefinitions.GroupID = g.ID
        g.Definitions = dq.GetDefinitions(cmdGetDefinitions)
      End If

      groups.Add(g)

    Next

    Return groups

  End Function

#End Region 'Methods

End Class
End Namespace
