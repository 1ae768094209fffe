' Renders and processes an admin settings page for the QuavaVan solution, covering the solution
' on/off switch, Orbis credentials, up to five n8n connections and a generated SQL install script.
' Page_Load reads the posted Action value and branches into view, edit, auto-postback or save
' handling, and InitUI then sets the buttons and rebuilds the script. Only admins can edit; for
' everyone else the mode is forced to View. Saving runs ValidateSettings first. SaveSettings is
' called only when no errors were collected, and the page then reloads the stored values in
' read-only form.
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports QuavaVan.General.Models
Imports System.Text.RegularExpressions

Partial Class QuavaVanSettings
    Inherits Base

    ''' <summary>
    ''' Set on every request in Page_Load from env.IsAdmin. Every later step reads it, so Page_Load
    ''' must assign it before anything else runs.
    ''' </summary>
    Dim AllowEditSettings As Boolean = False
    ''' <summary>
    ''' Numeric values of these members are round-tripped through the hidden Action field, so
    ''' Page_Load and InitUI compare Action.Value against them on each postback.
    ''' </summary>
    Private Enum PageModes
        View
        Edit
        Save
        EditAutoPostback
    End Enum

    ''' <summary>
    ''' Runs before Page_Load and sets the page-level requirements the Base class enforces for this
    ''' control.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Force Multi-Browser support
        MultiBrowserSupport = True
        'Set the required AppSecurity level
        AppSecurityLevel = 10
        'Set the allowed License type
        AppUserLicenseType = Common.UserLicenseType.All

        ' This Stack is not allowed (and gives errors if used) in the Codeless Web part
        IgnoreCallStack = True
    End Sub

    ''' <summary>
    ''' Chooses what to do from the posted mode. After a successful save the mode is reset to View,
    ''' and after a failed save it is reset to Edit, so the buttons rendered by InitUI match the
    ''' state the user ends up in.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        'do not allow to change the value if we're in view mode
        AllowEditSettings = env.IsAdmin

        ' Non-admins always land in View, whatever mode was posted, so they can never reach the
        ' Save branch.
        If Not AllowEditSettings Then
            Action.Value = PageModes.View
        End If

        hdrProps.InnerHTML = $"<b>{term.String(3823, "Version")}</b>: {General.Settings.GetVersion()}"

        Select Case Action.Value
            Case PageModes.View
                LoadSettings()
                SetReadOnly()

            ' Read-only is cleared before loading, so LoadSettings sees Edit mode and fills the
            ' real Orbis username and password instead of the mask.
            Case PageModes.Edit
                SetReadOnly(False)
                LoadSettings()

            ' Settings are not reloaded here, so the values the user just posted stay in the
            ' fields; only visibility and the protected n8n names are reapplied.
            Case PageModes.EditAutoPostback
                HandleAutoPostback()
                ApplyN8nNameProtection()

            Case PageModes.Save
                If ValidateSettings() Then
                    SaveSettings()
                    Action.Value = PageModes.View
                    LoadSettings()
                    SetReadOnly(True)
                Else
                    SetReadOnly(False)
                    Action.Value = PageModes.Edit
                    ApplyN8nNameProtection()
                End If
        End Select

        ' Runs for every mode after the branch above, including the Save modes that were just
        ' switched to View or Edit.
        InitUI()
    End Sub


    Private Sub InitUI()
        ' The Save case only matters if Action was not changed; Page_Load always resets it to View
        ' or Edit before calling this method.
        Select Case Action.Value
            Case PageModes.View, PageModes.Save
                btnEdit.Visible = AllowEditSettings
                btnSave.Visible = False
            Case PageModes.Edit, PageModes.EditAutoPostback
                btnEdit.Visible = False
                btnSave.Visible = AllowEditSettings
        End Select

        'check license
        General.LicenseHelper.HasValidLicense(env, ErrorMsg)

        ' The install script is rebuilt on every request, so its paths and database name always
        ' reflect the current server.
        InitInstallSQL()

    End Sub

    ''' <summary>
    ''' Initialiseert de SQL-functies die nodig zijn voor de extensie
    ''' </summary>
    Private Sub InitInstallSQL()
        Dim clr As String
        ' sp_configure returns name, minimum, maximum, config_value and run_value, so columns 3
        ' and 4 are the configured and running values. Both must be 1 before the enable statements
        ' are left out.
        Dim result = conn.QueryUnsecure("EXEC sp_configure 'clr enabled';")
        If result IsNot Nothing AndAlso result(0, 3) = 1 AndAlso result(0, 4) = 1 Then
            clr = "-- Common Language Runtime reeds enabled"
        Else
            clr = "-- zet Common Language Runtime functie aan op de server
