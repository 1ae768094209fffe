Imports System.Web
Imports System.Web.SessionState
Imports System.Xml
Imports QuavaVan.General.Models
Imports GarlaTor.General
Imports Exact.Core

''' <summary>
''' Keeps the n8n connection list in a per-company setting and caches it per HTTP session. Every
''' change must go through SaveN8nConnections, which clears that cache.
''' </summary>
Public Module N8nConnectionHelper

    ''' <summary>
    ''' Returns the list of configured n8n connections, stored in a setting with
    ''' code QuavaVanN8nConnections.
    ''' The result is cached in the current HTTP session with key QuavaVanN8nConnectionList.
    ''' (Note: it is good custom to cache process wide parameter information in
    ''' the current HTTP session. This technique is used for other GarlaTor parameters as well.)
    ''' </summary>
    ''' <param name="env">Environment object (needed as parameter for retrieving the setting)</param>
    Public Function GetN8nConnections(ByRef env As Environment) As List(Of N8nConnection)
        ' GarlaTor caches GarlaTor parameters in the HTTP Session.
        ' For QuavaVan, we do the same for parameters from the QuavaVanSettings entity.
        ' Also for handling n8n stuff, for example so we don't have to read from database when
        ' inserting n8n data in menu item layouts
        Dim current As HttpSessionState = Nothing
        ' Without an HttpContext or session, as in batch jobs, nothing is cached and the
        ' setting is read on every call.
        current = System.Web.HttpContext.Current?.Session
        If current IsNot Nothing AndAlso current("QuavaVanN8nConnectionList") IsNot Nothing Then
            Return TryCast(current("QuavaVanN8nConnectionList"), List(Of N8nConnection))
        End If
        Dim connections As New List(Of N8nConnection)()
        ' The setting may come back as an XmlDocument or as a plain value. Both are reduced to
        ' an XML string before parsing.
        Dim rawValue As Object = env.Setting(SettingType.PerCompany, "QuavaVanN8nConnections")
        Dim outerXml As String = ""
        If TypeOf rawValue Is XmlDocument Then
            outerXml = DirectCast(rawValue, XmlDocument).OuterXml
        ElseIf rawValue IsNot Nothing Then
            outerXml = rawValue.ToString()
        End If

        If Not String.IsNullOrWhiteSpace(outerXml) Then
            Try
                ' A parse failure is logged and leaves the list empty. That empty list is
                ' still cached below, so this session sees no connections until
                ' SaveN8nConnections clears the key.
                Dim parsedConnections = Serializers.Xml2Object(Of List(Of N8nConnection))(outerXml)
                If parsedConnections IsNot Nothing Then
                    For Each connection As N8nConnection In parsedConnections
                        ' skip empty entries used as UI placeholders
                        If Not String.IsNullOrWhiteSpace(connection.Name) AndAlso Not String.IsNullOrWhiteSpace(connection.Url) Then
                            connections.Add(connection)
                        End If
                    Next
                End If
            Catch ex As Exception
                env.LogError(HttpContext.Current, $"Error reading n8n connections: {ex.Message}")
            End Try
        End If
        ' An empty result is cached too, so a missing setting is not read again for the rest
        ' of this session.
        If current IsNot Nothing Then
            current("QuavaVanN8nConnectionList") = connections
        End If
        Return connections
    End Function

    ''' <summary>
    ''' Looks up a single n8n connection by name (case-insensitive). Returns Nothing when
    ''' the name is empty or no matching connection exists.
    ''' </summary>
    ''' <param name="env">Environment object (needed as parameter for retrieving the setting)</param>
    ''' <param name="name">Name of the connection to look up</param>
    Public Function GetN8nConnection(ByRef env As Environment, name As String) As N8nConnection

        ' Blank or whitespace-only names never match, even if a stored entry would.
        If String.IsNullOrWhiteSpace(name) Then Return Nothing
        For Each connection As N8nConnection In GetN8nConnections(env)

            ' Only the requested name is trimmed; stored names are compared as saved, ignoring
            ' case. When names repeat, the first match in list order wins.
            If String.Compare(connection.Name, name.Trim(), True) = 0 Then
                Return connection
            End If

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a dictionary of n8n connection names that are currently in use by one
    ''' or more verifications/actions, mapped to the count of usages. The names are stored
    ''' as 'ConnectionName' inside QuavaVanVerifications.ActionData.
    ''' Name comparison is case-insensitive.
    ''' </summary>
    ''' <param name="env">Environment object (needed as parameter for database query for verifications and actions)</param>
    ''' <returns>A dictionary of name --> count of usages</returns>
    Public Function GetN8nConnectionsInUse(ByRef env As Environment) As Dictionary(Of String, Integer)
        ' Keys ignore case and are trimmed below, so "Main" and "main " count under one entry.
        Dim result As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim qry As New Exact.Data.QueryBuilder(env.Connection)
            qry.Select = "v.ActionData"
            qry.From = "QuavaVanVerifications v"
            ' Only verifications with Action value 1 are examined for a connection name.
            qry.AppendWhereParameter("v.Action", 1)
            Dim data As Object = env.Connection.Query(qry, "N")
            If data Is Nothing Then Return result

            ' Each row is parsed in its own Try, so one malformed ActionData does not drop the
            ' counts gathered from the other rows.
            For i As Integer = 0 To UBound(data)
                Dim actiondataString As String = data(i, 0)?.ToString()
                If Not String.IsNullOrWhiteSpace(actiondataString) Then
                    Try
                        Dim actionData As ActionData = Serializers.Xml2Object(Of ActionData)(actiondataString)

                        If actionData Is Nothing OrElse String.IsNullOrWhiteSpace(actionData.ConnectionName) Then
                            Continue For
                        End If

                        Dim key As String = actionData.ConnectionName.Trim()
                        If result.ContainsKey(key) Then
                            result(key) += 1
                        Else
                            result.Add(key, 1)
                        End If
                    Catch ex As Exception
                        ' Something went wrong while reading the part that holds the n8n connection name for this verification/action.
                        ' The result may be flawed, but this function may not be throwing exceptions because
                        ' if it crashes, you can't save existing verifications/actions again and increased risk of normal functioning issues.
                        ' The n8n connection name check only serves the purpose that the connection can't be deleted when
                        ' used by a verification/action.
                    End Try
                End If
            Next
        Catch ex As Exception
            ' A failing query is logged, and whatever was counted so far is returned instead
            ' of throwing.
            env.LogError(HttpContext.Current, $"Error reading n8n connections in use: {ex.Message}")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Serializes the list of n8n connections to xml and saves the
    ''' setting QuavaVanN8nConnections. Also removes the cached list from the session.
    ''' </summary>
    ''' <param name="env">Environment object (needed as parameter for saving the setting)</param>
    ''' <param name="connections">List of n8n connections to save</param>
    Public Sub SaveN8nConnections(ByRef env As Environment, connections As List(Of N8nConnection))
        ' Entries without a name or URL are dropped before saving, the same filter
        ' GetN8nConnections applies when reading.
        Dim cleaned As New List(Of N8nConnection)()
        If connections IsNot Nothing Then
            For Each connection As N8nConnection In connections

                If Not String.IsNullOrWhiteSpace(connection.Name) AndAlso Not String.IsNullOrWhiteSpace(connection.Url) Then
                    cleaned.Add(connection)
                End If

            Next
        End If

        Dim outerXml As String = ""
        ' An empty list is stored as an empty string rather than as XML for an empty list. The
        ' reader treats a blank setting as no connections.
        If cleaned.Count > 0 Then
            outerXml = Serializers.Object2Xml(cleaned, True)
        End If
        env.Setting(SettingType.PerCompany, "QuavaVanN8nConnections") = outerXml

        Dim current As HttpSessionState = Nothing
        current = System.Web.HttpContext.Current?.Session
        ' Dropping the cached list makes the next GetN8nConnections read the newly saved
        ' setting.
        If current IsNot Nothing Then
            current.Remove("QuavaVanN8nConnectionList")
        End If
    End Sub

    ''' <summary>
    ''' Joins the baseUrl with n8n path, handling ending / and start / characters.
    ''' If baseUrl only is needed, give path as empty.
    ''' </summary>
    ''' <param name="baseUrl">n8n base url</param>
    ''' <param name="path">n8n path</param>
    ''' <returns>Combined n8n url</returns>
    Public Function CombineN8nUrl(baseUrl As String, path As String) As String
        ' Example: base "host/" with path "/webhook/abc" gives "host/webhook/abc", and a blank
        ' path gives "host". A blank base with that path gives "/webhook/abc".
        Dim base As String = ""
        If Not String.IsNullOrWhiteSpace(baseUrl) Then
            base = baseUrl.Trim().TrimEnd("/"c)
        End If

        If String.IsNullOrWhiteSpace(path) Then
            Return base
        End If
        Return base & "/" & path.Trim().TrimStart("/"c)
    End Function

End Module
