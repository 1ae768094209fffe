' Wraps a sequence of SignerProgressResponse items under data, possibly Nothing.
Namespace Models
	Friend Class GetSignRequestProgressResponse
		Public Property data As IEnumerable(Of SignerProgressResponse)
	End Class
End Namespace
