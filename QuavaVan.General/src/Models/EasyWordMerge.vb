Namespace Models
    ''' <summary>
    ''' The released Easy WordMerge definitions of one definition group, as a rule offers them.
    ''' </summary>
    Public Class EasyWordMergeGroups
        Public Property Description As String
        Public Property Definitions As List(Of EasyWordMerge)

        Public ReadOnly Property DisplayName As String
            Get
                Return Description
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An Easy WordMerge definition (ID in the "B" format) and its selection fields.
    ''' </summary>
    Public Class EasyWordMerge
        Public Property ID As String
        Public Property Name As String
        Public Property Parameters As List(Of EasyWordMergeParameter)

        Public ReadOnly Property DisplayName As String
            Get
                Return Name
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A selection field of a definition, to which a rule gives a value.
    ''' </summary>
    Public Class EasyWordMergeParameter
        Public Property ID As String
        Public Property Position As Integer
        Public Property Caption As String
        Public Property TermId As Integer
        Public Property Topic As RalnoNo.Merge.SelectionField.Topics
    End Class
End Namespace
