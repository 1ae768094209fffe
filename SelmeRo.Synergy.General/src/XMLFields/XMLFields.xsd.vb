' Defines the table root element, which System.Xml.Serialization maps to and from XML with no
' namespace. Id, key, total and AddOnKey are simple values. Rows is a rows element that wraps row
' items. Data and parameters are untyped objects. Each property only reads or writes its backing
' field, with no checks. Option Strict Off allows late-bound conversions in this file.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace XMLFields
'''<remarks/>
<System.SerializableAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
 System.Xml.Serialization.XmlRootAttribute(Namespace:="", IsNullable:=False)>
Public Class table
	Inherits Object

	Private idField As String

	Private rowsField As tableRow()

	Private keyField As String

	''' <summary>
	''' Byte limits total and AddOnKey to 0–255, so an XML value outside that range makes
	''' deserialization fail.
	''' </summary>
	Private totalField As Byte

	Private addOnKeyField As Byte

	Private dataField As Object

	Private parametersField As Object

	''' <remarks/>
	Public Property id() As String
		Get
			Return Me.idField
		End Get
		Set
			Me.idField = value
		End Set
	End Property

	''' <remarks/>
	<System.Xml.Serialization.XmlArrayItemAttribute("row", IsNullable:=False)>
	Public Property rows() As tableRow()
		Get
			Return Me.rowsField
		End Get
		Set
			Me.rowsField = value
		End Set
	End Property

	''' <remarks/>
	Public Property key() As String
		Get
			Return Me.keyField
		End Get
		Set
			Me.keyField = value
		End Set
	End Property

	''' <remarks/>
	Public Property total() As Byte
		Get
			Return Me.totalField
		End Get
		Set
			Me.totalField = value
		End Set
	End Property

	''' <remarks/>
	Public Property AddOnKey() As Byte
		Get
			Return Me.addOnKeyField
		End Get
		Set
			Me.addOnKeyField = value
		End Set
	End Property

	''' <remarks/>
	Public Property data() As Object
		Get
			Return Me.dataField
		End Get
		Set
			Me.dataField = value
		End Set
	End Property

	''' <remarks/>
	Public Property parameters() As Object
		Get
			Return Me.parametersField
		End Get
		Set
			Me.parametersField = value
		End Set
	End Property
End Class
End Namespace
