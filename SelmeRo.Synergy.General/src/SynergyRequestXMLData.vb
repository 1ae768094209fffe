''' <summary>
''' Holds one request's raw XML and the records read from it.
''' </summary>
Public Class SynergyRequestXMLData
	Public Property ID As String
	Public Property Xml As String
	''' <summary>
	''' A list of dictionaries. Each dictionary is a record, where the key is the column name and the value is a SynergyRequestXMLDataColumn.
	''' </summary>
	''' <returns></returns>
	Public Property Records As New List(Of Dictionary(Of String, SynergyRequestXMLDataColumns))
End Class

''' <summary>
''' Member values follow declaration order; adding members only at the end keeps existing values
''' unchanged.
''' </summary>
Public Enum SynergyRequestXMLDataColumnNames
	HID
	ID
	ExternalKey
	Requested
	AddenumText
	ConnectedRequestType
	ConnectedRequestID
	Email
	ClientGroup
	CompanyGroup
	ProcedureName
	DueDate
	''' <summary>
	''' Naam van de (relevante) signer.
	''' </summary>
	Name
End Enum

''' <summary>
''' One column of a record read from a request's XML data.
''' </summary>
Public Class SynergyRequestXMLDataColumns
	Public Property Name As String
	Public Property Type As String
	Public Property Value As String
End Class
