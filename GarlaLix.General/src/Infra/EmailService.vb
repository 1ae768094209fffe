' Reads mail for a list of users through a GraphService and hands each folder's messages to a
' SynergyService for storage. ReceiveEmailItems first calls InitFolders for all users, then for
' each user reads the inbox folders and, when the outbox flag is set, the sent folders. After each
' read, it copies the delta link returned per folder onto the matching entry in MailFolders or
' MailFoldersOut, and passes the messages on with the matching MailSetting. An exception for one
' user is logged, that user's MailFolders is set to Nothing, and the loop goes on to the next
' user.
Imports GarlaLix.General.Models
Imports GarlaLix.General.Models.Mail.Message
Imports GarlaLix.General.Models.Settings

Namespace Infra
  Public Class EmailService
    Private ReadOnly graph As GraphService
    Private ReadOnly logger As Logger
    ''' <summary>
    ''' Decides whether sent folders are both initialized and read.
    ''' </summary>
    Private ReadOnly IncludeOutbox As Boolean
    Private ReadOnly ctx As O365Context

    Public Sub New(ByRef ctx As O365Context, ByRef logger As Logger, IncludeOutbox As Boolean)
      Me.ctx = ctx
      graph = New GraphService(ctx, logger)
      Me.logger = logger
      Me.IncludeOutbox = IncludeOutbox
    End Sub

    Public Sub InitFolders(ByRef users As List(Of User), ByRef folders As List(Of MailSetting))
      logger.LogInfo("Validate mailfolders")
      If graph Is Nothing Then
        logger.LogError("Validate mailfolders: graph is nothing")
        Exit Sub
      End If
      For Each user In users
        graph.InitMailFolders(user, folders, IncludeOutbox)
      Next
    End Sub

    Public Sub ReceiveEmailItems(ByRef users As List(Of User), ByRef folders As List(Of MailSetting))
      Dim synergyService = New SynergyService(ctx, logger)
      If graph Is Nothing Then
        logger.LogError("Receive e-mail: graph is nothing")
        Exit Sub
      End If
      ' Folders are set up for every user before any user's mail is read.
      InitFolders(users, folders)
      For Each user In users
        logger.LogInfo(String.Format("Reading e-mail in inbox for: {0}", user.EMail))
        Try
          Dim emails = graph.GetEmails(user, folders, True)
          If emails IsNot Nothing Then
            ' The result is keyed by folder name; the total sums the message collections of all
            ' folders, e.g. folders holding 3 and 5 messages log 8.
            Dim messageCount = 0
            For Each folder In emails.Values
              messageCount += folder.Value.Count
            Next
            logger.LogInfo(String.Format("{0} e-mail-items found in inbox for: {1}", messageCount, user.EMail))
            For Each folder In emails
              For Each userMailFolder In user.MailFolders
                ' The comparison ignores case, and only the first matching folder gets the new
                ' delta link.
                If String.Compare(userMailFolder.Name, folder.Key, True) = 0 Then
                  userMailFolder.DeltaLink = folder.Value.DeltaLink
                  Exit For
                End If
              Next
              ' SingleOrDefault yields Nothing when no setting matches and throws when two
              ' settings match. That exception lands in the Catch below.
              Dim mailFolderSetting = folders.SingleOrDefault(Function(x) String.Compare(x.Folder, folder.Key, True) = 0)
              ' True stores the items as inbox mail, while the sent-items pass below passes False.
              synergyService.StoreEmailItems(user, folder.Value.Value, mailFolderSetting, True)
            Next
          Else
            logger.LogInfo(String.Format("No e-mail items found in inbox for: {0}", user.EMail))
          End If
          If IncludeOutbox Then
            logger.LogInfo(String.Format("Reading e-mail in sent items for: {0}", user.EMail))
            emails = graph.GetEmails(user, folders, False)
            If emails IsNot Nothing Then
              Dim messageCount = 0
              For Each folder In emails.Values
                messageCount += folder.Value.Count
              Next
              logger.LogInfo(String.Format("{0} e-mail-items found in sent items for: {1}", messageCount, user.EMail))
              For Each folder In emails
                For Each userMailFolder In user.MailFoldersOut
                  If String.Compare(userMailFolder.Name, folder.Key, True) = 0 Then
                    userMailFolder.DeltaLink = folder.Value.DeltaLink
                    Exit For
                  End If
                Next
                Dim mailFolderSetting = folders.SingleOrDefault(Function(x) String.Compare(x.Folder, folder.Key, True) = 0)
                synergyService.StoreEmailItems(user, folder.Value.Value, mailFolderSetting, False)
              Next
            Else
              logger.LogInfo(String.Format("No e-mail items found in sent items for: {0}", user.EMail))
            End If
          End If
        Catch ex As Exception
          logger.LogError($"Error receiving e-mail items for user {user.FullName}: {ex.Message}. {ex.InnerException?.Message}. Stacktrace: {ex.StackTrace}.")
          ' Drops the user's inbox folder list, including delta links already set in this pass.
          ' MailFoldersOut is left unchanged.
          user.MailFolders = Nothing
        End Try
      Next
    End Sub
  End Class
End Namespace
