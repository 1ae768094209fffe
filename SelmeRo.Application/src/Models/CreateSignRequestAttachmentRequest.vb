' Pairs an attachment's raw bytes with a file name and type string.
Namespace Models
	Friend Class CreateSignRequestAttachmentRequest
		Public Property Body As Byte()
		Public Property FileName As String
		Public Property type As String
	End Class
End Namespace
