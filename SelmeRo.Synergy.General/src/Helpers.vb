Imports SelmeRo.Synergy.General.XMLFields

Public Module Helpers

	''' <summary>
	''' Gets the minimum date for an request extension.
	''' </summary>
	''' <param name="StartDate">The start date.</param>
	''' <param name="Unit">The unit, see common code ACTExtensionRequestUnit.</param>
	''' <param name="Quantity">The amount of units.</param>
	''' <returns>The found date.</returns>
	''' <exception cref="System.NotImplementedException"></exception>
	Public Function GetMinimumDateForExtension(StartDate As DateTime, Unit As String, Quantity As Integer) As DateTime
		Dim Result As DateTime = StartDate
		Select Case Unit
			Case "0" ' dagen
				Result = Result.AddDays(Quantity)
			Case "1" ' weken
				Result = Result.AddDays(Quantity * 7)
			Case "2" ' maanden
				' AddMonths clamps to the month's end, so 31 January plus one month gives the last
				' day of February.
				Result = Result.AddMonths(Quantity)
			Case Else
				' Any other unit code, including empty, throws.
				Throw New NotImplementedException($"Unit '{Unit}' is not implemented for GetMinimumDateForExtension.")
		End Select
		' Adds one day past the offset and drops the time: 10 March 14:30, unit "1", quantity 2
		' gives 25 March 00:00.
		Return Result.AddDays(1).Date
	End Function
End Module
