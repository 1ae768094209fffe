' Classes for XmlSerializer that map a table document. The root table element has id, key, total,
' AddOnKey, data and parameters children, plus a rows list of row elements. Each row holds a
' columns list of column elements whose name, value and type are attributes. Element names come
' from the property names and are case-sensitive, so AddOnKey must appear with that capitalisation
' while the others are lowercase. The fields only back the properties and hold no logic or
' validation.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace XmlData
    ''' <summary>
    ''' The empty namespace means the root element is read and written without any XML namespace.
    ''' </summary>
    <System.Serializable(),
      DesignerCategory("code"),
      XmlType(AnonymousType:=True),
      XmlRoot([Namespace]:="", IsNullable:=False)>
    Public Class table
        Private idField As String

        Private rowsField() As tableRow

        Private keyField As String

        ''' <summary>
        ''' Byte limits total to 0 through 255, and a larger or negative number in the XML makes
        ''' deserialization fail.
        ''' </summary>
        Private totalField As Byte

        Private addOnKeyField As Byte

        ''' <summary>
        ''' Typed as Object, so callers must inspect the runtime type of whatever the serializer
        ''' produced.
        ''' </summary>
        Private dataField As Object

        Private parametersField As Object

        Public Property id() As String
            Get
                Return idField
            End Get
            Set(ByVal value As String)
                idField = value
            End Set
        End Property

        ''' <summary>
        ''' The rows element wraps one row element per entry. IsNullable False means a null entry is
        ''' left out rather than written as a nil element.
        ''' </summary>
        <XmlArrayItem("row", IsNullable:=False)>
        Public Property rows() As tableRow()
            Get
                Return rowsField
            End Get
            Set(ByVal value() As tableRow)
                rowsField = value
            End Set
        End Property

        Public Property key() As String
            Get
                Return keyField
            End Get
            Set(ByVal value As String)
                keyField = value
            End Set
        End Property

        Public Property total() As Byte
            Get
                Return totalField
            End Get
            Set(ByVal value As Byte)
                totalField = value
            End Set
        End Property

        Public Property AddOnKey() As Byte
            Get
                Return addOnKeyField
            End Get
            Set(ByVal value As Byte)
                addOnKeyField = value
            End Set
        End Property

        Public Property data() As Object
            Get
                Return dataField
            End Get
            Set(ByVal value As Object)
                dataField = value
            End Set
        End Property

        Public Property parameters() As Object
            Get
                Return parametersField
            End Get
            Set(ByVal value As Object)
                parametersField = value
            End Set
        End Property
    End Class

    <System.Serializable(),
      DesignerCategory("code"),
      XmlType(AnonymousType:=True)>
    Public Class tableRow

        Private columnsField() As tableRowColumn

        <XmlArrayItem("column", IsNullable:=False)>
        Public Property columns() As tableRowColumn()
            Get
                Return columnsField
            End Get
            Set(ByVal value() As tableRowColumn)
                columnsField = value
            End Set
        End Property
    End Class

    <System.Serializable(),
      DesignerCategory("code"),
      XmlType(AnonymousType:=True)>
    Public Class tableRowColumn

        Private nameField As String

        Private valueField As String

        Private typeField As String

        ''' <summary>
        ''' Serialized as attributes rather than child elements, so a column reads as &lt;column
        ''' name=... value=... type=.../&gt;.
        ''' </summary>
        <XmlAttribute()>
        Public Property name() As String
            Get
                Return nameField
            End Get
            Set(ByVal value As String)
                nameField = value
            End Set
        End Property

        <XmlAttribute()>
        Public Property value() As String
            Get
                Return valueField
            End Get
            Set(ByVal value As String)
                valueField = value
            End Set
        End Property

        ''' <summary>
        ''' The type is kept as text beside the value, which is also text, and nothing here converts
        ''' between them.
        ''' </summary>
        <XmlAttribute()>
        Public Property type() As String
            Get
                Return typeField
            End Get
            Set(ByVal value As String)
                typeField = value
            End Set
        End Property
    End Class
End Namespace
