' Holds the settings for one merge: a definition ID, selection fields that filter the data, fixed
' merge and file attachments, and an output format. The shorter AddSelectionField overloads
' default to Equals and a literal value, and all of them pass through the four-argument form. Each
' field turns its operator into a comparison token.
Imports RalnoNo.Actions

Public Class MergeConfiguration
    Property DefinitionID As String
    Property SelectionFields As New List(Of SelectionField)
    Property FixedMergeAttachments As New List(Of BinaryDocument)
    Property FixedFileAttachments As New List(Of BinaryDocument)
    Property Format As RalnoNo.Merge.OutputFormat

    Public Class SelectionField
        Property Name As String
        Property Value As Object
        Property ValueMustBeLiteral As Boolean = True
        ''' <summary>
        ''' These defaults match what the shorter AddSelectionField overloads pass, so a field built
        ''' directly behaves like one added with a name and value only.
        ''' </summary>
        Property QueryOperator As Operators = Operators.Equals

        Public ReadOnly Property OperatorString As String
            Get
                Select Case QueryOperator
                    Case Operators.Equals
                        Return "="
                    Case Operators.GreaterThenOrEqual
                        Return ">="
                    Case Operators.LessThen
                        Return "<"
                    Case Operators.In
                        Return "IN"
                    Case Else
                        ' Every member of Operators has a case above, so this is reached only for
                        ' a value outside the enum, and the message shows its number.
                        Throw New Exception("Not implemented, operator: " & CInt(QueryOperator))
                End Select
            End Get
        End Property

        Public Enum Operators
            Equals
            LessThen
            GreaterThenOrEqual
            [In]
        End Enum
    End Class

    Public Sub AddSelectionField(Name As String, Value As Object)
        AddSelectionField(Name, Value, SelectionField.Operators.Equals, True)
    End Sub
    Public Sub AddSelectionField(Name As String, Value As Object, Op As SelectionField.Operators)
        AddSelectionField(Name, Value, Op, True)
    End Sub

    ''' <summary>
    ''' Both shorter overloads end here. The field is always appended, so adding the same name twice
    ''' keeps two entries.
    ''' </summary>
    Public Sub AddSelectionField(Name As String, Value As Object, Op As SelectionField.Operators, ValueMustBeLiteral As Boolean)
        Me.SelectionFields.Add(New SelectionField() With {.Name = Name, .Value = Value, .QueryOperator = Op, .ValueMustBeLiteral = ValueMustBeLiteral})
    End Sub

    ''' <summary>
    ''' A Nothing or zero-length array adds nothing and raises no error. The title is stored as the
    ''' document's Subject.
    ''' </summary>
    Public Sub AddFixedMergeAttachment(ByRef Document As Byte(), ID As String, HID As Integer, Title As String, FileName As String)
        If Document Is Nothing OrElse Document.Length = 0 Then
            Return
        End If
        Me.FixedMergeAttachments.Add(New BinaryDocument With {.Data = Document, .ID = ID, .Subject = Title, .FileName = FileName})
    End Sub

    Public Sub AddFixedFileAttachment(ByRef Document As Byte(), ID As String, HID As Integer, Title As String, FileName As String)
        If Document Is Nothing OrElse Document.Length = 0 Then
            Return
        End If
        Me.FixedFileAttachments.Add(New BinaryDocument With {.Data = Document, .ID = ID, .Subject = Title, .FileName = FileName})
    End Sub

End Class
