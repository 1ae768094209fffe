Imports System.Web
Imports Exact.Core

''' <summary>
''' Buffers error entries during an HTTP request so they can still be
''' logged when a full rollback discards the EDL errors log table together with EDL changes.
''' Entries for the same request are collected on the current HttpContext (Scope = Request)
''' and flushed later from the exception handler.
''' </summary>
Public Module PendingLog
    Private Const ITEMS_KEY As String = "QuavaVan_PendingLog"

    ''' <summary>
    ''' Adds a log entry to the pending log. If no HttpContext is available (e.g. batch processors,
    ''' scheduled tasks), the message is logged directly.
    ''' </summary>
    ''' <param name="env">The environment object</param>
    ''' <param name="message">The message to buffer or log directly</param>
    Public Sub Add(ByRef env As Environment, message As String)
        Dim ctx As HttpContext = HttpContext.Current
        If ctx Is Nothing Then
            ' Outside a web request there is no buffer to flush later, so the message goes
            ' straight to the process log.
            env.LogProcess("EasyVerify", ProcessLogTypes.Exception, message)
            Return
        End If

        ' HttpContext.Items lives only for the current request, so messages that are never
        ' flushed are lost when it ends.
        Dim items As List(Of String) = TryCast(ctx.Items(ITEMS_KEY), List(Of String))
        If items Is Nothing Then
            items = New List(Of String)()
            ctx.Items(ITEMS_KEY) = items
        End If
        items.Add(message)
    End Sub

    ''' <summary>
    ''' Writes all buffered messages of the current request to the EDL error log and clears the buffer.
    ''' </summary>
    ''' <param name="env">The environment object</param>
    Public Sub Flush(ByRef env As Environment)
        Dim ctx As HttpContext = HttpContext.Current
        If ctx Is Nothing Then Return

        Dim items As List(Of String) = TryCast(ctx.Items(ITEMS_KEY), List(Of String))
        If items Is Nothing OrElse items.Count = 0 Then Return
        ' The key is removed before logging. A second Flush therefore writes nothing twice,
        ' and any Add made meanwhile starts a fresh list.
        ctx.Items.Remove(ITEMS_KEY)

        For Each msg As String In items
            ' Each message is logged on its own, so one failure does not skip the rest.
            Try
                env.LogError(ctx, msg)
            Catch ex As Exception
                ' Swallow exceptions so that a logging failure does not mask the original error in the exception handler
            End Try
        Next
    End Sub

End Module
