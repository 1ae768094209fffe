Imports Exact.Core
Imports Exact.Data

Public Module ScriptDisplayOrderQueries

    ''' <summary>
    ''' Moves a section one place up or down among the sections of the same tab on the page: the
    ''' siblings are numbered 1, 2, ... in their shown order (DisplayOrder, Caption) and the section
    ''' changes places with its neighbour. At the top or the bottom nothing moves.
    ''' </summary>
    Public Sub ChangeDisplayOrder(ByRef env As Environment, sectionID As Object, up As Boolean, pageID As Object)
        Dim conn As EDLConnection = env.Connection
        Dim parentID As Object = conn.QueryUnsecure("select ParentSectionID from BribeNoSections where ID = @P1", sectionID)
        Dim ids As Object = conn.QueryUnsecure("select ID from BribeNoSections where ParentSectionID = @P1 and PageID = @P2 order by DisplayOrder, Caption", New Object() {parentID, pageID}, CType(2048, EDLQueryOptions))
        If ids Is Nothing Then Return

        Dim order As New List(Of String)
        For Each id In ids
            order.Add(id.ToString())
        Next
        Dim pos As Integer = order.FindIndex(Function(x) String.Equals(x, sectionID.ToString(), StringComparison.OrdinalIgnoreCase))
        Dim other As Integer = If(up, pos - 1, pos + 1)
        If pos < 0 OrElse other < 0 OrElse other >= order.Count Then Return

        order(pos) = order(other)
        order(other) = sectionID.ToString()
        For i As Integer = 0 To order.Count - 1
            conn.ExecUnsecure("update BribeNoSections set DisplayOrder = @P1 where ID = @P2", New Object() {i + 1, order(i)})
        Next
    End Sub

End Module
