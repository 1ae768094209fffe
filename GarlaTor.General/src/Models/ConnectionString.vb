Namespace Models
    Public Class ConnectionString
        Public Property Name As String
        Public Property ConnectionString As String
        Public Property ConnectionType As ConnectionTypes
        ''' <summary>
        ''' Only Globe connections have a division: the last three characters of Name, so
        ''' "Globe_001" gives "001". Right returns shorter names whole. Other types give an empty
        ''' string.
        ''' </summary>
        Public ReadOnly Property Division As String
            Get
                If Me.ConnectionType = ConnectionTypes.Globe Then
                    Return Right(Me.Name, 3)
                End If
                Return ""
            End Get
        End Property
        Public Enum ConnectionTypes
            Synergy
            Globe
            Custom
            Temporary
            Permanently
            OleDb
        End Enum
    End Class
End Namespace
