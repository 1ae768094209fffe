''' <summary>
''' Describes one chart series by column alias, optional caption, display order and color.
''' </summary>
<Serializable()>
Public Class ChartSeries


      Public Property ID As String
      Public Property ColumnAlias As String
      Public Property Caption As String
      Public Property DisplayOrder As Integer
      Public Property Color As String

      ' Convenience
      Public ReadOnly Property DisplayName As String
          Get
              ' A blank or whitespace-only Caption falls back to ColumnAlias.
              Return If(String.IsNullOrWhiteSpace(Caption), ColumnAlias, Caption)
          End Get
      End Property


End Class
