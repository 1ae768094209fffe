''' <summary>
''' Serves a definition's generated script as a plain-text ".bas" file download. Page_Load checks
''' page access, reads the "ID" query value and proceeds only when it parses as a GUID. It then
''' looks up the definition's title to build FileName and gets the script text from GenerateScript.
''' DoExport writes these two fields to the response, so both are set before it runs. A missing or
''' empty ID calls DataNotFound, and a non-GUID ID produces no export.
''' </summary>
Public Class RalnoNoDefinitionVBScript
  Inherits Exact.Web.UI.Page.Base

#Region "Private"

  Private DefinitionID As String
  Private VBScript As String
  Private FileName As String

#End Region 'Private

#Region "Global"

  Private mDataHelper As General.DataHelper = Nothing
  ''' <summary>
  ''' Created on first use from conn and env, then reused for the rest of the request.
  ''' </summary>
  Private ReadOnly Property DataHelper As General.DataHelper
    Get
      If mDataHelper Is Nothing Then
        mDataHelper = New General.DataHelper(conn, env)
      End If
      Return mDataHelper
    End Get
  End Property

#End Region 'Global

#Region "Eventhandlers"

  Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
    MyBase.MultiBrowserSupport = True
    AppUserLicenseType = Exact.Common.UserLicenseType.FullUser
    AppSecurityLevel = Exact.Core.SecurityLevels.View
    MyBase.IgnoreCallStack = True
  End Sub

  Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    'Exact.Security
    If (Not General.Security.HasPageAccess(env)) Then
      AccessDenied()
    End If
    'Exact.Security

    DefinitionID = Request.QueryString("ID")
    If DefinitionID Is Nothing OrElse DefinitionID.Length = 0 Then
      DataNotFound()
    Else

      Dim MyID As Guid
      If (Guid.TryParse(DefinitionID, MyID)) Then

        Dim TitleObject As Object = DataHelper.SingleValue("RalnoNoDefs", "ID", DefinitionID, "Title")

        If TitleObject IsNot Nothing Then
          ' A title "Invoice" gives "Easy WordMerge - Invoice.bas", with the prefix taken from
          ' term 421000. When no title is found, FileName keeps its previous value.
          FileName = term.String(421000, "Easy WordMerge") & " - " & CStr(TitleObject) & ".bas"
          FileName = General.Functions.ReplaceIllegalFileNameChars(FileName)
        End If

        VBScript = General.VBScriptFunctions.GenerateScript(conn, env, DefinitionID)

        DoExport()

      End If
    End If
  End Sub

#End Region 'Eventhandlers

#Region "Functions"

  Private Sub DoExport()
    ' Removes buffered page output and headers so the response carries only the script.
    Response.Clear()
    Response.ClearHeaders()
    ' A value of -1 makes the response already expired, so browsers do not reuse a cached copy.
    Response.Expires = -1
    Response.ContentType = "text/plain"
    Response.AddHeader("Content-Disposition", "attachment;filename=""" & FileName & """")
    Response.Write(VBScript)
    ' Ends the request here, so no normal page markup is appended after the script.
    Response.End()
  End Sub

#End Region 'Functions



End Class
