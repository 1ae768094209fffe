Option Strict On
Option Explicit On


Partial Public Class RalnoNoDefinitionVBScript

End Class
