Namespace Models.Settings

    Public Class AuthToken
        Private _expires_in As Integer

        Public Property access_token As String
        ''' <summary>
        ''' Each assignment, including one made by a deserializer, restamps both dates from the
        ''' current clock, so the expiration is counted from when the value is set, not from when
        ''' the token was issued.
        ''' </summary>
        Public Property expires_in As Integer
            Get
                Return _expires_in
            End Get
            Set(value As Integer)
                ' Store first: SetDates reads expires_in.
                _expires_in = value

                SetDates()
            End Set
        End Property
        Public Property ext_expires_in As String
        Public Property token_type As String
        Public Property token_creation_date As DateTime
        Public Property token_expiration_date As DateTime

        Private Sub SetDates()
            ' Local time from DateTime.Now, so comparisons against these dates should use local
            ' time too.
            token_creation_date = DateTime.Now
            ' Expires 30 seconds early, e.g. 3600 gives 3570 seconds after set; under 30 lands
            ' before creation.
            token_expiration_date = token_creation_date.AddSeconds(Me.expires_in - 30)
        End Sub
    End Class
End Namespace
