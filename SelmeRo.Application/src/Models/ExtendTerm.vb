' Carries a term as a string, with no parsing into a number.
Namespace Models
	Friend Class ExtendTerm
		Public Property term As String
	End Class
End Namespace
