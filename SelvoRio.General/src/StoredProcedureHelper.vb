Imports Exact.Core
Imports QuavaVan.General
Imports QuavaVan.General.Queries
Imports QuavaVan.General.Models

''' <summary>
''' Helper voor stored procedures: ophalen van stored procedures, parameter-
''' informatie en suggesties voor de parameter-invulling.
''' </summary>
Public Class StoredProcedureHelper

    ''' <summary>
    ''' Representeert een enkele stored procedure met (genormaliseerde) parameterlijst.
    ''' </summary>
    Public Class StoredProcedureInfo
        Public Property Name As String
        Public Property Parameters As New List(Of StoredProcedureParamInfo)
    End Class

    ''' <summary>
    ''' Representeert een enkele parameter van een stored procedure.
    ''' </summary>
    Public Class StoredProcedureParamInfo
        Public Property Position As Integer
        Public Property Name As String
        Public Property DataType As String
        Public Property MaximumLength As Integer?
    End Class

    ''' <summary>
    ''' Haalt alle stored procedures (met parameters) op uit de metadata-laag (QuavaVan.General).
    ''' </summary>
    Public Shared Function GetAll(ByRef env As Exact.Core.Environment) As List(Of StoredProcedureInfo)
        Dim result As New List(Of StoredProcedureInfo)

        Using qry As New StoredProcedureQueries(env)
            Dim procs = qry.GetAllStoredProcedures()
            If procs Is Nothing Then Return result
            For Each p In procs
                Dim info As New StoredProcedureInfo With {.Name = p.DisplayName}
                If p.Parameters IsNot Nothing Then
                    ' Sorting by Position keeps the list in call order, whatever order the query
                    ' returns.
                    For Each par In p.Parameters.OrderBy(Function(x) x.Position)
                        info.Parameters.Add(New StoredProcedureParamInfo With {
                            .Position = par.Position,
                            .Name = NormalizeParamName(par.Name),
                            .DataType = par.DataType,
                            .MaximumLength = par.MaximumLength
                        })
                    Next
                End If
                result.Add(info)
            Next
        End Using

        Return result.OrderBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Zoekt een stored procedure op basis van naam. De naam kan gekwalificeerd of niet gekwalificeerd zijn;
    ''' een niet gekwalificeerde naam wordt ook met 'dbo.' ervoor gematcht.
    ''' </summary>
    Public Shared Function Find(procs As IEnumerable(Of StoredProcedureInfo), name As String) As StoredProcedureInfo
        If procs Is Nothing OrElse String.IsNullOrWhiteSpace(name) Then Return Nothing

        ' Removing the brackets lets "[dbo].[MyProc]" match the stored name "dbo.MyProc".
        Dim normalized As String = name.Trim().Replace("[", "").Replace("]", "")
        Dim exact = procs.FirstOrDefault(Function(p) String.Equals(p.Name, normalized, StringComparison.OrdinalIgnoreCase))
        If exact IsNot Nothing Then Return exact

        If normalized.IndexOf("."c) < 0 Then
            Dim withDbo = procs.FirstOrDefault(Function(p) String.Equals(p.Name, "dbo." & normalized, StringComparison.OrdinalIgnoreCase))
            If withDbo IsNot Nothing Then Return withDbo

            ' Falls back to a match in any schema. If several schemas hold the name, the first in
            ' the sequence wins, which is the alphabetical first for GetAll output.
            Return procs.FirstOrDefault(Function(p) p.Name.EndsWith("." & normalized, StringComparison.OrdinalIgnoreCase))
        End If

        ' A qualified name that has no exact match returns Nothing; there is no fallback.
        Return Nothing
    End Function

    ''' <summary>
    ''' Normaliseert een parameter-naam (verwijdert witruimte, zet de prefix @ als de naam niet leeg is).
    ''' </summary>
    Public Shared Function NormalizeParamName(name As String) As String
        ' Nothing and whitespace-only names both become "" with no @ prefix.
        If name Is Nothing Then Return ""
        Dim n As String = name.Trim()
        If n.Length > 0 AndAlso Not n.StartsWith("@") Then
            n = "@" & n
        End If
        Return n
    End Function

    ''' <summary>
    ''' Suggestie van een waarde voor een parameter op basis van diens naam.
    ''' Gerangschikt: @sessionID, @currentUser, dan de eerste id/key-ing die niet eerder toegewezen is.
    ''' </summary>
    Public Shared Function SuggestValue(paramName As String, ByRef keyAssigned As Boolean) As String
        ' Strips surrounding whitespace and the @, then lowercases, so " @SessionID " becomes
        ' "sessionid" for the checks below.
        Dim key As String = NormalizeParamName(paramName).TrimStart("@"c).ToLowerInvariant()
        If key.Length = 0 Then Return ""

        ' The session check runs before the key rule because "sessionid" also ends in "id" and
        ' would otherwise be returned as @_Key.
        If key.EndsWith("sessionid") OrElse key.EndsWith("session_id") OrElse key.EndsWith("session") _
           OrElse key.EndsWith("sessieid") OrElse key = "sessie" Then
            Return "@_SessionID"
        End If

        ' Also runs before the key rule, since "userid", "empid" and "resourceid" end in "id".
        If key.Contains("currentuser") OrElse key.Contains("gebruiker") OrElse key.Contains("uitvoerder") _
           OrElse key = "user" OrElse key = "userid" OrElse key = "resource" OrElse key = "resourceid" _
           OrElse key = "medewerker" OrElse key = "empid" OrElse key = "employeeid" Then
            Return "@_CurrentUser"
        End If

        ' Only the first matching parameter gets @_Key, because keyAssigned stays True for the
        ' caller. Reset it to False before each new procedure.
        If Not keyAssigned AndAlso (key = "id" OrElse key = "key" OrElse key = "sleutel" _
           OrElse key.EndsWith("id") OrElse key.EndsWith("key") OrElse key = "verzoek" OrElse key = "request" _
           OrElse key = "project" OrElse key = "account" OrElse key = "relatie") Then
            keyAssigned = True
            Return "@_Key"
        End If

        Return ""
    End Function

End Class
