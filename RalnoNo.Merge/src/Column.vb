' Describes one merge column: its name, original name, integer handling, formatting and binary
' settings. Formatting is set through FormattingOptionAsString, whose one-character code is
' translated into the FormattingOptions enum. FormattingOption itself is excluded from XML, so
' only the code string is serialized. IntegerType accepts just "V" or "D" and rejects anything
' else.
Imports System.Xml.Serialization

<Serializable()> _
Public Class Column


    Public Property ID As String
    Public Property ColumnName As String
    Public Property OriginalColumnName As String

    Private _FormattingOption As FormattingOptions = FormattingOptions.None
    Private _FormattingOptionAsString As String


    Public Property PreventDoubleSpacing As Boolean

    ' Geheel getal formattering. 
    ' V=als Verwijzing > geen formattering, en gedraagt zich als den verwijzing.
    ' D=als DB>Waarde formattering aangepast op precisie/schaal uit database: zonder decimalen als heel getal in DB is.
    Private mIntegerType As String
    Public Property IntegerType As String
        Get
            Return mIntegerType
        End Get
        Set(value As String)
            ' Any other value throws, including Nothing, which VB compares as an empty string. An
            ' IntegerType therefore stays Nothing only while the setter is never called.
            If value <> "V" AndAlso value <> "D" Then
                Throw New Exception("Unknown IntegerType option: " & value)
            Else
                mIntegerType = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' XmlSerializer does not write these XmlIgnore members, so after deserialization they hold
    ''' their defaults.
    ''' </summary>
    <XmlIgnore()>
    Public Property ColumnNameUnformatted As String

    <XmlIgnore()>
    Public Property InUseAsParamToList As Boolean

    <XmlIgnore()>
    Public Property ColumnNameAsParameter As String

    ''' <summary>
    ''' This value is rebuilt on load when XmlSerializer sets FormattingOptionAsString, which calls
    ''' InitFormattingOption.
    ''' </summary>
    <XmlIgnore()>
    Public Property FormattingOption As FormattingOptions
        Get
            Return _FormattingOption
        End Get
        Set(value As FormattingOptions)
            _FormattingOption = value
        End Set
    End Property

    ''' <summary>
    ''' Resets to None first, then maps the single-character codes "0" to "9" and "A" to "E" to enum
    ''' values. Nothing or an empty string leaves None, and any other code, for example "F" or "00",
    ''' throws.
    ''' </summary>
    Private Sub InitFormattingOption(code As String)

        _FormattingOption = FormattingOptions.None

        If code Is Nothing = False Then

            If code.Length > 0 Then

                Select Case code

                    Case "0"
                        FormattingOption = FormattingOptions.UpperCase

                    Case "1"
                        FormattingOption = FormattingOptions.LowerCase

                    Case "2"
                        FormattingOption = FormattingOptions.Date_dd_mm_yyyy


                    Case "3"
                        FormattingOption = FormattingOptions.Date_dd_mm_yyyy_HH_mm

                    Case "4"
                        FormattingOption = FormattingOptions.Date_dd_mmmm_yyyy


                    Case "5"
                        FormattingOption = FormattingOptions.Number_Decimal

                    Case "6"
                        FormattingOption = FormattingOptions.Number_Decimal_With_Thousand_Sep

                    Case "7"
                        FormattingOption = FormattingOptions.Integer

                    Case "8"
                        FormattingOption = FormattingOptions.Integer_With_Thousand_Sep

                    Case "9"
                        FormattingOption = FormattingOptions.Time

                    Case "A"
                        FormattingOption = FormattingOptions.HID

                    Case "B"
                        FormattingOption = FormattingOptions.Boolean_0_1

                    Case "C"
                        FormattingOption = FormattingOptions.Boolean_Yes_No_upper

                    Case "D"
                        FormattingOption = FormattingOptions.Boolean_yes_no_lower

                    Case "E"
                        FormattingOption = FormattingOptions.FirstCharacterUpperCase

                    Case Else
                        Throw New Exception("Unknown Formatting option: " & code)

                End Select

            End If

        End If

    End Sub

    Public Property FormattingOptionAsString As String
        Get
            Return _FormattingOptionAsString
        End Get
        Set(value As String)
            ' The raw string is stored before parsing. If the setter throws on an unknown code,
            ' that code stays in FormattingOptionAsString while FormattingOption is left at None.
            _FormattingOptionAsString = value
            InitFormattingOption(value)
        End Set
    End Property

    Public Property BinaryType As String

    Public Property BinaryAction As String

End Class
