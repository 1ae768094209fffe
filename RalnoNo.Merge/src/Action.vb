' Action holds one configured action: its identity, run order, the assembly and class to load, its
' parameters and the moment it applies to. The stored string forms (MomentAsDatabaseChar,
' ParamsAsString) are what XML serialization keeps, while the typed Moment and Params are
' XmlIgnore and are derived whenever those strings are set. ActionDLLLoaded and ActionObject hold
' runtime state and are not serialized.
Imports RalnoNo.Actions
Imports RalnoNo.General
Imports System.Xml.Serialization

<Serializable()> _
Public Class Action
#Region "Private vars"
    Private mMomentAsDatabaseChar As String
    Private mParamsAsString As String
#End Region

#Region "Public Properties"
    Public Property ID As String
    Public Property Title As String
    Public Property Description As String
    Public Property ActionOrder As Integer
    Public Property Assembly As String
    Public Property ClassName As String
    <XmlIgnore()>
    Public Property Params As List(Of ActionParam)
    <XmlIgnore()>
    Public Property Moment As ActionMoment
    <XmlIgnore()>
    Public Property ActionDLLLoaded As Boolean
    <XmlIgnore()>
    Public Property ActionObject As IAction
#End Region

    Public Enum ActionMoment
        SingleDocument
        MultipleDocuments
    End Enum

#Region "Properties"
    Public Property MomentAsDatabaseChar As String
        Get
            Return mMomentAsDatabaseChar
        End Get
        Set(ByVal Value As String)
            InitMoment(Value)
        End Set
    End Property
    Public Property ParamsAsString As String
        Get
            Return mParamsAsString
        End Get
        Set(ByVal Value As String)
            InitParams(Value)
        End Set
    End Property
#End Region

#Region "Initialisation"
    Private Sub InitParams(params As String)
        mParamsAsString = params
        ' Setting ParamsAsString rebuilds the whole Params list from the XML text, so any edits
        ' made directly to Params are replaced on the next set.
        Me.Params = ActionHelpers.XML2Params(params)
    End Sub

    Private Sub InitMoment(moment As String)
        mMomentAsDatabaseChar = moment
        ' Any code other than "S" or "M" is still kept as the raw string but leaves Moment
        ' unchanged, which on a new Action is SingleDocument, the enum's zero value.
        Select Case moment
            Case "S" : Me.Moment = ActionMoment.SingleDocument
            Case "M" : Me.Moment = ActionMoment.MultipleDocuments
        End Select
    End Sub

#End Region

End Class
