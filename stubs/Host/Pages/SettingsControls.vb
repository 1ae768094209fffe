' The host's settings frame shows an add-on's settings control (*.ascx) whose class is a page (its
' file has the Page directive, such as QuavaVanSettings.ascx) as that page: it is compiled from a copy
' named *.ascx.aspx beside it, so that the other *.ascx files stay user controls (web parts).
Imports System.IO
Imports System.Web
Imports System.Web.UI

Public Class SettingsControlHandlerFactory
    Implements IHttpHandlerFactory

    Public Function GetHandler(context As HttpContext, requestType As String, url As String, pathTranslated As String) As IHttpHandler Implements IHttpHandlerFactory.GetHandler
        Dim copy = pathTranslated & ".aspx"
        If Not File.Exists(copy) OrElse File.GetLastWriteTimeUtc(copy) < File.GetLastWriteTimeUtc(pathTranslated) Then File.Copy(pathTranslated, copy, True)
        Return PageParser.GetCompiledPageInstance(context.Request.FilePath & ".aspx", copy, context)
    End Function

    Public Sub ReleaseHandler(handler As IHttpHandler) Implements IHttpHandlerFactory.ReleaseHandler
    End Sub
End Class
