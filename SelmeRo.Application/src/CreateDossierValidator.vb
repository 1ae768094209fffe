' Checks a dossier before it is created and gathers every problem into one ValidationResult rather
' than stopping at the first. Validate walks the dossier, its documents, its attachments, its
' signers, and each signer's requested attachments and fields. It passes each of these objects to
' ValidateProperties, which reads SelmeRoValidationAttribute through reflection and appends
' per-property errors to the shared result. Alongside this, Validate adds rules that span several
' objects: the signing sequence when approvers are present, at least one signer, a signature place
' or free fields for each signer, and a cap on combined body length. OK is set last, from whether
' any error was collected.
Imports SelmeRo.Models
Imports SelmeRo.Models.Create
Imports SelmeRo.Models.Enums
Imports System.Reflection


Public Module CreateDossierValidator

    ''' <summary>
    ''' Validates a given dossier
    ''' </summary>
    Public Function Validate(ByRef Dossier As Dossier) As ValidationResult

        ' OK starts False and Errors starts as an empty list, because ValidateProperties and the
        ' checks below append to this list directly.
        Dim returnValue As ValidationResult = New ValidationResult With {
                                                .OK = False,
                                                .Errors = New List(Of PropertyValidationResult)()
                                                }
        ValidateProperties(Dossier, returnValue)

        ' Holds the sum of the Length of every document and attachment Body, where a null Body
        ' adds nothing; it is compared with the cap only after both loops have finished.
        Dim TotalBodySize As Integer = 0

        If Dossier.Documents IsNot Nothing AndAlso Dossier.Documents.Count > 0 Then
            For Each Document As Document In Dossier.Documents
                ValidateProperties(Document, returnValue)

                If Document.Body IsNot Nothing Then
                    TotalBodySize += Document.Body.Length()
                End If
            Next
        End If

        If Dossier.Attachments IsNot Nothing AndAlso Dossier.Attachments.Count > 0 Then
            For Each Attachment As Attachment In Dossier.Attachments
                ValidateProperties(Attachment, returnValue)

                If Attachment.Body IsNot Nothing Then
                    TotalBodySize += Attachment.Body.Length()
                End If
            Next
        End If

        Dim SignersCounter As Integer = 0

        If Dossier.Signers IsNot Nothing AndAlso Dossier.Signers.Count > 0 Then
            For Each Signer As Signer In Dossier.Signers
                ' Signers whose role is neither Approver nor Signer are skipped entirely: their
                ' properties, attachments and fields are not validated, and they do not count
                ' toward SignersCounter.
                If Signer.Role = SignerRoles.Approver Then
                    ' Comparing with Nothing means comparing with the default value of
                    ' SigningSequence's type. Each approver adds its own entry, so two approvers
                    ' with a sequence set produce two identical errors.
                    If Not Dossier.SigningSequence = Nothing Then
                        ' A manager has a role that proceeds a free for all signing flow
                        returnValue.Errors.Add(New PropertyValidationResult() With {
                                               .ObjectName = "Dossier",
                                               .PropertyName = "SigningSequence",
                                               .IsMandatory = True
                                               })
                    End If
                ElseIf Signer.Role = SignerRoles.Signer Then
                    SignersCounter += 1

                    ' A signer meets the field rule if it may add its own fields or if it has at
                    ' least one Signature field among its fields.
                    Dim HasDefaultFields As Boolean = False
                    If Signer.AllowAddFields Then
                        HasDefaultFields = True ' A signer where additional fields can be added by the signer himself
                    End If
                    ValidateProperties(Signer, returnValue)

                    If Not Signer.Attachments Is Nothing Then
                        For Each Attachment As AttachmentsRequest In Signer.Attachments
                            ValidateProperties(Attachment, returnValue)
                        Next
                    End If

                    If Signer.Role = SignerRoles.Signer Then ' NOTICE: Only validate signer fields when the signer.Signer is an actual signer!

                        If Not Signer.Fields Is Nothing Then

                            For Each CSigner As SignerField In Signer.Fields

                                ValidateProperties(CSigner, returnValue)

                                ' A Radio field must name a FieldGroup, and whitespace counts as
                                ' missing.
                                If CSigner.Type = FieldTypes.Radio AndAlso String.IsNullOrWhiteSpace(CSigner.FieldGroup) Then
                                    Dim found As Boolean = False
                                    ' Searches every error collected so far, from any object, for
                                    ' one whose PropertyName is FieldGroup. It marks the first
                                    ' match mandatory instead of adding a second FieldGroup entry.
                                    For Each item As PropertyValidationResult In returnValue.Errors
                                        If item.PropertyName = "FieldGroup" Then
                                            item.IsMandatory = True
                                            found = True
                                            Exit For
                                        End If
                                    Next

                                    If found = False Then
                                        returnValue.Errors.Add(New PropertyValidationResult() With {
                                                               .ObjectName = "SignerField",
                                                               .PropertyName = "FieldGroup",
                                                               .IsMandatory = True
                                                           })
                                    End If

                                ElseIf CSigner.Type = FieldTypes.Signature Then
                                    'Validate signature placeholder
                                    HasDefaultFields = True
                                End If
                            Next

                        End If

                        ' When a place-for-signature is given (CSigner.Type = FieldTypes.Signature), it is not mandatory to add fields
                        If HasDefaultFields = False Then

                            ' One entry is added per signer that fails the field rule. It uses the
                            ' same Role property name as the signer-count error below, which
                            ' differs only by having MinimumValue set.
                            returnValue.Errors.Add(New PropertyValidationResult() With {
                                        .ObjectName = "SignerField",
                                        .PropertyName = "Role",
                                        .IsMandatory = True
                                        })

                        End If
                    End If
                End If
            Next

        End If

        ' This is also reached when Signers is null or empty, or when every signer is an approver
        ' or has some other role.
        If SignersCounter = 0 Then
            returnValue.Errors.Add(New PropertyValidationResult() With {
                                    .ObjectName = "SignerField",
                                    .PropertyName = "Role",
                                    .IsMandatory = True,
                                    .MinimumValue = 1
                                    })
        End If

        ' Validate total body size
        If TotalBodySize > 18000000 Then

            ' Example: a 10,000,000 document plus a 9,000,000 attachment totals 19,000,000, which
            ' is above 18,000,000, so one entry is added; a total of exactly 18,000,000 passes.
            returnValue.Errors.Add(New PropertyValidationResult() With {
                                   .ObjectName = "Document",
                                   .PropertyName = "Total size",
                                   .MaximumLengthExceeded = True,
                                   .MaximumLength = 18000000
                                   })
        End If

        ' Callers receive Errors as Nothing on success, so OK ends up True exactly when no entry
        ' was added.
        If returnValue.Errors.Count = 0 Then
            returnValue.Errors = Nothing
        End If

        returnValue.OK = (returnValue.Errors Is Nothing OrElse returnValue.Errors.Count = 0)
        Return returnValue
    End Function

    ''' <summary>
    ''' Checks only public properties that carry SelmeRoValidationAttribute, and only the first
    ''' such attribute on each. All failures for one property are merged into one
    ''' PropertyValidationResult, which is added only when WasError is set.
    ''' </summary>
    Private Sub ValidateProperties(ObjectToValidate As Object, ByRef result As ValidationResult)


        Dim AttributeToFind As Type = GetType(SelmeRoValidationAttribute)

        ' Errors are labelled with the runtime type name of the object, such as Signer or
        ' Document.
        Dim ObjectsName As String = ObjectToValidate.GetType().Name


        Dim Properties As PropertyInfo() = ObjectToValidate.GetType().GetProperties()

        For Each Prop As PropertyInfo In Properties


            ' Passing True also finds the attribute when it is declared on an inherited property.
            Dim validationAttributes As SelmeRoValidationAttribute() = Prop.GetCustomAttributes(AttributeToFind, True)

            If Not validationAttributes Is Nothing AndAlso validationAttributes.Count() <> 0 Then

                Dim validationResultObject As New PropertyValidationResult() With {
                                        .ObjectName = ObjectsName,
                                        .PropertyName = Prop.Name
                                        }

                Dim value As Object = Prop.GetValue(ObjectToValidate)

                ' Any further SelmeRoValidationAttribute on the same property is ignored.
                Dim validationAttribute As SelmeRoValidationAttribute = validationAttributes(0)

                If validationAttribute.Mandatory Then
                    ' A value counts as missing when it is Nothing, an empty array, or a String
                    ' that is empty or whitespace. Other collections, such as lists, are never
                    ' treated as empty here.
                    If value Is Nothing OrElse (IsArray(value) AndAlso value.Length = 0) OrElse (Prop.PropertyType.Name = "String" AndAlso String.IsNullOrWhiteSpace(value)) Then
                        validationResultObject.IsMandatory = True
                    End If

                End If

                ' Length is taken from the value's ToString text, so for a string it is the
                ' character count. A MaxLength of 0 or less turns this check off.
                If validationAttribute.MaxLength > 0 AndAlso (Not value Is Nothing AndAlso value.ToString().Length() > validationAttribute.MaxLength) Then
                    validationResultObject.MaximumLengthExceeded = True
                    validationResultObject.MaximumLength = validationAttribute.MaxLength
                End If

                ' The value is converted with CInt, and a limit of 0 or less turns the check off.
                ' For example, a MinimumValue of 1 flags a value of 0.
                If validationAttribute.MinimumValue > 0 AndAlso (CInt(value) < validationAttribute.MinimumValue) Then
                    validationResultObject.MinimumValueExceeded = True
                    validationResultObject.MinimumValue = validationAttribute.MinimumValue
                End If

                If validationAttribute.MaximumValue > 0 AndAlso (CInt(value) > validationAttribute.MaximumValue) Then
                    validationResultObject.MaximumValueExceeded = True
                    validationResultObject.MaximumValue = validationAttribute.MaximumValue
                End If

                If validationResultObject.WasError = True Then
                    result.Errors.Add(validationResultObject)
                End If
            End If

        Next
    End Sub


End Module
