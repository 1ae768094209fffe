' Declares a property attribute that carries mandatory, length and range limits, and an exception
' that carries one ValidationResult. Neither class checks values itself.
Imports System.ComponentModel.DataAnnotations

<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
Public Class SelmeRoValidationAttribute
    Inherits ValidationAttribute

    Public Property Mandatory As Boolean
    Public Property MaxLength As Integer
    Public Property MinimumValue As Integer
    Public Property MaximumValue As Integer
End Class

Public Class ValidationException
    Inherits Exception

    Public Property ValidationResult As ValidationResult
End Class
