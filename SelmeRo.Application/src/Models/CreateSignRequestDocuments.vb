' Pairs a document's file name with its raw content as bytes.
Namespace Models
	Friend Class CreateSignRequestDocuments
		Public Property FileName As String
		Public Property Body As Byte()

	End Class
End Namespace
