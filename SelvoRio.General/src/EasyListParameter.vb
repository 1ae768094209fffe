''' <summary>
''' Carries an ID and a string Value, plus an integer Source code that is normally one of the
''' constants below.
''' </summary>
Public Class EasyListParameter
    ''' <summary>
    ''' Source is a plain Integer, so nothing limits it to these three codes.
    ''' </summary>
    Public Const SOURCE_VALUE As Integer = 1
    Public Const SOURCE_URL As Integer = 7
    Public Const SOURCE_DEFAULT As Integer = 0

    Public Property ID As Integer
    Public Property Value As String
    ''' <summary>
    ''' Defaults to SOURCE_VALUE (1), not SOURCE_DEFAULT (0).
    ''' </summary>
    Public Property Source As Integer = SOURCE_VALUE
End Class
