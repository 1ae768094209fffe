''' <summary>
''' Factory that creates an <see cref="ExcelReport"/> pre-populated with the
''' standard report header (title, administration, user) and an optional parameters section.
''' </summary>
Public NotInheritable Class ExcelReportBuilder

    Private Sub New()
    End Sub

    ''' <param name="showSectionTitle">When <c>True</c> the section title row is rendered above the parameters block.</param>
    Public Shared Function Create(title As String,
                                   administrationCode As String,
                                   administrationName As String,
                                   userName As String,
                                   parameters As List(Of ParameterInfo),
                                   numberOfColumns As Integer,
                                   showSectionTitle As Boolean) As ExcelReport

        Dim report As New ExcelReport() With {
            .Title = title,
            .AdministrationCode = administrationCode,
            .AdministrationName = administrationName,
            .UserName = userName,
            .SheetName = title
        }

        AddParameters(report, parameters, numberOfColumns, showSectionTitle)

        Return report
    End Function

    ''' <summary>
    ''' Populates <paramref name="report"/>'s parameters section from a list of <see cref="ParameterInfo"/>
    ''' objects. Items are distributed across columns of equal height; a <c>Separator</c> starts a new named group.
    ''' </summary>
    Public Shared Sub AddParameters(report As ExcelReport,
                                     parameters As List(Of ParameterInfo),
                                     numberOfColumns As Integer,
                                     showSectionTitle As Boolean)
        If report Is Nothing Then
            Throw New ArgumentNullException(NameOf(report))
        End If

        ' A null or empty list leaves the report without a parameters section.
        If parameters Is Nothing OrElse parameters.Count = 0 Then Return

        ' Each column is calculated to have an equal number of rows, a separator lets a new group start.
        Dim colHeight As Integer = parameters.Count + 1
        ' Only two columns are ever used, however far numberOfColumns exceeds 1. With one
        ' column the height is Count + 1, which the running count never reaches, so no break
        ' occurs. Example: 5 parameters give a height of Ceiling(5 / 2) = 3.
        If numberOfColumns > 1 AndAlso parameters.Count > 1 Then
            colHeight = CInt(Math.Ceiling(parameters.Count / 2))
        End If

        Dim col As Integer = 0
        Dim group As ExcelParameterSection = Nothing
        Dim curGroup As String = Nothing
        Dim count As Integer = 0

        For Each param As ParameterInfo In parameters
            ' The counter is never reset, so it equals colHeight only once and at most one
            ' column break happens. Separators count toward the height too.
            If count = colHeight Then
                col += 1
                ' Clearing the group makes the next value open a new section in the new column
                ' under the current separator title.
                group = Nothing
            End If
            count += 1

            If param.ParamType = ParameterInfo.ParamTypes.Seperator Then
                curGroup = param.Label
                group = Nothing
            Else
                If group Is Nothing Then
                    ' Values before any separator fall under a default title. When
                    ' showSectionTitle is False, an empty title is passed instead.
                    Dim sectionTitle As String = If(String.IsNullOrWhiteSpace(curGroup), "Parameters", curGroup)
                    group = report.AddSection(If(showSectionTitle, sectionTitle, String.Empty), 0, col)
                End If
                group.Add(param.Label, param.CurrentValue, MapParamType(param.ParamType))
            End If
        Next

    End Sub

#Region " Helpers "

    Private Shared Function MapParamType(type As ParameterInfo.ParamTypes) As ExcelValueType
        Select Case type
            Case ParameterInfo.ParamTypes.DateField
                Return ExcelValueType.DateOnly
            Case ParameterInfo.ParamTypes.AmountField
                Return ExcelValueType.Amount
            Case ParameterInfo.ParamTypes.IntegerField
                Return ExcelValueType.WholeNumber
            ' Any other type is written as text.
            Case Else
                Return ExcelValueType.Text
        End Select
    End Function

#End Region

End Class
