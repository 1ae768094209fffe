Imports Exact.Data
Imports Exact.Core
Imports Exact.Repository

Namespace ActionHandlers
''' <summary>
''' This class contains a method for basic generic e-mail programmability. This
''' class should be used if programming e-mail sending from the portal.
''' </summary>
<ActionAttribute("E-mail", 5804, "Send e-mail", 25607, "Send e-mail to individual account", 15165)> _
Public Class SendEmail
    Implements IAction

    Private conn As EDLConnection
    Private env As Exact.Core.Environment
    Private mergeObject As IMerge

    Public Sub InitAction(ByRef conn As Exact.Data.EDLConnection, ByRef env As Exact.Core.Environment, ByRef mergeObject As IMerge) Implements IAction.InitAction
        Me.conn = conn
        Me.env = env
        Me.mergeObject = mergeObject
    End Sub

    ''' <summary>
    ''' Get the "string" value from a list of parameters based on the element name.
    ''' </summary>
    ''' <param name="Params">List of action parameters</param>
    ''' <param name="ElementName">Name of the parameter value to get</param>
    ''' <returns></returns>
    Private Function GetValue(ByRef Params As List(Of ActionParam), ByVal ElementName As String) As String
        Dim param As ActionParam = Params.SingleOrDefault(Function(x) x.Name = ElementName)
        If Not param Is Nothing Then Return param.Value
        Return Nothing
    End Function

    ''' <summary>
    ''' This method performs this actions functionality on an individual, single, document.
    ''' </summary>
    ''' <param name="Document">An individual, single document</param>
    ''' <param name="Params">A list of parameters for this action.</param>
    Public Sub SingleDocumentAction(ByRef Document As RalnoNo.Actions.BinaryDocument, ByRef Params As System.Collections.Generic.List(Of RalnoNo.Actions.ActionParam)) Implements RalnoNo.Actions.IAction.SingleDocumentAction

        Dim userName As String = GetValue(Params, "ToName")
        Dim userMail As String = GetValue(Params, "ToEmail")
        Dim fromName As String = GetValue(Params, "FromName")
        Dim fromMail As String = GetValue(Params, "FromEmail")

        Dim userNameCC As String = GetValue(Params, "ToNameCC")
        Dim userMailCC As String = GetValue(Params, "ToEmailCC")

        Dim userNameBCC As String = GetValue(Params, "ToNameBCC")
        Dim userMailBCC As String = GetValue(Params, "ToEmailBCC")

        'If the minimal email fields exist
        If userMail IsNot Nothing AndAlso fromMail IsNot Nothing Then

            'If some of the names have not been set, default them to the email address values
            'so names will 'look' better

            If userName Is Nothing Then
                userName = userMail
            End If
            If fromName Is Nothing Then
                fromName = fromMail
            End If

            'If CC name has not been set but CC mail has been, default it to the CC mail
            If userNameCC Is Nothing AndAlso userMailCC IsNot Nothing Then
                userNameCC = userMailCC
            End If

            'If BCC name has not been set but BCC mail has been, default it to the BCC mail
            If userNameBCC Is Nothing AndAlso userMailBCC IsNot Nothing Then
                userNameBCC = userMailBCC
            End If
            Dim subject As String = GetValue(Params, "Subject")
            If String.IsNullOrEmpty(subject) OrElse String.IsNullOrWhiteSpace(subject) Then
                subject = env.Term.String(37642, "Oops, no subject for this task")
            End If

            Dim additionalFiles As List(Of BinaryDocument) = Nothing

            Dim temp As New BinaryDocument

            With temp
                .ID = Document.ID
                .HID = Document.HID

                .Subject = Document.Subject
                .FileName = Document.FileName
                .Data = Document.Data
            End With


            Dim converter As BinaryDocument = mergeObject.ConvertDocumentTo(Enums.DocumentFormat.HTML, temp)


            If converter.DocumentImages.Count > 0 Then

                If additionalFiles Is Nothing Then
                    additionalFiles = New List(Of BinaryDocument)
                End If
                For Each img As BinaryDocument In converter.DocumentImages
                    additionalFiles.Add(img)
                Next
            End If


            If Document.Attachments.Count > 0 Then
                If additionalFiles Is Nothing Then
                    additionalFiles = New List(Of BinaryDocument)
                End If
                For Each file As BinaryDocument In Document.Attachments
                    Dim c As BinaryDocument = mergeObject.ConvertDocumentTo(Enums.DocumentFormat.Pdf, file)
                    c.FileName = file.FileName
                    If file.FileName.LastIndexOf(".") > -1 AndAlso file.FileName.LastIndexOf(".") > 0 Then
                        c.FileName = file.FileName.Substring(0, file.FileName.LastIndexOf("."))
                    End If
                    c.FileName &= ".pdf"
                    additionalFiles.Add(c)
                Next
            End If

            'If this object uses dynamic attachment and has added static attachments
            If mergeObject IsNot Nothing AndAlso mergeObject.FixedFileAttachments IsNot Nothing AndAlso mergeObject.FixedFileAttachments.Count > 0 Then
                If additionalFiles Is Nothing Then
                    additionalFiles = New List(Of BinaryDocument)
                End If
                additionalFiles.AddRange(mergeObject.FixedFileAttachments)
            End If


            Dim encoder As System.Text.Encoding = New System.Text.UTF8Encoding()
            Dim converted_string As String = encoder.GetString(converter.Data)

            Dim mm As New System.Net.Mail.MailMessage()

            With mm
                .[To].Add(New System.Net.Mail.MailAddress(userMail, userName))
                .From = New System.Net.Mail.MailAddress(fromMail, fromName)
                If userMailCC IsNot Nothing Then
                    .CC.Add(New System.Net.Mail.MailAddress(userMailCC, userNameCC))
                End If
                If userMailBCC IsNot Nothing Then
                    .Bcc.Add(New System.Net.Mail.MailAddress(userMailBCC, userNameBCC))
                End If

                .Subject = subject
                .Body = converted_string
                .IsBodyHtml = True

                Exact.Documents.Tools.ExactSmtpMail.EmbedImagesInMail(env, converted_string, .Attachments)

                If additionalFiles IsNot Nothing AndAlso additionalFiles.Count > 0 Then
                    ' Add all files as attachments
                    For Each file As BinaryDocument In additionalFiles
                        Dim attachFile As New System.IO.MemoryStream(file.Data, 0, file.Data.Length)
                        Dim dfile As New System.Net.Mail.Attachment(attachFile, file.FileName)
                        mm.Attachments.Add(dfile)
                    Next
                End If

            End With

            Try
                Exact.Documents.Tools.ExactSmtpMail.InitMail(env)
                Exact.Documents.Tools.ExactSmtpMail.Send(mm)
            Catch mailException As System.Exception
                Throw New System.Exception("Invalid SMTP server configuration: " & mailException.Message)
            Finally
                mm.Dispose()
            End Try

        End If

    End Sub

    Private mPossibleActionParams As List(Of PossibleActionParam) = Nothing
    Private Sub InitPossibeActionParams()
        mPossibleActionParams = New List(Of PossibleActionParam)

        'Name, Datatype, Mandatory, Caption, CaptionTermID
        mPossibleActionParams.Add(New PossibleActionParam With {.Name = "FromEmail", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = True, .Caption = "Sender: E-mail", .CaptionTermID = 421134})
        mPossibleActionParams.Add(New PossibleActionParam With {.Name = "FromName", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Sender: Name", .CaptionTermID = 421133})

        mPossibleActionParams.Add(New PossibleActionParam With {.Name = "ToEmail", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = True, .Caption = "Addressee: E-mail", .CaptionTermID = 421136})
        mPossibleActionParams.Add(New PossibleActionParam With {.Name = "ToName", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Addressee: Name", .CaptionTermID = 421135})

        mPossibleActionParams.Add(New PossibleActionParam With {.Name = "ToEmailCC", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Addressee: E-mail (CC)", .CaptionTermID = 421211})
        mPossibleActionParams.Add(New PossibleActionParam With {.Name = "ToNameCC", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Addressee: Name (CC)", .CaptionTermID = 421210})

        mPossibleActionParams.Add(New PossibleActionParam With {.Name = "ToEmailBCC", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Addressee: E-mail (BCC)", .CaptionTermID = 421213})
        mPossibleActionParams.Add(New PossibleActionParam With {.Name = "ToNameBCC", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = False, .Caption = "Addressee: Name (BCC)", .CaptionTermID = 421212})

        mPossibleActionParams.Add(New PossibleActionParam With {.Name = "Subject", .DataType = PossibleActionParam.DataTypes.String, .Mandatory = True, .Caption = "Subject", .CaptionTermID = 213})
    End Sub
    ''' <summary>
    ''' Methods perform this actions function on a collection of several documents.
    ''' </summary>
    ''' <param name="Document">Collection of documents</param>
    ''' <param name="Params">A list of parameters for this action.</param>
    Public Sub MultipleDocumentsAction(ByRef Document As System.Collections.Generic.List(Of RalnoNo.Actions.BinaryDocument), ByRef Params As System.Collections.Generic.List(Of RalnoNo.Actions.ActionParam)) Implements RalnoNo.Actions.IAction.MultipleDocumentsAction
        ' No implementation, no multiple document action
    End Sub

    Public ReadOnly Property PossibleActionParams As List(Of PossibleActionParam) Implements IAction.PossibleActionParams
        Get
            If mPossibleActionParams Is Nothing Then
                InitPossibeActionParams()
            End If
            Return mPossibleActionParams
        End Get
    End Property
End Class
End Namespace
