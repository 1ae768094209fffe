' Carries a single Boolean flag, notify_signers, which defaults to False.
Namespace Models
	Friend Class CancelDossier
		Public Property notify_signers As Boolean
	End Class
End Namespace