EXEC sp_configure 'clr enabled', 1;
RECONFIGURE;
GO
"
        End If

        ' Resolves the bin folder one level above this page's folder, and the DLL name is appended
        ' to that path.
        Dim dllPath As String = Server.MapPath(".\..\bin\") 'room for improvement ;-)
        dllPath = IO.Path.Combine(dllPath, "QuavaVan.SQL.dll")

        ' The placeholders are {0} for the CLR enable block, {1} for the database name, and {2}
        ' and {3} for the DLL path. The path is used twice: once to hash the file and once to
        ' create the assembly from it.
        Dim sqlTemplate As String = "{0}

-- Dit is alleen nodig als het inlezen van de Assembly een error geeft
ALTER DATABASE [{1}] SET TRUSTWORTHY ON;

-- Verwijder de DLL als deze al bestaat
if object_id('dbo.fnAlreTorRegexMatch') is not null
	drop function dbo.fnAlreTorRegexMatch
go
if object_id('dbo.fnAlreTorRegexMatches') is not null
	drop function dbo.fnAlreTorRegexMatches
go
if object_id('dbo.fnAlreTorRegexReplace') is not null
	drop function dbo.fnAlreTorRegexReplace
go
if object_id('dbo.fnAlreTorIsValidEmail') is not null
	drop function dbo.fnAlreTorIsValidEmail
go

if exists(SELECT * FROM sys.assemblies WHERE name = 'QuavaVanRegExFunctions')
	DROP ASSEMBLY QuavaVanRegExFunctions
go


-- Vertrouw de DLL
declare @hashbytes varbinary(64)
set @hashbytes = (select HASHBYTES('SHA2_512', BulkColumn) FROM OPENROWSET(BULK N'{2}', SINGLE_BLOB) as bin);

EXEC sp_add_trusted_assembly @hash = @hashbytes, 
                             @description = N'QuavaVan.SQL - Regular Expression functions';
GO

-- Registreer de DLL
CREATE ASSEMBLY QuavaVanRegExFunctions
FROM '{3}'
WITH PERMISSION_SET = SAFE;
GO

-- SQL functies aanmaken
CREATE FUNCTION dbo.fnAlreTorRegexMatch(@input NVARCHAR(MAX), @pattern NVARCHAR(MAX))
RETURNS BIT
AS EXTERNAL NAME QuavaVanRegExFunctions.[QuavaVan.SQL.RegExFunctions].RegexMatch;
GO

CREATE FUNCTION dbo.fnAlreTorRegexMatches(@input NVARCHAR(MAX), @pattern NVARCHAR(MAX))
RETURNS TABLE (MatchValue NVARCHAR(MAX))
AS EXTERNAL NAME QuavaVanRegExFunctions.[QuavaVan.SQL.RegExFunctions].RegexMatches;
GO

CREATE FUNCTION dbo.fnAlreTorRegexReplace(@input NVARCHAR(MAX), @pattern NVARCHAR(MAX), @replacement NVARCHAR(MAX))
RETURNS NVARCHAR(MAX)
AS EXTERNAL NAME QuavaVanRegExFunctions.[QuavaVan.SQL.RegExFunctions].RegexReplace;
GO

CREATE FUNCTION dbo.fnAlreTorIsValidEmail(@input NVARCHAR(MAX))
RETURNS BIT
AS EXTERNAL NAME QuavaVanRegExFunctions.[QuavaVan.SQL.RegExFunctions].ValidateEmail;
GO


-- Controle of de functies goed zijn aangemaakt
SELECT dbo.fnAlreTorRegexMatch('Hallo wereld!', 'wereld'); -- Verwacht resultaat: 1 (True)
SELECT dbo.fnAlreTorRegexMatch('Hallo wereld!', 'regex');  -- Verwacht resultaat: 0 (False)

SELECT * FROM dbo.fnAlreTorRegexMatches('abc123def456', '\d+'); -- Verwacht resultaat twee rijen: 123, 456

SELECT dbo.fnAlreTorRegexReplace('abc123xyz', '\d+', '#'); -- Verwacht resultaat: abc#xyz

SELECT dbo.fnAlreTorIsValidEmail('test@example.com'); -- Verwacht resultaat: Returns 1 (True)
SELECT dbo.fnAlreTorIsValidEmail('invalid-email'); -- Verwacht resultaat: Returns 0 (False)
"

        ' The script is only placed in the ifSQL field for an administrator to run; this page
        ' never executes it.
        ifSQL.Value = String.Format(sqlTemplate,
                                   clr,
                                   conn.Database,
                                   dllPath,
                                   dllPath)
    End Sub


    ''' <summary>
    ''' Called both on auto-postback and at the end of LoadSettings, so the field visibility always
    ''' follows the current value of each toggle.
    ''' </summary>
    Private Sub HandleAutoPostback()
        ShowHideN8nFields()

        If CType(OrbisEnabled.Value, Boolean) Then
            cfOrbisServer.Visible = True
            cfOrbisUser.Visible = True
            cfOrbisPass.Visible = True
        Else
            cfOrbisServer.Visible = False
            cfOrbisUser.Visible = False
            cfOrbisPass.Visible = False
        End If
    End Sub

#Region " n8n verbindingen "

    ' In de invulvelden tonen we een vaste waarde in plaats van de opgeslagen
    ' geheime waarde, zodat die niet in de HTML terechtkomt.
    Private Const N8N_MASK = "**********"

    ' Regex-patroon voor HTTP header-namen: puur letters/cijfers en de tokens
    ' uit RFC 7230 (header-veld-naam) zonder spaties.
    Private Shared ReadOnly HttpHeaderNamePattern As New Regex("^[A-Za-z0-9!#$%&'*+\-.^_`|~]+$")

    ''' <summary>
    ''' Haal de loopende control op aan de hand van de prefix,
    ''' bijvoorbeeld prefix "N8nName" en index 1 bij "N8nName1".
    ''' </summary>
    Private Function N8nControl(Of T As Class)(prefix As String, index As Integer) As T
        ' Builds the control ID by appending the index; prefix "N8nName" with index 3 looks up
        ' "N8nName3". The result is Nothing when the control is missing or has another type, which
        ' callers check before use.
        Return TryCast(Me.Page.FindControl(prefix & index.ToString()), T)
    End Function

    ''' <summary>
    ''' Fills five fixed slots by position: slot N shows the (N-1)th stored connection. With two
    ''' stored connections, slots 3 to 5 are cleared.
    ''' </summary>
    Private Sub LoadN8nSettings()
        N8nEnabled.Value = General.Settings.N8nIntegrationEnabled(env)
        N8nTimeout.Value = General.Settings.GetN8nTimeoutSeconds(env)

        N8nFields.Value = "Per verbinding: naam (vrij te kiezen) · basis-URL · header-naam · header-waarde. " &
        "De header is alleen nodig bij Header Auth in n8n: neem daar de naam en de waarde uit de credential over. " &
        "Geen authenticatie? Laat de header-naam leeg."

        Dim hint As String = "In de verificatie geef je alleen het pad achter de URL op, " &
            "bijvoorbeeld webhook/00000000-0000-0000-0000-000000000000"

        Dim klanten = General.N8nConnectionHelper.GetN8nConnections(env)
        Dim inUse = General.N8nConnectionHelper.GetN8nConnectionsInUse(env)

        ' Builds a suffix of "name (count)" pairs. For example, an in-use map of {Sales: 2}
        ' appends "In gebruik, naam niet te wijzigen: Sales (2)".
        If inUse.Count > 0 Then
            Dim lijst As New List(Of String)
            For Each binding In inUse
                lijst.Add($"{binding.Key} ({binding.Value})")
            Next
            hint &= ". In gebruik, naam niet te wijzigen: " & String.Join(", ", lijst)
        End If

        N8nHelp.Value = hint

        ' alle 5 objecten gebruiken
        For index As Integer = 1 To 5
            Dim nName = Me.N8nControl(Of InputField)("N8nName", index)
            Dim nUrl = Me.N8nControl(Of InputField)("N8nUrl", index)
            Dim nHeadName = Me.N8nControl(Of InputField)("N8nHeaderName", index)
            Dim nHeadValue = Me.N8nControl(Of InputField)("N8nHeaderValue", index)

            ' Slots are skipped only when the name control is missing; the other three controls of
            ' that slot are assumed to exist alongside it.
            If nName IsNot Nothing Then
                If klanten Is Nothing OrElse klanten.Count < index Then
                    nName.Value = ""
                    nUrl.Value = ""
                    nHeadName.Value = ""
                    nHeadValue.Value = ""
                Else
                    Dim klant = klanten(index - 1)
                    nName.Value = klant.Name
                    nUrl.Value = klant.Url
                    nHeadName.Value = klant.HeaderName

                    ' A connection still referenced elsewhere gets a locked name field, so it
                    ' cannot be renamed away from those references.
                    If inUse.ContainsKey(klant.Name) Then
                        nName.ReadOnly = True
                        nName.Enabled = False
                    End If

                    ' A stored header value is never written back to the page. The field shows the
                    ' mask or stays empty, and SaveN8nSettings treats an unchanged mask as "keep
                    ' the stored value".
                    If String.IsNullOrWhiteSpace(klant.HeaderValue) Then
                        nHeadValue.Value = ""
                    Else
                        nHeadValue.Value = N8N_MASK
                    End If
                End If
            End If
        Next
    End Sub

    Private Sub SaveN8nSettings()
        env.Setting(SettingType.Solution, "QuavaVanN8nEnabled") = N8nEnabled.Value

        ' A non-positive result falls back to 30 seconds. For example, "0" or "-5" is stored as
        ' 30, while "45" is stored as 45.
        Dim timeoutSeconds As Integer = Tools.ValidateInt32(N8nTimeout.Value)
        If timeoutSeconds <= 0 Then timeoutSeconds = 30
        env.Setting(SettingType.Solution, "QuavaVanN8nTimeout") = timeoutSeconds

        Dim klanten = General.N8nConnectionHelper.GetN8nConnections(env)
        Dim inUse = General.N8nConnectionHelper.GetN8nConnectionsInUse(env)

        ' The whole connection list is rebuilt from the five slots and replaces the stored list.
        ' Empty slots are dropped, so later connections move up one position at the next load.
        Dim newList As New List(Of N8nConnection)

        For index As Integer = 1 To 5
            Dim nName = Me.N8nControl(Of InputField)("N8nName", index)
            Dim nUrl = Me.N8nControl(Of InputField)("N8nUrl", index)
            Dim nHeadName = Me.N8nControl(Of InputField)("N8nHeaderName", index)
            Dim nHeadValue = Me.N8nControl(Of InputField)("N8nHeaderValue", index)

            If nName IsNot Nothing Then
                Dim naam As String = Trim(nName.Value)

                ' The existing connection is matched by slot position, not by name, matching how
                ' LoadN8nSettings filled the slots.
                Dim bestaand As N8nConnection = Nothing
                If klanten IsNot Nothing AndAlso klanten.Count >= index Then
                    bestaand = klanten(index - 1)
                End If

                ' In gebruik: de naam staat niet in het invulveld, forceer de naam
                If bestaand IsNot Nothing AndAlso inUse.ContainsKey(bestaand.Name) Then
                    naam = bestaand.Name
                End If

                ' Lege slot worden niet opgeslagen
                If String.IsNullOrWhiteSpace(naam) Then Continue For

                ' The URL and header name are taken as posted, trimmed, and are not validated
                ' here; ValidateN8nSettings has already run when this is reached through a save.
                Dim c As New N8nConnection()
                c.Name = naam
                c.Url = Trim(nUrl.Value)
                c.HeaderName = Trim(nHeadName.Value)
                Dim headerValue As String = Trim(nHeadValue.Value)

                ' Het masker is niet gewijzigd: behoud de opgeslagen waarde
                If headerValue = N8N_MASK Then
                    ' An unchanged mask keeps the stored value as it is. The stored value was
                    ' encrypted when it was first saved, so it is not encrypted again.
                    If bestaand IsNot Nothing Then c.HeaderValue = bestaand.HeaderValue

                ElseIf Not String.IsNullOrWhiteSpace(headerValue) Then
                    ' A new value is encrypted before storage. A blank value leaves HeaderValue
                    ' unset, which removes any previously stored header value.
                    c.HeaderValue = General.OrbisHelper.EncryptOrbisValue(headerValue)
                End If

                newList.Add(c)
            End If
        Next

        General.N8nConnectionHelper.SaveN8nConnections(env, newList)
    End Sub

    ''' <summary>
    ''' Geeft een melding aan de beheerder bij het opslaan
    ''' als er een fout is gemaakt.
    ''' </summary>
    Private Sub ValidateN8nSettings()
        ' Adds one message per problem found to ErrorMsg. ValidateSettings then decides whether
        ' saving may go ahead based on the total error count.
        Dim klanten = General.N8nConnectionHelper.GetN8nConnections(env)
        Dim inUse = General.N8nConnectionHelper.GetN8nConnectionsInUse(env)

        For index As Integer = 1 To 5
            Dim nName = Me.N8nControl(Of InputField)("N8nName", index)
            Dim nUrl = Me.N8nControl(Of InputField)("N8nUrl", index)
            Dim nCard = Me.N8nControl(Of CardField)("cfN8nConn", index)

            If nName Is Nothing Then Continue For

            Dim naam As String = Trim(nName.Value)
            Dim url As String = Trim(nUrl.Value)

            Dim bestaand As N8nConnection = Nothing
            If klanten IsNot Nothing AndAlso klanten.Count >= index Then
                bestaand = klanten(index - 1)
            End If

            ' A slot is bound when its stored connection is in use. For such a slot an empty name
            ' falls back to the stored name, and an empty URL is reported separately.
            Dim bind As Boolean = (bestaand IsNot Nothing AndAlso inUse.ContainsKey(bestaand.Name))

            If bind AndAlso naam.Length = 0 Then naam = bestaand.Name

            If bind AndAlso url.Length = 0 Then
                ErrorMsg.Errors.Add($"De verbinding {bestaand.Name} wordt door {inUse(bestaand.Name)} verificatie(s) gebruikt; de URL is verplicht.")

            ElseIf naam.Length <> 0 OrElse url.Length <> 0 Then

                If naam.Length = 0 Then
                    ErrorMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 0, ":" & csN8n.Caption & " " & index.ToString()))
                ElseIf url.Length = 0 Then
                    ErrorMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 0, ":URL " & naam))
                ElseIf Not url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso Not url.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                    nUrl.ValidationError = "De URL moet met http:// of https:// beginnen."
                    ErrorMsg.Errors.Add(term.ConstructTerm(20006, "Invalid", 0, ":URL " & naam) & ": " & nUrl.ValidationError)
                End If

                ValidateN8nHeader(index, naam)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Geeft een melding, of de beheerder vergeten is de header-naam
    ''' op te geven, of daardoor nodeloos een waarde heeft ingevuld
    ''' </summary>
    Private Sub ValidateN8nHeader(index As Integer, connectionName As String)
        Dim nHeadName = Me.N8nControl(Of InputField)("N8nHeaderName", index)
        Dim nHeadValue = Me.N8nControl(Of InputField)("N8nHeaderValue", index)

        If nHeadName Is Nothing OrElse nHeadValue Is Nothing Then Return

        Dim headerName As String = Trim(nHeadName.Value)
        Dim headerValue As String = Trim(nHeadValue.Value)
        ' Falls back to the slot number so that the messages still identify the slot when no name
        ' was entered.
        Dim naam As String = If(connectionName.Length > 0, connectionName, index.ToString())

        ' A header value without a name is an error, while a name without a value is accepted. A
        ' filled name must match the token pattern, so "X-API-Key" passes but "X API Key" fails
        ' because of the spaces.
        If headerName.Length = 0 Then
            If headerValue.Length > 0 Then
                nHeadName.ValidationError = "Vul de naam van de header in, anders wordt de waarde niet meegestuurd."
                ErrorMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", 0, ":Header " & naam) & ": " & nHeadName.ValidationError)
            End If
        ElseIf Not HttpHeaderNamePattern.IsMatch(headerName) Then
            nHeadName.ValidationError = "Een header-naam mag geen spaties bevatten; neem de naam uit de n8n-credential over, bijvoorbeeld X-API-Key."
            ErrorMsg.Errors.Add(term.ConstructTerm(20006, "Invalid", 0, ":Header " & naam) & ": " & nHeadName.ValidationError)
        End If

    End Sub

    ''' <summary>
    '''  Geen hernoemen of verwijderen bij gekoppelde verbindingen,
    '''  daarom set ik de Name-waarde opnieuw.
    ''' </summary>
    Private Sub ApplyN8nNameProtection()
        Dim klanten = General.N8nConnectionHelper.GetN8nConnections(env)
        Dim inUse = General.N8nConnectionHelper.GetN8nConnectionsInUse(env)

        ' Reapplies the same lock as LoadN8nSettings on postbacks that do not reload settings,
        ' forcing the stored name back into the field. This ensures a posted rename or blank value
        ' is not shown as accepted.
        If klanten Is Nothing Then Return

        For index As Integer = 1 To 5
            If klanten.Count < index Then Continue For

            Dim nName = Me.N8nControl(Of InputField)("N8nName", index)
            If nName Is Nothing Then Continue For

            Dim bestaand = klanten(index - 1)
            If inUse.ContainsKey(bestaand.Name) Then
                nName.Value = bestaand.Name
                nName.ReadOnly = True
                nName.Enabled = False
            End If
        Next
    End Sub

    Private Sub ShowHideN8nFields()
        ' The five connection cards and the three general n8n fields all follow the same toggle
        ' value.
        Dim enabled As Boolean = CType(N8nEnabled.Value, Boolean)

        cfN8nTimeout.Visible = enabled
        cfN8nFields.Visible = enabled
        cfN8nHelp.Visible = enabled

        For index As Integer = 1 To 5
            Dim cfConn = Me.N8nControl(Of CardField)("cfN8nConn", index)
            If cfConn IsNot Nothing Then
                cfConn.Visible = enabled
            End If
        Next

    End Sub

