' Holds the one option for cancelling a dossier: whether signers are notified.
Namespace Update
    Public Class CancelDossier
        Public Property NotifySigners As Boolean
    End Class
End Namespace
