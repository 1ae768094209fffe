' Checks whether a BacoDiscussions document with the given ID has at least one attachment of
' entity type 2 whose version matches the document's, where both versions being NULL also counts
' as a match. For merge type "M", the attachment's file extension must also be in the supported
' template extension list. An ID that is Nothing, empty or whitespace returns False without
' querying.
Imports Exact.Core
Imports Exact.Data
Imports Exact.Common

Public Module DocumentAttachmentHelpers

  ''' <summary>True if a document exists which contains at least 1 attachment.</summary>
  Public Function HasValidAttachment(ByRef conn As EDLConnection, ByRef env As Environment,
                                     ByVal DocumentID As String, ByVal AttachmentMergeType As String) As Boolean

    If DocumentID Is Nothing OrElse String.IsNullOrEmpty(DocumentID) OrElse String.IsNullOrWhiteSpace(DocumentID) Then Return False

    'Attachment exists
    Dim qb As New QueryBuilder(conn)
    With qb
      .Top = 1
      .Select = "bd.ID"
      .From = "BacoDiscussions bd"
      .AppendFrom(JoinType.InnerJoin, "BacoDiscussionFixedTypes t", "t.TypeID = bd.Type")
      .AppendFrom(JoinType.InnerJoin, "Attachments a", "a.Entity = bd.ID and a.EntityType = 2 and ((a.VersionID is null and bd.Version is null) or a.VersionID = bd.Version)")
      .AppendWhereParameter("bd.ID", 1)
      If AttachmentMergeType = "M" Then .AppendWhere("a.AttachmentFileExtension", Operators.In, Enums.GetSupportedTemplateFileExtensions)
    End With
    Dim values As Object = conn.Query(qb, DocumentID, EDLQueryOptions.ReturnScalar)
    If values Is Nothing Then
      Return False
    Else
      Return True
    End If

  End Function


End Module