#End Region

    Private Sub LoadSettings()
#Disable Warning BC42016 ' Impliciete omzetting van Boolean? naar Boolean.

        ' The Disable control is shown inverted, so it is checked when the solution is not
        ' disabled. SaveSettings inverts it again when storing.
        Disable.Value = Not General.Settings.SolutionDisabled(env)

        OrbisEnabled.Value = General.Settings.OrbisIntegrationEnabled(env)
        Dim info As QuavaVan.Orbis.Models.OrbisConnectionInfo = General.Settings.GetOrbisConnectionInfo(env)

        If info Is Nothing Then
            OrbisServer.Value = ""
            OrbisUser.Value = ""
            OrbisPass.Value = ""
        Else
            OrbisServer.Value = info.Server
            ' In View mode the username and password are replaced with the mask, while the server
            ' is shown as stored.
            If Action.Value = PageModes.View Then
                OrbisUser.Value = N8N_MASK
                OrbisPass.Value = N8N_MASK
            Else
                OrbisUser.Value = info.Username
                OrbisPass.Value = info.Password
            End If
        End If

        ' N8n-verbindingen
        LoadN8nSettings()
        HandleAutoPostback()
#Enable Warning BC42016 ' Impliciete omzetting van Boolean? naar Boolean.
    End Sub

    ''' <summary>
    ''' A blank input is stored as an empty string instead of being encrypted, so an empty setting
    ''' stays recognisably empty.
    ''' </summary>
    Private Function SaveOrbisSetting(settingValue As String) As String
        If String.IsNullOrWhiteSpace(settingValue) Then Return ""
        Return General.OrbisHelper.EncryptOrbisValue(settingValue)
    End Function

