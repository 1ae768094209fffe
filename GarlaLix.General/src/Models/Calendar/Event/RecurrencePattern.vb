Imports System
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
''' <summary>
''' Plain data holder read and written by Newtonsoft.Json; each JsonProperty attribute binds a
''' property to its camel-case key, so renaming a property keeps the JSON shape.
''' </summary>
Public Class RecurrencePattern
	<JsonProperty("type")>
    Public Property Type As String
	<JsonProperty("interval")>
    Public Property Interval As Integer
	''' <summary>
	''' Month and DayOfMonth stay Nothing when absent, while Interval defaults to 0.
	''' </summary>
	<JsonProperty("month")>
    Public Property Month As Integer?
	<JsonProperty("dayOfMonth")>
    Public Property DayOfMonth As Integer?
	''' <summary>
	''' Stays Nothing when "daysOfWeek" is absent, so check it before iterating.
	''' </summary>
	<JsonProperty("daysOfWeek")>
    Public Property DaysOfWeek As List(Of String)
	<JsonProperty("firstDayOfWeek")>
    Public Property FirstDayOfWeek As String
	''' <summary>
	''' Held as a string; nothing in this class checks its value.
	''' </summary>
	<JsonProperty("index")>
    Public Property Index As String

End Class
End Namespace
