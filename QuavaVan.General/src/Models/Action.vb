Option Explicit On
Option Strict On

Imports Exact.Core

Namespace Models


    ''' <summary>
    ''' V2 Object to hold the Action, Timing and Type
    ''' </summary>
    Public Class ActionData
        ''' <summary>
        ''' ID and Name are plain strings; nothing here checks their format.
        ''' </summary>
        Public Property ID As String
        Public Property Name As String
        ''' <summary>
        ''' Carries the table list used by the ExecuteTable action.
        ''' </summary>
        Public Property ExecuteTable As List(Of String)
        Public Property Parameters As List(Of ActionDataParam)
        Public Property ConnectionName As String
        Public Property Path As String
        Public Property Body As String


        ''' <summary>
        ''' Excluded from XML serialization, so a deserialized instance always comes back with the
        ''' default Message.
        ''' </summary>
        <Xml.Serialization.XmlIgnore>
        Public Property Action As Verification.Actions = Verification.Actions.Message


    End Class


    Public Class ActionDataParam

        Public Property Name As String
        Public Property Value As String


    End Class

    ''' <summary>
    ''' Object to store a stored procedure
    ''' </summary>
    Public Class StoredProcedure
        Public Property ID As Integer
        Public Property Schema As String
        Public Property Name As String
        ''' <summary>
        ''' Joins schema and name with a dot, e.g. "dbo" and "GetOrders" give "dbo.GetOrders"; a
        ''' Nothing schema gives ".GetOrders".
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                Return String.Format("{0}.{1}", Me.Schema, Me.Name)
            End Get
        End Property
        Public Property Parameters As List(Of StoredProcedureParameter)

    End Class

    ''' <summary>
    ''' Object to store a stored procedure parameter
    ''' </summary>
    Public Class StoredProcedureParameter
        Public Property Position As Integer
        Public Property Name As String
        Public Property DataType As String
        ''' <summary>
        ''' Nothing when the parameter has no length limit recorded.
        ''' </summary>
        Public Property MaximumLength As Nullable(Of Integer)

    End Class

End Namespace