#Disable Warning BC42016 ' Impliciete conversie van Boolean? naar Boolean.
    Private Sub SaveSettings()
        With env
            If AllowEditSettings Then
                ' Stored inverted. For example, an unchecked Disable control saves
                ' QuavaVanDisabled as True.
                .Setting(SettingType.Solution, "QuavaVanDisabled") = Not Disable.Value
                .Setting(SettingType.Solution, "QuavaVanOrbisEnabled") = OrbisEnabled.Value

                ' Turning Orbis off clears all three stored credentials rather than keeping them
                ' for later.
                If OrbisEnabled.Value Then
                    .Setting(SettingType.Solution, "QuavaVanOrbisServer") = SaveOrbisSetting(OrbisServer.Value)
                    .Setting(SettingType.Solution, "QuavaVanOrbisUsername") = SaveOrbisSetting(OrbisUser.Value)
                    .Setting(SettingType.Solution, "QuavaVanOrbisPassword") = SaveOrbisSetting(OrbisPass.Value)
                Else
                    .Setting(SettingType.Solution, "QuavaVanOrbisServer") = ""
                    .Setting(SettingType.Solution, "QuavaVanOrbisUsername") = ""
                    .Setting(SettingType.Solution, "QuavaVanOrbisPassword") = ""
                End If

                SaveN8nSettings()
            End If
        End With

        Try
            ' Clears the session after saving, so values cached there are read again on the next
            ' request. Any failure here is ignored, and the save itself has already happened.
            Session.Clear()
        Catch ex As Exception
            ' doen niets
        End Try
    End Sub

