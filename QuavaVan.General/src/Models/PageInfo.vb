Namespace Models
''' <summary>
''' Pure property bag with no behaviour; Caption and CaptionSuffix each come paired with an integer
''' ID property, so both members of a pair need setting together.
''' </summary>
Public Class PageInfo
    Public Property ID As Guid
    Public Property CardID As String
    Public Property TableName As String
    Public Property KeyColumn As String
    Public Property KeyInputField As String
    Public Property BusinessComponent As String
    Public Property BCDataSource As String
    Public Property BCErrorMessages As String
    Public Property Caption As String
    Public Property CaptionID As Integer
    Public Property CaptionSuffix As String
    Public Property CaptionSuffixID As Integer
    Public Property ASPXPage As String
    Public Property IsMaintScreen As Boolean
    Public Property IsHidden As Boolean
End Class
End Namespace
