Imports Exact.Core
Imports Exact.Data
Imports QuavaVan.General.Models

Namespace Queries
    ''' <summary>
    ''' Reads the allowed values of QuavaVanVerifications fields from DDTests, keyed by their
    ''' DatabaseChar.
    ''' </summary>
    Public Class DDTestQueries

        ReadOnly env As Environment
        ReadOnly conn As EDLConnection

        Public Sub New(ByRef env As Environment)
            Me.env = env
            Me.conn = env.Connection
        End Sub

        ''' <summary>
        ''' Get message formats (or other validations like those) from the Data Dictionary Tests table.
        ''' </summary>
        ''' <returns>The message formats in a key-value pair dictionary</returns>
        Public Function GetMessageFormats() As Dictionary(Of String, Models.DDTest)
            Return GetDDTests("QuavaVanVerifications", "MessageFormat")
        End Function

        ''' <summary>
        ''' Get message Types (or other validations like those) from the Data Dictionary Tests table.
        ''' </summary>
        ''' <returns>The message types in a key-value pair dictionary</returns>
        Public Function GetMessageTypes() As Dictionary(Of String, Models.DDTest)
            Return GetDDTests("QuavaVanVerifications", "MessageType")
        End Function

        ''' <summary>
        ''' Get message timings (or other validations like those) from the Data Dictionary Tests table.
        ''' </summary>
        ''' <returns>The message timings in a key-value pair dictionary</returns>
        Public Function GetMessageTimings() As Dictionary(Of String, Models.DDTest)
            Return GetDDTests("QuavaVanVerifications", "MessageTiming")
        End Function

        Public Function GetActions() As Dictionary(Of String, Models.DDTest)
            Return GetDDTests("QuavaVanVerifications", "Action")
        End Function

        ''' <summary>
        ''' Get data dictionary tests (or other validations like those) from the Data Dictionary tests table.
        ''' </summary>
        ''' <returns>The Data dictionary tests in a key-value pair dictionary</returns>
        Private Function GetDDTests(TableName As String, FieldName As String) As Dictionary(Of String, Models.DDTest)
            ' Table and field names are passed as parameters @P1 and @P2 rather than concatenated
            ' into the SQL. Rows come back in SeqNr order.
            Dim result As Object = conn.QueryUnsecure("select Description, TermId, DatabaseChar from DDTests where TableName = @P1 and FieldName = @P2 order by SeqNr", New Object() {TableName, FieldName})
            ' No rows gives Nothing, not an empty dictionary, so callers must check for it.
            If result Is Nothing Then Return Nothing

            Dim retVal As New Dictionary(Of String, Models.DDTest)()
            For i As Integer = 0 To UBound(result)
                ' Dictionary.Add throws ArgumentException when two rows of one field share the
                ' same DatabaseChar.
                retVal.Add(result(i, 2), New Models.DDTest With {.Caption = result(i, 0), .CaptionID = result(i, 1), .DatabaseChar = result(i, 2)})
            Next
            Return retVal

        End Function

    End Class

End Namespace
