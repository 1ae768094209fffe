' Pairs an event Id with a request ID; no JSON attributes.
Imports System

Namespace Models.Calendar.Event
Public Class EventDelete
    Public Property Id As String
    Public Property RequestID As String
End Class
End Namespace
