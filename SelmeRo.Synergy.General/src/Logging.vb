''' <summary>
''' Writes each message to the environment's process log. When the second constructor gets
''' LogToString True, it also keeps a copy in memory, prefixed with its kind: Error, Info, Start or
''' End. ToString joins those copies with CRLF. It returns an empty string when no list was created,
''' so the one-argument constructor logs only to the environment.
''' </summary>
Public Class Logging
	Private ReadOnly env As Exact.Core.Environment
	Private messages As List(Of String)

	Public Sub New(ByRef env As Exact.Core.Environment)
		Me.env = env
	End Sub

	Public Sub New(ByRef env As Exact.Core.Environment, LogToString As Boolean)
		Me.env = env
		If LogToString Then
			Me.messages = New List(Of String)
		End If
	End Sub

	Public Overrides Function ToString() As String
		If messages Is Nothing Then
			Return ""
		Else
			Return Join(messages.ToArray, vbCrLf)
		End If
	End Function

	Public Sub LogError(msg As String)
		LogError(msg, Nothing)
	End Sub

	Public Sub LogError(msg As String, ByRef ex As Exception)
		If ex IsNot Nothing Then
			msg = $"{msg}: {ex.Message}"
			' The inner message is added only when it differs from the outer one, so repeated text
			' isn't logged twice. For example, "Save failed" with "Timeout" gives "Save failed:
			' Timeout".
			If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message <> ex.Message Then
				msg = $"{msg}. {ex.InnerException.Message}"
			End If
		End If
		If messages IsNot Nothing Then
			messages.Add($"Error: {msg}")
		End If
		env.LogProcess(Exact.Core.ProcessLogTypes.pltError, msg)
	End Sub

	Public Sub LogInfo(msg As String)
		If messages IsNot Nothing Then
			messages.Add($"Info: {msg}")
		End If
		env.LogProcess(Exact.Core.ProcessLogTypes.pltInfo, msg)
	End Sub

	Public Sub LogStart(msg As String)
		If messages IsNot Nothing Then
			messages.Add($"Start: {msg}")
		End If
		env.LogProcess(Exact.Core.ProcessLogTypes.pltStart, msg)
	End Sub

	Public Sub LogEnd(msg As String)
		If messages IsNot Nothing Then
			messages.Add($"End: {msg}")
		End If
		env.LogProcess(Exact.Core.ProcessLogTypes.pltEnd, msg)
	End Sub

End Class
