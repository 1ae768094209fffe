''' <summary>
''' IntegrationButton is a plain serializable record of how and where a button is shown, with no
''' behaviour of its own.
''' </summary>
<Serializable()> _
Public Class IntegrationButton
    Public Property PageName As String
    Public Property Caption As String
    Public Property CaptionTermID As Integer
    Public Property ButtonType As String
    Public Property DisplayCriteria As String
    Public Property DefColumnName As String
    Public Property DefColumnType As String
    Public Property ReferenceID As String
    Public Property ShowAsButtons As Boolean
    Public Property MyWorkflow As Boolean
    Public Property SaveRequestFirst As Boolean
End Class
