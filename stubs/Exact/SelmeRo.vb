' Stand-in for the parts of the host ERP's SDK that SelmeRo (003-009) calls: the process log,
' roles, human IDs, the update builder, document attachments on requests and the standard
' request delete. Plain behaviour only.
Imports System.Web
Imports Exact.Data

Namespace Exact.Core

    ''' <summary>The status of a request record that has been entered and not yet handled.</summary>
    Public Enum ReqeustRecordStatuses
        Inserted = 0
    End Enum

    Partial Public Class Environment
        ''' <summary>The process log of a job: one line on the host's output.</summary>
        Public Sub LogProcess(type As ProcessLogTypes, message As String)
            Console.WriteLine(type.ToString() & ": " & message)
        End Sub

    End Class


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

        Public Sub AppendWhereParameter(column As String, type As DbType)
            AppendWhereParameter(column)
        End Sub

        ''' <summary>Keyset paging: the rows after the value in the sort order of the columns.</summary>
        Public Sub AppendWhere(columns As String(), value As Object, descending As Boolean)
            wheres.Add(columns(0) & If(descending, " < ", " > ") & AddValue(value))
        End Sub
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

