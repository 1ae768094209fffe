' EnvVar describes one environment column with its display name, usage flag and level; the level
' is set through its single-character stored code, which fills the XmlIgnore Level property.
Imports System.Xml.Serialization

<Serializable()> _
Public Class EnvVar

#Region "Private vars"
    Private mLevelAsDatabaseChar As String
#End Region

#Region "Public Properties"
    Public Property ColumnName As String
    Public Property DisplayName As String
    Public Property DisplayNameTermID As Integer
    Public Property InUse As Boolean
    <XmlIgnore()>
    Public Property Level As Levels
#End Region

    Public Enum Levels
        Employee
        Manager
    End Enum

#Region "Initialisation"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    Public Property LevelAsDatabaseChar As String
        Get
            Return mLevelAsDatabaseChar
        End Get
        Set(ByVal Value As String)
            InitDataType(Value)
        End Set
    End Property
#End Region

#Region "Init functions"
    Private Sub InitDataType(sLevel As String)
        ' The raw code is stored before validation, so after an unknown code throws,
        ' LevelAsDatabaseChar still returns that rejected value.
        mLevelAsDatabaseChar = sLevel

        Select Case sLevel
            Case "E" : Me.Level = Levels.Employee
            Case "M" : Me.Level = Levels.Manager
            ' Unlike Action's moment, an unrecognised level is an error; for example "X" throws
            ' "Unknown Level: X".
            Case Else : Throw New Exception("Unknown Level: " & sLevel)
        End Select
    End Sub
#End Region
End Class
