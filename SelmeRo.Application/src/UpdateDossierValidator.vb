' Checks an ExtendTerm request so that TermCount lies between 1 and 9, recording at most one range
' error. The result follows the same convention as creation validation: Errors is Nothing and OK
' is True when nothing failed.
Imports SelmeRo.Models
Imports SelmeRo.Models.Create
Imports SelmeRo.Models.Enums
Imports SelmeRo.Models.Update

Friend Module UpdateDossierValidator

    ''' <summary>
    ''' Validates a given dossier
    ''' </summary>
    Public Function Validate(ByRef DossierTerm As ExtendTerm) As ValidationResult

        Dim ReturnValue As New ValidationResult With {.OK = False, .Errors = New List(Of PropertyValidationResult)()}

        Const MaxTermAmount As Integer = 9

        ' Example: TermCount 0 gives a MinimumValueExceeded entry with limit 1, TermCount 12 gives
        ' MaximumValueExceeded with limit 9, and TermCount 5 gives no entry.
        If DossierTerm.TermCount < 1 Then

            Dim PropError As New PropertyValidationResult With {.ObjectName = "ExtendTerm",
                                        .PropertyName = "TermCount",
                                        .MinimumValueExceeded = True,
                                        .MinimumValue = 1
                                        }
            ReturnValue.Errors.Add(PropError)

        ElseIf DossierTerm.TermCount > MaxTermAmount Then

            Dim PropError As New PropertyValidationResult With {.ObjectName = "ExtendTerm",
                                        .PropertyName = "TermCount",
                                        .MaximumValueExceeded = True,
                                        .MaximumValue = MaxTermAmount
                                        }
            ReturnValue.Errors.Add(PropError)

        End If


        ' Dropping the empty list makes OK True exactly when Errors is Nothing.
        If ReturnValue.Errors.Count = 0 Then
            ReturnValue.Errors = Nothing
        End If

        ReturnValue.OK = (ReturnValue.Errors Is Nothing OrElse ReturnValue.Errors.Count = 0)
        Return ReturnValue

    End Function

End Module
