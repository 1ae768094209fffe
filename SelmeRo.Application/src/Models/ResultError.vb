' Holds an error message plus lists of messages keyed by string.
Namespace Models
	Friend Class ResultError
		Public Property message As String
		Public Property errors As Dictionary(Of String, List(Of String))
	End Class
End Namespace
