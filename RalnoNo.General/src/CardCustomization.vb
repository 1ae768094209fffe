' Adds layout and advanced-property customization to a card control, storing the settings in the
' CardSettings table under module "DW". The constructor records the connection, environment,
' controls and column flags, then builds the advanced header and the advanced property columns.
' Card events then read, create or delete settings rows through one shared filter. Rows are keyed
' by module, application, card type, resource and the valued header properties. At render and save
' time, the advanced properties decide each field's visibility and read-only state, and supply the
' mandatory checks.
Imports System.Web
Imports Exact.Web.UI.Controls
Imports Exact.Data
Imports Exact.Core
Imports System.Web.HttpContext

Public Class CardCustomization

    ''' <summary>
    ''' Module key written to Card.Module and used as the first condition of every settings read,
    ''' save and delete.
    ''' </summary>
    Public Const [MODULE] As String = "DW"
    ' Advanced properties
    Private Const ADV_PROP_MANDATORY As String = "Mandatory"
    ''' <summary>
    ''' These names are the keys used both to create the advanced columns and to look up values
    ''' through e.Property in Card_CheckSecurity, so the two uses must stay in step.
    ''' </summary>
    Private Const ADV_PROP_MODE As String = "Mode"
    Private Const ADV_PROP_SECURITY_LEVEL As String = "SecurityLevel"
    Private Const ADV_PROP_FUNCTION_RIGHTS As String = "FunctionRights"

    ''' <summary>
    ''' All columns on maintain level, ShowFunctionRights must be True
    ''' </summary>
    Public Const ADVANCEDPROPERTYCOLUMN_ALL_MAINT As Integer = 15

    ''' <summary>
    ''' All columns on card level, ShowFunctionRights must be False
    ''' </summary>
    Public Const ADVANCEDPROPERTYCOLUMN_ALL_CARD As Integer = 11  ' ADVANCEDPROPERTYCOLUMN_ALL(15) - AdvancedPropertyColumns.FunctionRight(4)

    ' Flags property
    <Flags()> _
    Public Enum AdvancedPropertyColumn
        ''' <summary>
        ''' Values are single bits so they can be combined with Or; for example 11 is 1 + 2 + 8,
        ''' which is every column except FunctionRight (4).
        ''' </summary>
        NotSet = 0
        Mandatory = 1
        Mode = 2
        FunctionRight = 4
        SecurityLevel = 8
    End Enum

    Public Enum Application
        Definition
    End Enum

    ''' <summary>
    ''' The numbers match the values of the Mode combo list items built in InitAdvanced ("2", "1",
    ''' "0"); NotFound is only the starting value when a field has no Mode setting.
    ''' </summary>
    Private Enum PropertyMode
        NotFound = -1
        Hidden = 0
        Show = 1
        Edit = 2
    End Enum

    ''' <summary>
    ''' Set to True in Init and never changed in the shown code, so the read-only branches that test
    ''' it are not taken.
    ''' </summary>
    Private bLayoutRights As Boolean
    Private ApplicationID As Application
    ''' <summary>
    ''' Only Read or Browse is ever stored here; the constructor turns any other action into Read.
    ''' </summary>
    Private DataSourceAction As BCDataSourceAction
    Private conn As EDLConnection
    Private env As Exact.Core.Environment


    ' Class properties
    Private WithEvents Card As CardControl
    Private settingsBuilder As CardSettingsBuilder
    Private WithEvents Tab As CardTabSection
    Private includeAdvancedCustomization As Boolean
    Private Page As Exact.Web.UI.Page.Base
    Private WithEvents bc As BCDataSource
    Private AdvancedPropertyColumns As AdvancedPropertyColumn

    ' Advanced header properties
    Public Structure AdvancedHeaderProperty
        Public Name As Object
        Public Caption As Object
        Public Value As Object
        Public Description As Object
    End Structure
    ''' <summary>
    ''' Optional list passed to the constructor; when it has entries it adds a header row to the
    ''' card and, through its valued entries, narrows every settings query.
    ''' </summary>
    Private AdvancedHeaderProperties As List(Of AdvancedHeaderProperty)
    ''' <summary>
    ''' Counts the header properties that have a Value; it is filled in Init and then gates the
    ''' Parameter_n conditions in the query, delete and save parameter code.
    ''' </summary>
    Private AdvancedHeaderPropertiesValueCount As Integer = 0
    Private _CardAdvanceHeader As CardAdvanceHeader = Nothing

    ''' <summary>
    ''' New method of card customization with separate settings for card layout and card advanced properties
    ''' Constructor
    ''' <example>cCardCustomization = New CardCustomization(ref conn, ref env, ref wdgMain, ref CardTabSec1, CardCustomization.Application.Definition, BCDataSourceAction.New, False)</example>
    ''' </summary>
    ''' <param name="conn">connection object</param>
    ''' <param name="env">environment object</param>
    ''' <param name="ApplicationID">application ID object</param>
    ''' <param name="Card">CardControl object</param>
    Public Sub New(ByRef conn As EDLConnection, ByRef env As Exact.Core.Environment, _
        ByRef Card As CardControl, _
        ByRef Tab As CardTabSection, _
        ByVal ApplicationID As Application, _
        ByVal DataSourceAction As BCDataSourceAction, _
        ByVal InclAdvancedCustomization As Boolean, _
        ByRef Page As Exact.Web.UI.Page.Base, _
        ByRef bc As BCDataSource, _
        ByVal AdvancedPropertyColumns As AdvancedPropertyColumn, _
        Optional ByVal AdvancedHeaderProperties As List(Of AdvancedHeaderProperty) = Nothing)

        ' The Page and data source are stored before the check below, because advanced
        ' customization is switched off when either is missing.
        Me.conn = conn
        Me.env = env
        Me.includeAdvancedCustomization = InclAdvancedCustomization
        Me.Page = Page
        Me.bc = bc
        If UseAdvancedCustomization Then
            If Me.Page Is Nothing OrElse Me.bc Is Nothing Then
                includeAdvancedCustomization = False
            End If
        End If
        Me.AdvancedPropertyColumns = AdvancedPropertyColumns

        Me.Card = Card
        Me.Tab = Tab
        Me.ApplicationID = ApplicationID
        ' Any action other than Read or Browse is stored as Read; for example
        ' BCDataSourceAction.New becomes Read, so CurrentCardType gives Maintain.
        If (DataSourceAction <> BCDataSourceAction.Read And DataSourceAction <> BCDataSourceAction.Browse) Then
            DataSourceAction = BCDataSourceAction.Read
        End If
        Me.DataSourceAction = DataSourceAction

        Me.AdvancedHeaderProperties = AdvancedHeaderProperties

        ' Init runs last because it reads the card, the header property list and the column flags
        ' set above.
        Init()
    End Sub

    Private Sub Init()
        ' setting Card properties
        bLayoutRights = True
        ' bLayoutRights was just set to True, so this branch is not taken.
        If (Not bLayoutRights) Then
            Card.CustomizeReadOnly = True
        End If

        Card.Customizable = True
        Card.Module = [MODULE]

        'This must be the same as in the ReadUserLayout function
        Card.LayoutTemplates.Add(New ListItem(2, "Resource", 12))
        Card.LayoutTemplates.Add(New ListItem(0, "Corporate", 30798))

        ' The header row is built only when header properties were given, and it also creates the
        ' advanced header that InitAdvanced would otherwise create.
        If Not Me.AdvancedHeaderProperties Is Nothing AndAlso Me.AdvancedHeaderProperties.Count > 0 Then
            CreateAdvancedHeader()
            Dim crp As New CardRow() With {.ID = "crCustomHeader"}
            Dim ch As New CardColumn() With {.ID = "ccCustomHeader"}
            Dim s As New CardSection() With {.ID = "csCustomHeader"}
            For Each prop In Me.AdvancedHeaderProperties
                Dim cf As New CardField() With {.ID = "cfCH" & prop.Name}
                With cf
                    .Caption = prop.Caption
                    .CaptionID = 0

                    ' A property without a Value is shown as a caption-only Literal and takes no
                    ' part in the settings filter; one with a Value is counted and shown as a
                    ' read-only input holding its Description.
                    If prop.Value Is Nothing Then
                        Dim l As New Literal() With {.ID = "CH" & prop.Name}
                        l.Caption = prop.Description
                        .Controls.Add(l)
                    Else
                        AdvancedHeaderPropertiesValueCount += 1
                        Dim f As New InputField() With {.ID = "CH" & prop.Name}
                        f.Value = prop.Description
                        f.ReadOnly = True
                        .Controls.Add(f)
                    End If
                End With
                s.Controls.Add(cf)
            Next
            ch.Controls.Add(s)
            crp.Controls.Add(ch)
            ' The row is added to the header created just above, so CreateAdvancedHeader must run
            ' before this line.
            _CardAdvanceHeader.Controls.Add(crp)
        End If

        ' Init advanced tabs
        InitAdvanced()
    End Sub
    ''' <summary>
    ''' Creates the advanced header at most once and adds it to the card; Init and InitAdvanced can
    ''' both call it without producing a second header.
    ''' </summary>
    Private Sub CreateAdvancedHeader()
        If _CardAdvanceHeader Is Nothing Then
            _CardAdvanceHeader = New CardAdvanceHeader() With {.ID = "CardAdvance"}
            With _CardAdvanceHeader
                .ButtonCustomize = True
                .ButtonAdvanced = True
            End With

            Card.Controls.Add(_CardAdvanceHeader)
        End If
    End Sub
    ''' <summary>
    ''' Adds up to four advanced columns in a fixed order (Mandatory, Mode, Security level, Function
    ''' rights), each only when its flag is set; nothing is added when advanced customization is
    ''' off.
    ''' </summary>
    Private Sub InitAdvanced()
        If UseAdvancedCustomization Then
            CreateAdvancedHeader()

            '
            ' Mandatory
            '
            If ShowMandatory Then
                Dim colMan As New CardAdvanceProperty() With {.ID = "colMandatory"}
                With colMan
                    .Name = ADV_PROP_MANDATORY
                    .ReadOnly = Card.CustomizeReadOnly
                    .Caption = ADV_PROP_MANDATORY
                    .CaptionID = 1795
                    .DataType = CardSettingPropertyType.dtBoolean
                    .Type = CardAdvancePropertyType.ctCheckBox
                    If ShowMode OrElse ShowFunctionRights OrElse ShowSecurityLevel Then
                        ' A column gets a 10% width only when a later column is also shown, so the
                        ' last shown column keeps the control's default width.
                        .Width = "10%"
                    End If
                End With

                Card.AdvanceHeader.AdvanceProperties.Add(colMan)
            End If

            '
            ' Mode
            '
            If ShowMode Then
                Dim colMode As New CardAdvanceProperty() With {.ID = "colMode"}
                With colMode
                    .Name = ADV_PROP_MODE
                    .ReadOnly = Card.CustomizeReadOnly
                    .Caption = ADV_PROP_MODE
                    .CaptionID = 6250
                    .DataType = CardSettingPropertyType.dtInteger
                    .Type = CardAdvancePropertyType.ctComboBox
                    If ShowFunctionRights OrElse ShowSecurityLevel Then
                        .Width = "10%"
                    End If

                    ' Edit is offered only when the Mandatory column is shown; otherwise a field
                    ' can only be set to Show or Hidden.
                    If ShowMandatory Then
                        .ListItems.Add(New ListItem("2", "Edit", 25319))
                    End If
                    .ListItems.Add(New ListItem("1", "Show", 8804))
                    .ListItems.Add(New ListItem("0", "Hidden", 14784))
                End With

                Card.AdvanceHeader.AdvanceProperties.Add(colMode)
            End If

            '
            ' Security Level
            '
            If ShowSecurityLevel Then
                Dim colSecurityLevel As New CardAdvanceProperty() With {.ID = "colSecurityLevel"}
                With colSecurityLevel
                    .Name = ADV_PROP_SECURITY_LEVEL
                    .ReadOnly = Card.CustomizeReadOnly
                    .Caption = "Security level"
                    .CaptionID = 209
                    .DataType = CardSettingPropertyType.dtInteger
                    .Type = CardAdvancePropertyType.ctComboBox
                    If ShowFunctionRights Then
                        .Width = "10%"
                    End If
                End With

                Card.AdvanceHeader.AdvanceProperties.Add(colSecurityLevel)
            End If

            '
            ' Function rights
            '
            If ShowFunctionRights Then
                Dim colFunctionRights As New CardAdvanceProperty() With {.ID = "colFunctionRights"}
                With colFunctionRights
                    .Name = ADV_PROP_FUNCTION_RIGHTS
                    .ReadOnly = Card.CustomizeReadOnly
                    .Caption = "Function rights"
                    .CaptionID = 6172
                    .DataType = CardSettingPropertyType.dtInteger
                    .Type = CardAdvancePropertyType.ctComboBox
                    ' Function rights are picked through the FunctionPoints browser, and the
                    ' chosen ID is described by looking it up in BacoFunctions with the @P1
                    ' parameter.
                    .BrowserName = "FunctionPoints"
                    .BrowserResultColumns = "BacoFunctions.ID,BacoFunctions.Description"
                    .RefSQL = "SELECT Description FROM BacoFunctions WHERE ID=@P1"
                End With

                Card.AdvanceHeader.AdvanceProperties.Add(colFunctionRights)
            End If

            ' Set mandatory property name
            ' Must be one of the CardAdvanceProperty.Name else it will show a Field not found error
            Dim fi As Reflection.FieldInfo = _CardAdvanceHeader.GetType.GetField("_mdtPropertyName", Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
            ' The header type must have a non-public instance field named _mdtPropertyName. If it
            ' does not, GetField returns Nothing and SetValue throws. When the Mandatory column is
            ' hidden, an empty name is written.
            If ShowMandatory Then
                fi.SetValue(_CardAdvanceHeader, ADV_PROP_MANDATORY)
            Else
                fi.SetValue(_CardAdvanceHeader, "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' False when the caller asked for no advanced customization, or when the Page or data source
    ''' passed to the constructor was Nothing.
    ''' </summary>
    Private ReadOnly Property UseAdvancedCustomization() As Boolean
        Get
            Return includeAdvancedCustomization
        End Get
    End Property

    ''' <summary>
    ''' The card type is part of every settings key, so Browse cards (Lookup) and all other cards
    ''' (Maintain) keep separate settings.
    ''' </summary>
    Private ReadOnly Property CurrentCardType As CardType
        Get
            If Me.DataSourceAction = BCDataSourceAction.Browse Then
                Return CardType.Lookup
            Else
                Return CardType.Maintain
            End If
        End Get
    End Property

    Public ReadOnly Property IsCustomize() As Boolean
        Get
            ' True for any action except Retrieve, Print, CancelCustomize, CustomizeAdvanced and
            ' FieldChanged; it is stricter than InCustomizeMode, which also excludes only
            ' Retrieve, Print and CancelCustomize.
            Return ((Card.Action <> CardAction.Retrieve) AndAlso _
               (Card.Action <> CardAction.Print) AndAlso _
               (Card.Action <> CardAction.CancelCustomize) AndAlso _
               (Card.Action <> CardAction.CustomizeAdvanced) AndAlso _
               (Card.Action <> CardAction.FieldChanged))
        End Get

    End Property

    Public ReadOnly Property IsCustomizeAdvanced() As Boolean
        Get
            ' Same action test as InCustomizeAdvancedMode, but always False when advanced
            ' customization is off.
            If UseAdvancedCustomization Then
                Return Card.Action = CardAction.CustomizeAdvanced OrElse _
                       Card.Action = CardAction.FieldChanged OrElse _
                       Card.Action = CardAction.SaveAdvancedCustomize
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ShowMandatory() As Boolean
        Get
            If UseAdvancedCustomization Then
                ' Bit test on the column flags; for example with 11 (Mandatory, Mode,
                ' SecurityLevel), 11 And 1 = 1 gives True, while ShowFunctionRights computes 11
                ' And 4 = 0 and gives False.
                Return (Me.AdvancedPropertyColumns And AdvancedPropertyColumn.Mandatory) = AdvancedPropertyColumn.Mandatory
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ShowMode() As Boolean
        Get
            If UseAdvancedCustomization Then
                Return (Me.AdvancedPropertyColumns And AdvancedPropertyColumn.Mode) = AdvancedPropertyColumn.Mode
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ShowSecurityLevel() As Boolean
        Get
            If UseAdvancedCustomization Then
                Return (Me.AdvancedPropertyColumns And AdvancedPropertyColumn.SecurityLevel) = AdvancedPropertyColumn.SecurityLevel
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ShowFunctionRights() As Boolean
        Get
            If UseAdvancedCustomization Then
                Return (Me.AdvancedPropertyColumns And AdvancedPropertyColumn.FunctionRight) = AdvancedPropertyColumn.FunctionRight
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Handles layout loading for both the card and its tab section. The Card_template request
    ''' value picks the resource or corporate template; if it is missing or cannot be converted,
    ''' LoadDefaultLayout runs.
    ''' </summary>
    Private Sub Card_LoadLayout(ByVal sender As Object, ByVal e As Exact.Web.UI.Controls.CardLayoutEventArgs) Handles Card.LoadLayout, Tab.LoadTabSettings
        ' Setting card layout settings.
        settingsBuilder = e.SettingsBuilder
        e.SettingsBuilder.ApplicationID = ApplicationID

        If Not bLayoutRights Then
            Card.CustomizeReadOnly = True
        End If

        Dim template As SettingType

        If current.Request("Card_template") Is Nothing Then
            LoadDefaultLayout(e.SettingsBuilder)
            Exit Sub
        Else
            Try
                ' The request string is converted implicitly to SettingType; a value that cannot
                ' be converted throws and falls back to the default layout.
                template = current.Request("Card_template")
            Catch exc As Exception
                LoadDefaultLayout(e.SettingsBuilder)
                Exit Sub
            End Try
        End If

        If template = SettingType.Resource Then
            Card.CustomizeReadOnly = False

            ' When no user layout exists, a Customize action saves the current builder state as a
            ' new user layout. Otherwise the corporate layout is read or created.
            If Not ReadUserLayout(e.SettingsBuilder) Then
                ' No user settings found => Create new one using corporate settings or else default settings.
                If Card.Action = CardAction.Customize Then
                    SaveUserLayout(e.SettingsBuilder)
                Else

                    If Not ReadCorporateLayout(e.SettingsBuilder) Then
                        SaveCorporateLayout(e.SettingsBuilder)
                    End If
                    ' Set after the corporate read or save, both of which set the template to 0,
                    ' so the card stays on the resource template.
                    Card.CurrentTemplate = SettingType.Resource
                End If
            End If

        ElseIf template = SettingType.Corporate Then
            ' Try loading corporate settings. If they do not exist, create them using default settings.
            If Not ReadCorporateLayout(e.SettingsBuilder) Then
                SaveCorporateLayout(e.SettingsBuilder)
            End If
        End If
    End Sub

    ''' <summary>
    ''' On CancelCustomize, the advanced settings for the current template are deleted and the
    ''' builder is saved again as corporate settings. Otherwise the advanced settings are read, and
    ''' a missing row is created only while an advanced customize action is in progress.
    ''' </summary>
    Private Sub Card_LoadAdvance(ByVal sender As Object, ByVal e As Exact.Web.UI.Controls.CardAdvanceEventArgs) Handles Card.LoadAdvance
        ' Setting card layout settings.
        e.SettingsBuilder.ApplicationID = ApplicationID

        ' Settings layout when advanced properties are delete.
        If Card.Action = CardAction.CancelCustomize Then
            DeleteCardLayout(Card.CurrentTemplate, CardSettingType.Advance)
            SaveCorporateLayout(e.SettingsBuilder)

        Else
            If Not ReadAdvancedCorporateLayout(e) Then
                ' No setting found => Create new one using corporate settings.
                If IsCustomizeAdvanced Then
                    SaveCorporateLayout(e.SettingsBuilder)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Retrieve cardsettings of type advanced using advanced property columns.
    ''' </summary>
    ''' <param name="e">object of type CardAdvanceEventArgs.</param>
    ''' <returns>Return true if there is advanced setting else false.</returns>
    Private Function ReadAdvancedCorporateLayout(ByRef e As Exact.Web.UI.Controls.CardAdvanceEventArgs) As Boolean
        Dim sb As CardSettingsBuilder = e.SettingsBuilder
        sb.ApplicationID = ApplicationID
        ' Passing Nothing as the resource makes the filter use ResourceID 0, so only corporate
        ' advanced settings are read.
        sb.Where = AndBuilderForCardSettings(CardSettingType.Advance, Nothing)

        Return sb.Read

    End Function

    ''' <summary>
    '''  First tries to read cardsettings of type layout first which is created by user if it can't be found then around reads cardsettings of type corporate.
    ''' </summary>
    ''' <param name="sb">Card settings object.</param>
    Private Sub LoadDefaultLayout(ByRef sb As Exact.Web.UI.Controls.CardSettingsBuilder)
        sb.ApplicationID = ApplicationID

        ' The user layout is tried first and the corporate one second; a new corporate layout is
        ' saved only when both reads fail.
        If Not ReadUserLayout(sb) AndAlso Not ReadCorporateLayout(sb) Then
            SaveCorporateLayout(sb)
        End If

        ' Template 2 is left only by a successful ReadUserLayout, because a failed user read goes
        ' on to ReadCorporateLayout, which sets 0.
        If Card.CustomizeReadOnly AndAlso Card.CurrentTemplate = 2 Then Card.CustomizeReadOnly = False
    End Sub

    ''' <summary>
    ''' Retrieves cardsettings of type corporate.
    ''' </summary>
    ''' <param name="sb">Card setting object.</param>
    ''' <returns>Returns an True if the cardsettings of type corporate exists.</returns>
    Private Function ReadCorporateLayout(ByRef sb As Exact.Web.UI.Controls.CardSettingsBuilder) As Boolean
        ' Try to read corporate settings
        With sb
            .ApplicationID = ApplicationID
            .Where = AndBuilderForCardSettings(CardSettingType.Layout, Nothing)
            ' The template is set before Read, so it is 0 even when no corporate row is found.
            Card.CurrentTemplate = 0
            Return .Read
        End With
    End Function

    ''' <summary>
    ''' Retrieves cardsettings of type layout which is created by user.
    ''' </summary>
    ''' <param name="sb">Card setting object.</param>
    ''' <returns>Returns an True if the cardsettings of type layout exists created by user.</returns>
    Private Function ReadUserLayout(ByRef sb As Exact.Web.UI.Controls.CardSettingsBuilder) As Boolean
        ' Try to read user settings
        With sb
            .ApplicationID = ApplicationID
            .Where = AndBuilderForCardSettings(CardSettingType.Layout, env.ResourceID)
            ' The template is set to 2 before Read, whatever the result; a caller that falls back
            ' to another read relies on that read overwriting it.
            Card.CurrentTemplate = 2
            Return .Read
        End With
    End Function
    ''' <summary>
    ''' Create conditional clauses to use in reading card layout settings (corporate/resource)
    ''' </summary>
    ''' <param name="type">Card settings type.</param>
    ''' <param name="ResourceID">Resource ID (Nothing when CardSettingsType.Corporate)</param>
    ''' <returns>Returns conditional clauses.</returns>
    Private Function AndBuilderForCardSettings(ByVal type As CardSettingType, ByVal ResourceID As Object) As String
        ' Builds the WHERE text shared by all settings reads. It filters on module, application,
        ' setting type, card type, resource (0 for corporate) and the header parameters.
        Dim builder As New AndBuilder(conn)
        builder.AppendWhere("Module", [MODULE])
        builder.AppendWhere("ApplicationID", ApplicationID)
        ' Integer.Parse receives the enum converted to its numeric string, so the condition holds
        ' the enum's integer value; the card type on the next line is handled the same way.
        builder.AppendWhere("SettingType", Integer.Parse(type))
        builder.AppendWhere("Type", Integer.Parse(CurrentCardType))

        If Not ResourceID Is Nothing Then
            builder.AppendWhere("ResourceID", ResourceID)
        Else
            builder.AppendWhere("ResourceID", 0)
        End If

        ' Only header properties with a Value become conditions, numbered by their position among
        ' the valued ones. For example, values 5, (none), 7 give Parameter_0 = 5 and Parameter_1 =
        ' 7. With no valued header property, rows must have a null Parameter_0.
        If Not Me.AdvancedHeaderProperties Is Nothing AndAlso Me.AdvancedHeaderProperties.Count > 0 AndAlso
           AdvancedHeaderPropertiesValueCount > 0 Then
            Dim idx As Integer = 0
            For Each prop In Me.AdvancedHeaderProperties
                If Not prop.Value Is Nothing Then
                    Dim pn = String.Format("Parameter_{0}", idx)
                    builder.AppendWhere(pn, prop.Value)
                    idx += 1
                End If
            Next
        Else
            builder.AppendWhere("Parameter_0", Operators.IsNull, Nothing)
        End If

        Return builder.SQL
    End Function

    ''' <summary>
    ''' Returns the Values of the valued header properties in list order, which is the same order as
    ''' the Parameter_n conditions. With none, it returns the two-element array {Nothing, 0}. The
    ''' result is passed to SaveAs.
    ''' </summary>
    Private Function AdancedParamArray() As Object()
        Dim advHeader As ArrayList = Nothing
        If Not Me.AdvancedHeaderProperties Is Nothing AndAlso
           Me.AdvancedHeaderProperties.Count > 0 AndAlso
           Me.AdvancedHeaderPropertiesValueCount > 0 Then
            advHeader = New ArrayList()
            For Each prop In Me.AdvancedHeaderProperties
                If Not prop.Value Is Nothing Then
                    advHeader.Add(prop.Value)
                End If
            Next
        End If
        If advHeader Is Nothing Then
            Return New Object() {Nothing, 0}
        Else
            Return advHeader.ToArray
        End If
    End Function

    ''' <summary>
    ''' True in either customize mode. Because InCustomizeMode is already True for
    ''' CustomizeAdvanced, FieldChanged and SaveAdvancedCustomize, the second test adds no further
    ''' case.
    ''' </summary>
    Public ReadOnly Property IsCustomizing() As Boolean
        Get
            Return (InCustomizeMode OrElse InCustomizeAdvancedMode)
        End Get

    End Property

    Public ReadOnly Property InCustomizeMode() As Boolean
        Get
            Return ((Card.Action <> CardAction.Retrieve) AndAlso _
               (Card.Action <> CardAction.Print) AndAlso _
                (Card.Action <> CardAction.CancelCustomize))
        End Get

    End Property

    Public ReadOnly Property InCustomizeAdvancedMode() As Boolean
        Get
            Return Card.Action = CardAction.CustomizeAdvanced OrElse _
                   Card.Action = CardAction.FieldChanged OrElse _
                   Card.Action = CardAction.SaveAdvancedCustomize
        End Get
    End Property

    ''' <summary>
    ''' Saves the default layout settings as corporate settings.
    ''' </summary>
    ''' <param name="sb">Card setting object.</param>
    Private Sub SaveCorporateLayout(ByRef sb As Exact.Web.UI.Controls.CardSettingsBuilder)
        sb.ApplicationID = ApplicationID
        ' Saves as corporate settings under the current module and card type, with the header
        ' parameter values.
        sb.SaveAs([MODULE], CurrentCardType, AdancedParamArray)
        Card.CurrentTemplate = 0
    End Sub
    Private Sub SaveUserLayout(ByRef sb As Exact.Web.UI.Controls.CardSettingsBuilder)
        sb.ApplicationID = ApplicationID
        ' Same as the corporate save but keyed to the current user's ResourceID; the template
        ' becomes 2 so later deletes target the user row.
        sb.SaveAs([MODULE], CurrentCardType, env.ResourceID, False, AdancedParamArray)
        Card.CurrentTemplate = 2
    End Sub

    ''' <summary>
    ''' Delete the specific card settings, and forced to reload.
    ''' </summary>
    ''' <param name="sender">Card control.</param>
    ''' <param name="e">Card reset event arguments.</param>
    Protected Sub Card_Reset(ByVal sender As Object, ByVal e As CardResetEventArgs) Handles Card.Reset, Tab.Reset
        ' The layout rows of the current template are deleted, and ForceReload makes the card load
        ' again. The next load then falls back to, or recreates, the remaining settings.
        DeleteCardLayout(Card.CurrentTemplate, CardSettingType.Layout)
        e.ForceReload = True
    End Sub
    Protected Sub Card_ResetAdvance(ByVal sender As Object, ByVal e As CardResetEventArgs) Handles Card.ResetAdvance
        DeleteCardLayout(Card.CurrentTemplate, CardSettingType.Advance)
        e.ForceReload = True
    End Sub

    ''' <summary>
    ''' Delete card settings of specific type for corporate settings or resource settings.
    ''' </summary>
    ''' <param name="cardTemplate">CardSettingsType object, Corporate or Resource.</param>
    Private Sub DeleteCardLayout(ByVal cardTemplate As SettingType, _
                                 ByVal settingType As CardSettingType)
        ' Builds a delete that mirrors the read filter on module, card type, setting type,
        ' resource and header parameters. Any failure is rethrown with a message and the original
        ' exception as the inner exception.
        Try
            Dim dlt As New DeleteBuilder(conn)
            With dlt
                .Table = "CardSettings"
                .AppendWhere("Module", [MODULE])
                .AppendWhere("Type", CurrentCardType)
                .AppendWhere("SettingType", settingType)

                ' A template value other than Corporate or Resource adds no resource condition.
                Select Case cardTemplate
                    Case SettingType.Corporate
                        .AppendWhere("ResourceId", 0)
                    Case SettingType.Resource
                        .AppendWhere("ResourceId", env.ResourceID)
                End Select

                If Not Me.AdvancedHeaderProperties Is Nothing AndAlso
                    Me.AdvancedHeaderProperties.Count > 0 AndAlso
                    AdvancedHeaderPropertiesValueCount > 0 Then
                    Dim idx As Integer = 0
                    Dim pn As String
                    ' Parameters are numbered from 0 in the order AdancedParamArray returns them,
                    ' matching the Parameter_n conditions used when reading.
                    For Each val As Object In AdancedParamArray()
                        pn = String.Format("Parameter_{0}", idx)
                        .AppendWhere(pn, val)
                        idx += 1
                    Next
                Else
                    .AppendWhere("Parameter_0", Operators.IsNull, Nothing)
                End If

            End With
            conn.Exec(dlt)
        Catch exc As Exception

            Throw New Exception("Error: Cannot remove resource/corporate setting:" & vbCrLf & exc.Message, exc)
        End Try
    End Sub

    ''' <summary>
    ''' Works out each field's visibility and edit mode from its advanced settings. Mode is applied
    ''' first; function rights and security level can then downgrade it one step, from Edit to Show
    ''' or from Show to Hidden.
    ''' </summary>
    Protected Sub Card_CheckSecurity(ByVal sender As Object, ByVal e As Exact.Web.UI.Controls.CardSecurityEventArgs) Handles Card.CheckSecurity
        If UseAdvancedCustomization Then
            Dim mode As PropertyMode = PropertyMode.NotFound
            Dim makeVisible As Boolean = True
            Dim processedModeControl As Boolean = False
            Dim processedSecurityLevelControl As Boolean = False

            If ShowMode Then
                If IsNothing(e.Property(ADV_PROP_MODE)) = False Then
                    mode = e.Property(ADV_PROP_MODE)
                End If

                ' A Hidden mode leaves both processed flags False, but makeVisible is already
                ' False, so the later function-right and security checks do nothing.
                If mode = PropertyMode.Hidden Then
                    makeVisible = False
                Else
                    ' A mode of NotFound also goes this way; it is neither Hidden nor Show, so the
                    ' field stays visible and editable unless a check below hides it.
                    processedModeControl = True
                    processedSecurityLevelControl = True

                    'Check Mode
                    If ShowFunctionRights AndAlso e.Property(ADV_PROP_FUNCTION_RIGHTS) > 0 Then
                        If Not env.CheckFunction(e.Property(ADV_PROP_FUNCTION_RIGHTS)) Then
                            If mode = PropertyMode.Edit Then
                                mode = PropertyMode.Show
                                makeVisible = True
                            Else
                                mode = PropertyMode.Hidden
                                makeVisible = False
                            End If
                        End If
                    End If


                    'Check SecurityLevel
                    If makeVisible AndAlso ShowSecurityLevel AndAlso Not IsNothing(e.Property(ADV_PROP_SECURITY_LEVEL)) Then
                        If env.SecurityLevel < e.Property(ADV_PROP_SECURITY_LEVEL) Then
                            If mode = PropertyMode.Edit Then
                                mode = PropertyMode.Show
                                makeVisible = True
                            Else
                                mode = PropertyMode.Hidden
                                makeVisible = False
                            End If
                        End If
                    End If

                End If
            End If


            ' These stand-alone checks run only when the Mode column is off. They change
            ' visibility and never the mode.
            If ShowFunctionRights AndAlso Not processedModeControl Then
                'Check FunctionRights
                If makeVisible AndAlso e.Property(ADV_PROP_FUNCTION_RIGHTS) > 0 Then
                    makeVisible = env.CheckFunction(e.Property(ADV_PROP_FUNCTION_RIGHTS))
                End If
            End If

            If ShowSecurityLevel AndAlso Not processedSecurityLevelControl Then
                'Check Security Level
                If makeVisible AndAlso Not IsNothing(e.Property(ADV_PROP_SECURITY_LEVEL)) Then
                    If env.SecurityLevel >= e.Property(ADV_PROP_SECURITY_LEVEL) Then
                        makeVisible = True
                    Else
                        makeVisible = False
                    End If
                End If
            End If

            'set visible/customizable/readonly
            e.Visible = makeVisible
            ' Every field stays customizable, whatever visibility was decided.
            e.Customizable = True
            If makeVisible Then
                If mode = PropertyMode.Show Then
                    Dim f As CardField
                    ' In Show mode the field is found on the page by its ID and made read-only,
                    ' together with each BaseUIControl directly inside it.
                    f = Page.FindControl(e.ID)
                    If Not f Is Nothing Then
                        f.ReadOnly = True
                        For Each ctrl As Web.UI.Control In f.Controls
                            If TypeOf ctrl Is BaseUIControl Then
                                CType(ctrl, BaseUIControl).ReadOnly = True
                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' check mandatory fields set on advanced tab
    ''' </summary>
    Protected Sub bc_BeforeUpdate(ByVal Sender As Object, ByVal e As System.EventArgs) Handles bc.BeforeUpdate
        ' Runs before the data source updates, and only with advanced customization on.
        If UseAdvancedCustomization Then
            CheckMandatoryFields()
        End If
    End Sub

    ''' <summary>
    ''' Checks the mandatory fields on advanced tab.
    ''' </summary>
    Private Sub CheckMandatoryFields()
        If Not Card.CheckMandatoryFields() Then
            ' there is fields that are mandatory missing
            ' set error, exit the save
            For Each err As Exact.Common.FunctionalException In Card.Errors
                ' Each error message collected by the card's mandatory check is copied to the data
                ' source's errors.
                bc.Errors.Add(err.Message)
            Next
        End If
    End Sub

    ''' <summary>
    ''' showing mandatory fields control
    ''' remove warning triangle
    ''' </summary>
    Protected Sub Card_RenderAdvance(ByVal sender As Object, ByVal e As Exact.Web.UI.Controls.CardRenderAdvanceEventArgs) Handles Card.RenderAdvance
        Dim f As CardField = CType(Card.FindControl(e.ID), CardField)
        ' The Mandatory property control is cancelled only for fields that are mandatory by
        ' default.
        If Not IsNothing(f) AndAlso e.Property = ADV_PROP_MANDATORY AndAlso f.DefaultMandatory Then
            e.Cancel = True
        End If
    End Sub

End Class
