' Routes synchronisation log messages either to the environment's process log or into an in-memory
' list, depending on the flag given at construction. The constructor fixes the process name from
' the mode and reads a user setting that decides whether info messages are kept. Warnings and
' errors are always recorded. When buffering, each entry is prefixed with its level and read back
' through GetMessages.
Imports System.Collections.Generic
Imports Exact.Core

Namespace Infra
    Public Class Logger
        Enum Modes
            CalenderSend
            CalenderReceive
            CalenderCategory
            CalenderAll
            Email
        End Enum

        ''' <summary>
        ''' Set once in the constructor from the mode and passed as the process name on every
        ''' environment log call.
        ''' </summary>
        Private ReadOnly LOG_PROCESS_NAME_O365 As String
        Private Messages As List(Of String) = New List(Of String)()
        Private env As Environment
        Private LogToEnvironment As Boolean

        Private DoLogInfo As Boolean

        Public Sub New(ByRef env As Environment, LogToEnvironment As Boolean, mode As Modes)
            Me.env = env
            Me.LogToEnvironment = LogToEnvironment
            If Not mode = Modes.Email Then
                If mode = Modes.CalenderSend Then
                    LOG_PROCESS_NAME_O365 = "GarlaLix.Jobs.CalenderSynchSend"
                ElseIf mode = Modes.CalenderReceive Then
                    LOG_PROCESS_NAME_O365 = "GarlaLix.Jobs.CalenderSynchReceive"
                ElseIf mode = Modes.CalenderCategory Then
                    LOG_PROCESS_NAME_O365 = "GarlaLix.Jobs.CalenderCategorySynch"
                ElseIf mode = Modes.CalenderAll Then
                    LOG_PROCESS_NAME_O365 = "GarlaLix.Jobs.CalenderSynch"
                Else
                    LOG_PROCESS_NAME_O365 = "GarlaLix.Jobs.UnknownType"
                End If

            Else
                LOG_PROCESS_NAME_O365 = "GarlaLix.Jobs.EmailSynch"
            End If

            ' Email mode reads the email setting and every calendar mode reads the calendar one; a
            ' missing setting defaults to 0, so info logging stays off unless the value is
            ' nonzero.
            Dim name = If(mode = Modes.Email, "GarlaLixEmailLogInfo", "GarlaLixCalendarLogInfo")

            DoLogInfo = env.Setting(SettingType.User, name, 0) <> 0

            ' In environment mode the list keeps its field-initialised empty value, so GetMessages
            ' returns an empty list.
            If LogToEnvironment Then Return

            Messages = New List(Of String)()
        End Sub

        Public Sub LogInfo(msg As String)
            If Not DoLogInfo Then Return

            If LogToEnvironment Then
                env.LogProcess(LOG_PROCESS_NAME_O365, ProcessLogTypes.Information, msg)
                Return
            End If

            Messages.Add($"Info: {msg}")
        End Sub

        Public Sub LogWarning(msg As String)
            If LogToEnvironment Then
                env.LogProcess(LOG_PROCESS_NAME_O365, ProcessLogTypes.Warning, msg)
                Return
            End If

            Messages.Add($"Warning: {msg}")
        End Sub

        Public Sub LogError(msg As String)
            If LogToEnvironment Then
                env.LogProcess(LOG_PROCESS_NAME_O365, ProcessLogTypes.Error, msg)
                Return
            End If

            Messages.Add($"Error: {msg}")
        End Sub

        Public Sub LogError(msg As String, ByRef ex As Exception)
            ' For example, "Sync failed" with message "Timeout" and no inner exception becomes
            ' "Sync failed: Timeout. " followed by a line break and the stack trace.
            msg = msg & ": " & ex.Message & ". " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, "")
            msg = msg & vbCrLf & ex.StackTrace

            LogError(msg)
        End Sub

        Public Function GetMessages() As List(Of String)
            Return Me.Messages
        End Function
    End Class
End Namespace
