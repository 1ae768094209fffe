' Stand-in for the parts of the host ERP's SDK that SelmeRo (003-009) calls: the process log,
' roles, human IDs, the update builder, document attachments on requests and the standard
' request delete. Plain behaviour only.
Imports System.Web
Imports Exact.Data

Namespace Exact.Core

    Public Enum ProcessLogTypes
        pltStart
        pltEnd
        pltInfo
        pltError
        [Error] = pltError
    End Enum

    ''' <summary>The status of a request record that has been entered and not yet handled.</summary>
    Public Enum ReqeustRecordStatuses
        Inserted = 0
    End Enum

    Partial Public Class Environment
        ''' <summary>The process log of a job: one line on the host's output.</summary>
        Public Sub LogProcess(type As ProcessLogTypes, message As String)
            Console.WriteLine(type.ToString() & ": " & message)
        End Sub

        ''' <summary>The administrator holds every role; other users none.</summary>
        Public Function IsUserInRole(role As Object, Optional company As String = "", Optional division As String = "", Optional level As Integer = 0) As Boolean
            Return IsAdmin
        End Function
    End Class

    ''' <summary>The number by which users know a record (its HID), as text and back.</summary>
    Public Module Tools
        Public Function FormatHumanID(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Return value.ToString().Trim()
        End Function

        Public Function ParseHumanID(value As String) As Integer
            Dim result As Integer
            Integer.TryParse(If(value, "").Trim(), result)
            Return result
        End Function
    End Module

    Partial Public MustInherit Class ProcessBase
        Protected ReadOnly Property term As Term
            Get
                Return env.Term
            End Get
        End Property
    End Class

End Namespace

Namespace Exact.Data

    Public Enum DbType
        [String]
        Int32
        [Date]
    End Enum

    Partial Public Class QueryBuilder
        ''' <summary>With Top, rows equal to the last one would come along too; this stand-in takes Top rows.</summary>
        Public Property WithTies As Boolean

        ''' <summary>The column equals the next positional parameter (@P1, @P2, ... in the order they are appended).</summary>
        Public Sub AppendWhereParameter(column As String)
            AppendWhereParameter(column, wheres.Where(Function(w) w.Contains("@P")).Count() + 1)
        End Sub

        Public Sub AppendWhereParameter(column As String, type As DbType)
            AppendWhereParameter(column)
        End Sub

        ''' <summary>Keyset paging: the rows after the value in the sort order of the columns.</summary>
        Public Sub AppendWhere(columns As String(), value As Object, descending As Boolean)
            wheres.Add(columns(0) & If(descending, " < ", " > ") & AddValue(value))
        End Sub
    End Class

    Partial Public Class InsertBuilder
        ''' <summary>A column and its value, which travels as a parameter.</summary>
        Public Sub AppendField(column As String, value As Object)
            Dim number = 1000 + columns.Count
            Values("@P" & number) = value
            columns.Add((column, number))
        End Sub
    End Class

    ''' <summary>Builds an update statement: values set travel as parameters, the where clause takes positional ones.</summary>
    Partial Public Class UpdateBuilder
        Implements ISqlBuilder

        Private ReadOnly sets As New List(Of String)
        Private ReadOnly wheres As New List(Of String)

        Public Sub New(conn As EDLConnection)
        End Sub

        Public Property Table As String
        Public ReadOnly Property Values As New Dictionary(Of String, Object) Implements ISqlBuilder.Values

        Public Sub AppendSetValue(column As String, value As Object)
            Dim name = "@U" & (Values.Count + 1)
            Values(name) = value
            sets.Add(column & " = " & name)
        End Sub

        Public Sub AppendWhereParameter(column As String, Optional parameterNumber As Integer = 0)
            wheres.Add(column & " = @P" & If(parameterNumber > 0, parameterNumber, wheres.Count + 1))
        End Sub

        Public Function ToSql() As String Implements ISqlBuilder.ToSql
            Return "update " & Table & " set " & String.Join(", ", sets) & If(wheres.Count = 0, "", " where " & String.Join(" and ", wheres))
        End Function
    End Class

End Namespace

Namespace Exact.Documents.Common

    ''' <summary>Documents attached to a request: a document (BacoDiscussions) with the file (Attachments).</summary>
    Partial Public Class DocFunctionsInc
        Private ReadOnly env As Exact.Core.Environment

        Public Sub New(env As Exact.Core.Environment)
            Me.env = env
        End Sub

        Public Function InsertDocumentAttachment(requestID As Object, documentType As Integer, fileName As String, data As Byte()) As Guid
            Dim id = Guid.NewGuid()
            env.Connection.ExecUnsecure("insert into BacoDiscussions (ID, Type, Status, Subject, RequestID, SysCreated) values (@P1, @P2, 30, @P3, @P4, getdate())", New Object() {id, documentType, fileName, requestID})
            env.Connection.ExecUnsecure("insert into Attachments (Entity, AttachmentFileName, AttachmentFileExtension, Attachment) values (@P1, @P2, @P3, @P4)", New Object() {id, fileName, IO.Path.GetExtension(fileName).TrimStart("."c).ToLowerInvariant(), data})
            Return id
        End Function
    End Class

End Namespace

Namespace Exact.Repository

    Public Enum ERComponentRelationType
        DETAILHEADER
    End Enum

End Namespace

Namespace Exact.Workflow

    ''' <summary>The host's standard delete of a request: the request and its tasks.</summary>
    Partial Public Class DeleteRequest
        Private env As Exact.Core.Environment

        Public Sub Init(env As Exact.Core.Environment, relation As Exact.Repository.ERComponentRelationType, reserved As String)
            Me.env = env
        End Sub

        Public Property ID As Object
        Public Property EntryGuid As Object
        Public Property OpportunityID As Object
        Public Property ProcessFlowTemplate As Object
        Public Property Stage As Object
        Public Property TimesheetAction As Object

        Public Sub Delete()
            env.Connection.ExecUnsecure("delete from RequestTasks where RequestID = @P1", ID)
            env.Connection.ExecUnsecure("delete from Absences where ID = @P1", ID)
        End Sub
    End Class

End Namespace

Namespace Exact.Data

    Partial Public Class DeleteBuilder
        Public Sub AppendWhereParameter(column As String, parameterNumber As Integer)
            Where = If(String.IsNullOrEmpty(Where), "", Where & " and ") & column & " = @P" & parameterNumber
        End Sub
    End Class

End Namespace
