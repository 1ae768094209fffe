' Holds the settings of one chart as a serializable data object: its source list, label and color
' columns, row cap, title, legend, data labels, axis titles, size and series. It only stores these
' values.
Imports System.Xml.Serialization

<Serializable()>
Public Class Chart


    Public Property ID As String
    Public Property ListID As String
    Public Property ListName As String
    Public Property Name As String
    Public Property Description As String
    Public Property ChartType As String

    Public Property LabelColumn As String
    Public Property ColorColumn As String

    Public Property MaxRows As Integer


    Public Property Title As String
    Public Property ShowLegend As Boolean
    Public Property LegendPosition As String
    Public Property ShowDataLabels As Boolean
    Public Property DataLabelFormat As String

    Public Property CategoryAxisTitle As String
    Public Property ValueAxisTitle As String

    Public Property Width As Integer
    Public Property Height As Integer
    ''' <summary>
    ''' Starts as an empty list, so series can be added without a null check.
    ''' </summary>
    Public Property Series As New List(Of ChartSeries)

    ' Convenience property: vraag ${TagName} op
    Public ReadOnly Property TagName As String
        Get
            ' With Name "Sales" this yields "Chart:Sales"; a Nothing Name gives just "Chart:".
            Return "Chart:" & Name
        End Get
    End Property

End Class
