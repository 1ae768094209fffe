Imports Exact.Data
Imports RalnoNo.Actions

''' <summary>
''' Stores a generated document as a host document (BacoDiscussions) with the file as its attachment,
''' in the definition's output format. With an existing document (SaveDocumentInformation.ID) the
''' action says what happens to it: 0 a new document all the same, 1 a new version of it, 2 an
''' added attachment, 3 its attachment of that name replaced.
''' </summary>
Public Class SaveDocument
    ''' <summary>
    ''' Turns the merged document into the bytes and format that Save stores. The format also
    ''' decides the file extension.
    ''' </summary>
    Private ReadOnly env As Exact.Core.Environment
    Private ReadOnly conn As EDLConnection
    Private ReadOnly converter As IMerge

    Public Sub New(ByRef env As Exact.Core.Environment, ByRef conn As EDLConnection, ByRef converter As IMerge)
        Me.env = env
        Me.conn = conn
        Me.converter = converter
    End Sub

    ''' <summary>
    ''' Converts the document and settles its file name. It then creates a new BacoDiscussions
    ''' record or reuses the one in info.ID, according to ExistingDocumentAction. Last, it inserts
    ''' the converted file and each fixed attachment that has data. On return, info.ID, info.HID and
    ''' the document's ID and HID all point at the stored record.
    ''' </summary>
    Public Sub Save(ByRef info As MergeResults.SaveDocumentInformation, ByRef fixedFileAttachments As List(Of BinaryDocument))
        Dim file As BinaryDocument = converter.ConvertDocumentTo(info.Document)
        ' The format's enum name is lower-cased and given a leading dot, so a format named Docx
        ' gives ".docx".
        Dim extension = "." & file.Format.ToString().ToLower()
        Dim fileName = If(String.IsNullOrWhiteSpace(info.DocumentFileName), "Document", info.DocumentFileName)
        ' The check ignores case. With a Pdf format, "Report" becomes "Report.pdf", while
        ' "Report.PDF" is kept as it is.
        If Not fileName.EndsWith(extension, StringComparison.OrdinalIgnoreCase) Then fileName &= extension

        Dim action = info.ExistingDocumentAction
        Dim version As Object = Nothing
        ' A new record is made when there is no ID, when the action asks for a new document, or
        ' when the ID matches no record. So a target that no longer exists falls back to a new
        ' document.
        If info.ID Is Nothing OrElse action = General.Enums.INTEGER_TYPE_DOCUMENT_ACTION_NEW_DOCUMENT OrElse conn.QueryUnsecure("select ID from BacoDiscussions where ID = @P1", info.ID, EDLQueryOptions.SingleValue) Is Nothing Then
            Dim document As New Exact.Repository.BusinessComponent(env, "BacoDiscussions")
            document.AddNew()
            SetProps(document, info, fileName)
            ' On failure nothing is attached, and the component's errors are thrown, joined by
            ' line breaks.
            If Not document.Update() Then Throw New Exception(String.Join(vbCrLf, document.Errors))
            ' The new record's identifiers go back into info, so that AddAttachment and the caller
            ' use them.
            info.ID = document.Prop("ID").Value
            info.HID = document.Prop("HID").Value
        Else
            ' This version becomes the VersionID of the attachments inserted below. For the
            ' add-attachment action it stays as read.
            version = conn.QueryUnsecure("select Version from BacoDiscussions where ID = @P1", info.ID, EDLQueryOptions.SingleValue)
            If action = General.Enums.INTEGER_TYPE_DOCUMENT_ACTION_NEW_DOCUMENT_VERSION Then
                ' A missing version becomes 1, otherwise it goes up by one, so 3 gives 4. Unlike
                ' SetProps, the subject here is not defaulted to the file name.
                version = If(version Is Nothing, 1, CInt(version) + 1)
                conn.ExecUnsecure("update BacoDiscussions set Version = @P1, Subject = @P2, Filename = @P3 where ID = @P4", New Object() {version, info.DocumentSubject, fileName, info.ID})
            ElseIf action = General.Enums.INTEGER_TYPE_DOCUMENT_ACTION_UPDATE_ATTACHMENT Then
                ' Rows with the same file name under the current version are removed, so the
                ' insert below replaces them. The null test on both sides lets a null VersionID
                ' match a null version, which a plain = would not.
                conn.ExecUnsecure("delete from Attachments where Entity = @P1 and EntityType = 2 and AttachmentFileName = @P2 and ((VersionID is null and @P3 is null) or VersionID = @P3)", New Object() {info.ID, fileName, version})
            End If
            ' Only info.ID was given for an existing record, so its HID is read back.
            info.HID = conn.QueryUnsecure("select HID from BacoDiscussions where ID = @P1", info.ID, EDLQueryOptions.SingleValue)
        End If

        AddAttachment(info.ID, version, fileName, file.Data)
        If fixedFileAttachments IsNot Nothing Then
            ' Fixed attachments without bytes are skipped. The others go under the same record and
            ' version, with their own file names.
            For Each attachment In fixedFileAttachments.Where(Function(x) x.Data IsNot Nothing)
                AddAttachment(info.ID, version, attachment.FileName, attachment.Data)
            Next
        End If
        info.Document.ID = info.ID.ToString()
        info.Document.HID = CInt(info.HID)
    End Sub

    Private Sub SetProps(document As Exact.Repository.BusinessComponent, info As MergeResults.SaveDocumentInformation, fileName As String)
        With document
            ' The file name is used only when DocumentSubject is Nothing. An empty subject is
            ' kept.
            .Prop("Subject").Value = If(info.DocumentSubject, fileName)
            .Prop("Filename").Value = fileName
            .Prop("Type").Value = info.DocumentType
            .Prop("ProjectNr").Value = info.ProjectNr
            .Prop("Class_01").Value = info.Assortment
            .Prop("Item").Value = info.ItemCode
            .Prop("Associate").Value = info.CustomerID
            .Prop("AccContactID").Value = info.ContactID
            ' An unset security level is stored as 10, and an unset resource becomes the current
            ' user's resource.
            .Prop("SecurityLevel").Value = If(info.SecurityLevel, 10)
            .Prop("Person").Value = If(info.Resource, env.ResourceID)
            .Prop("OpportunityID").Value = info.Opportunity
            ' Tags are joined by ";", so {"a", "b"} is stored as "a;b". An empty list stores
            ' Nothing. The list itself must not be Nothing.
            .Prop("Tags").Value = If(info.Tags.Count = 0, Nothing, String.Join(";", info.Tags))
        End With
    End Sub

    ''' <summary>
    ''' Each row gets a fresh GUID. The extension is stored without its dot, so "Report.pdf" gives
    ''' "pdf", and a name without an extension gives "".
    ''' </summary>
    Private Sub AddAttachment(documentID As Object, version As Object, fileName As String, data As Byte())
        conn.ExecUnsecure("insert into Attachments (ID, Entity, EntityType, VersionID, Attachment, AttachmentFileName, AttachmentFileExtension) values (@P1, @P2, 2, @P3, @P4, @P5, @P6)",
                          New Object() {Guid.NewGuid(), documentID, version, data, fileName, IO.Path.GetExtension(fileName).TrimStart("."c)})
    End Sub
End Class
