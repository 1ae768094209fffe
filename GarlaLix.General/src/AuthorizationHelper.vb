Imports Exact.Core
Imports Exact.Data

''' <summary>Who may see a request's synchronisation log and its Outlook body.</summary>
Public Module AuthorizationHelper
    ''' <summary>
    ''' An administrator, the request's employee, or an employee with a task in its workflow.
    ''' </summary>
    Public Function MayViewRequestLog(ByRef env As Environment, ByRef conn As EDLConnection, requestID As Object) As Boolean
        If requestID Is Nothing OrElse String.IsNullOrWhiteSpace(CStr(requestID)) Then Return False
        If env.IsAdmin Then Return True
        Return conn.QueryUnsecure("select top 1 1 from Absences a where a.ID = @P1 and (a.EmpID = @P2 or exists(select * from RequestTasks t where t.RequestID = a.ID and t.EmpID = @P2))", New Object() {CStr(requestID), env.ResourceID}, EDLQueryOptions.SingleValue) IsNot Nothing
    End Function
End Module