#Enable Warning BC42016 ' Implicit conversion from 'Boolean?' to 'Boolean'.


    Private Sub SetReadOnly(Optional bReadOnly As Boolean = True)
        ' Non-admins are always read-only, even when a caller passes False.
        If Not AllowEditSettings Then bReadOnly = True
        Me.ReadOnly = bReadOnly
    End Sub

#Disable Warning BC42016 ' Impliciete conversie van Boolean? naar Boolean.
    Private Function ValidateSettings() As Boolean
        If AllowEditSettings Then

            If OrbisEnabled.Value Then
                ' The error count is captured first, so the connection test runs only when the
                ' three required-field checks added no new errors.
                Dim errors As Integer = ErrorMsg.Errors.Count

                ValidateSetting(cfOrbisServer, OrbisServer)
                ValidateSetting(cfOrbisUser, OrbisUser)
                ValidateSetting(cfOrbisPass, OrbisPass)

                If errors = ErrorMsg.Errors.Count Then
                    Try
                        ' Tests the connection with the values as entered on the page. Any
                        ' failure, including the inner exception message, is attached to the
                        ' server field and also added to the error list.
                        Using orbis As New QuavaVan.Orbis.OrbisHelper(OrbisServer.Value, OrbisUser.Value, OrbisPass.Value)
                            orbis.TestConnection()
                        End Using
                    Catch ex As Exception
                        OrbisServer.ValidationError = ex.Message & ". " & ex.InnerException?.Message
                        ErrorMsg.Errors.Add("Error validating the " & csOrbis.Caption & " connection: " & OrbisServer.ValidationError)
                    End Try
                End If
            End If

            If N8nEnabled.Value Then
                ValidateN8nSettings()
            End If

        End If
        ' Validation applies only to admins. For others the result depends only on errors that
        ' were already collected.
        Return ErrorMsg.Errors.Count = 0
    End Function
#Enable Warning BC42016 ' Implicit conversion from 'Boolean?' to 'Boolean'.

    ''' <summary>
    ''' Marks the control invalid and adds a mandatory-field message built from the card caption.
    ''' When the card has a caption suffix, that suffix is appended to the message as well.
    ''' </summary>
    Private Sub ValidateSetting(cardField As CardField, ByRef inputObject As BaseValidatedControl)
        With inputObject
            ' A Nothing value or an empty or blank string counts as missing.
            If .Value Is Nothing OrElse String.IsNullOrWhiteSpace(.Value.ToString()) Then
                .Valid = False
                If String.IsNullOrWhiteSpace(cardField.CaptionSuffix) Then
                    .ValidationError = term.ConstructTerm(1795, "Mandatory", cardField.CaptionID, ":" & cardField.Caption)
                Else
                    .ValidationError = term.ConstructTerm(1795, "Mandatory", cardField.CaptionID, ":" & cardField.Caption, cardField.CaptionSuffixID, "-" & cardField.CaptionSuffix)
                End If
                ErrorMsg.Errors.Add(.ValidationError)
            End If
        End With
    End Sub

End Class
