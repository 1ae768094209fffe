Imports System.Text.RegularExpressions
Imports Exact.Core
Imports Exact.Data
Imports Exact.Common
Imports Exact.Web.UI.Controls

''' <summary>
''' Stateless helper for list totals. It reads the totals setup, checks it against the visible
''' columns, splits sorted rows into groups per level, aggregates them and formats the results.
''' </summary>
Public Class TotalsWorker

	'max eigen indeling per scherm
	Public Const MAX_LEVELS As Integer = 3

	'aggregaten: de tekstwaarden die in AlreTorListTotalColumns.Aggregate staan.
	Public Const AGG_SUM As String = "sum"
	Public Const AGG_COUNT As String = "count"
	Public Const AGG_AVG As String = "avg"
	Public Const AGG_MIN As String = "min"
	Public Const AGG_MAX As String = "max"

	Public Const TOTAL_ROW_FIELD As String = "__easylisttotal"

	'alle aggregaten die bekend zijn.
	Public Shared ReadOnly AllAggregates() As String = {AGG_SUM, AGG_COUNT, AGG_AVG, AGG_MIN, AGG_MAX}

	'een breedte is een getal gevolgd door een eenheid.
	Private Shared ReadOnly WidthPattern As New Regex("^\s*\d+(\.\d+)?\s*(%|px|em|rem)\s*$", RegexOptions.IgnoreCase)

	'================================================================================================
	' Weergavenaam van het aggregaat (in plaats van het onderliggende sleutelwoord)
	'================================================================================================
	''' <summary>
	''' Geeft de nederlandse tekst die bij een aggregaat hoort, bijvoorbeeld voor de
	''' melding bij een niet-toepasbaar aggregaat: "Som kan alleen op een getalkolom...".
	''' </summary>
	Public Shared Function AggregateCaption(aggregate As String) As String

		' Input is trimmed and lowercased, so " SUM " gives "Som". An unknown value is
		' returned unchanged, including Nothing.
		Select Case (If(aggregate, "")).Trim().ToLowerInvariant()
			Case AGG_SUM
				Return "Som"
			Case AGG_COUNT
				Return "Aantal"
			Case AGG_AVG
				Return "Gemiddelde"
			Case AGG_MIN
				Return "Minimum"
			Case AGG_MAX
				Return "Maximum"
			Case Else
				Return aggregate
		End Select

	End Function

	'================================================================================================
	' Of een aggregaat leeg moet meetellen
	'================================================================================================
	''' <summary>
	''' Alleen aantal en gemiddelde kennen "leeg meetellen": het aantal regels of de deler van
	''' een gemiddelde kan dan mét of zonder de lege waarden worden berekend. Bij som, minimum
	''' en maximum wordt een lege waarde sowieso overgeslagen.
	''' </summary>
	Public Shared Function AggregateUsesIncludeNulls(aggregate As String) As Boolean

		Dim aggName As String = (If(aggregate, "")).Trim().ToLowerInvariant()

		Return aggName = AGG_COUNT OrElse aggName = AGG_AVG

	End Function

	'================================================================================================
	' Laad de totaaldefinitie van een list-scherm uit de database
	'================================================================================================
	''' <summary>
	''' Haalt de subtotaaldefinitie uit de AlreTorListTotalColumns/Groups-tabellen.
	''' </summary>
	Public Shared Function GetDefinition(ByRef env As Environment, ByRef conn As EDLConnection, easyListID As String) As TotalsDefinition

		Dim def As New TotalsDefinition()

		' An empty ID gives an empty definition. Its IsActive is False, so Resolve produces no
		' totals.
		If String.IsNullOrWhiteSpace(easyListID) Then Return def

		'aggregatie-kolommen:
		Dim query As New QueryBuilder(conn)
		query.Select = "c.ID, c.ColumnNr, c.Aggregate, c.IncludeNulls, c.Decimals"
		query.From = "AlreTorListTotalColumns c"
		query.AppendWhereParameter("c.EasyListID", QueryParameterTypes.EQ)
		' Column rows come back ordered by ColumnNr. Runtime.Columns and the result of
		' Aggregate keep that order.
		query.OrderBy = "c.ColumnNr"
		Dim cdata = conn.Query(query, easyListID)
		If cdata IsNot Nothing Then
			For i As Integer = 0 To UBound(cdata)
				' Aggregate is stored lowercased so it can be compared directly with the AGG_
				' constants. A missing Decimals becomes -1, which ResolvedColumn.Decimals
				' reads as "use the default".
				def.Columns.Add(New TotalColumn() With {
					.ID = AsText(cdata(i, 0)),
					.ColumnNr = AsInt(cdata(i, 1), 0),
					.Aggregate = (If(AsText(cdata(i, 2)), "")).Trim().ToLowerInvariant(),
					.IncludeNulls = AsInt(cdata(i, 3), 0) <> 0,
					.Decimals = AsInt(cdata(i, 4), -1)
				})
			Next
		End If

		'groepeer-kolommen
		query = New QueryBuilder(conn)
		query.Select = "g.ID, g.Level, g.ColumnNr, g.Caption, g.CaptionID, g.ShowCount"
		query.From = "AlreTorListTotalGroups g"
		query.AppendWhereParameter("g.EasyListID", QueryParameterTypes.EQ)
		query.OrderBy = "g.Level"
		Dim gdata = conn.Query(query, easyListID)
		If gdata IsNot Nothing Then
			For i As Integer = 0 To UBound(gdata)
				' ShowCount is True for any nonzero whole number. NULL or non-numeric text
				' reads as 0, so it becomes False.
				def.Groups.Add(New TotalGroup() With {
					.ID = AsText(gdata(i, 0)),
					.Level = AsInt(gdata(i, 1), 0),
					.ColumnNr = AsInt(gdata(i, 2), 0),
					.Caption = AsText(gdata(i, 3)),
					.CaptionID = AsInt(gdata(i, 4), 0),
					.ShowCount = AsInt(gdata(i, 5), 0) <> 0
				})
			Next
		End If

		Return def

	End Function

	Private Shared Function AsText(o As Object) As String

		If o Is Nothing OrElse Convert.IsDBNull(o) Then Return Nothing
		Return o.ToString()

	End Function

	Private Shared Function AsInt(o As Object, Optional whenEmpty As Integer = 0) As Integer

		If o Is Nothing OrElse Convert.IsDBNull(o) Then Return whenEmpty
		Dim i As Integer
		' NULL, DBNull and text that is not a whole number all give whenEmpty. For example,
		' "2.5" with whenEmpty -1 gives -1.
		If Integer.TryParse(o.ToString(), i) Then Return i
		Return whenEmpty

	End Function

	'================================================================================================
	' Datatype-controles: hoort een veldtype bij een categorie aggregaat?
	'================================================================================================
	Public Shared Function IsIntegerType(t As System.Type) As Boolean

		If t Is Nothing Then Return False
		' Only exact type identity counts, so any other type returns False. Byte counts as an
		' integer type here, but FormatValue shows Byte as yes/no.
		Return t Is GetType(Integer) OrElse t Is GetType(Short) OrElse t Is GetType(SByte) OrElse t Is GetType(Int64) OrElse t Is GetType(Int16) _
		OrElse t Is GetType(UInt16) OrElse t Is GetType(UInt32) OrElse t Is GetType(Integer) OrElse t Is GetType(UInteger) OrElse t Is GetType(ULong) OrElse _
		t Is GetType(UInt16) OrElse t Is GetType(UInt32) OrElse t Is GetType(UInt64) OrElse t Is GetType(Short) OrElse t Is GetType(Byte) OrElse t Is GetType(SByte)

	End Function

	Public Shared Function IsDecimalType(t As System.Type) As Boolean

		If t Is Nothing Then Return False
		Return t Is GetType(Double) OrElse t Is GetType(Decimal) OrElse t Is GetType(Single) ' Single = .NET-naam voor REAL

	End Function

	''' <summary>
	''' Beschrijving van een datatype, voor meldingen aan de gebruiker.
	''' </summary>
	Public Shared Function TypeDescription(t As System.Type) As String

		If t Is Nothing Then Return "?"
		If IsIntegerType(t) Then Return "geheel getal"
		If IsDecimalType(t) Then Return "decimaal"
		If t Is GetType(DateTime) OrElse t Is GetType(System.DateTime) Then Return "datum"
		If t Is GetType(Boolean) Then Return "ja/nee"
		If t Is GetType(Guid) Then Return "guid"
		If t Is GetType(Byte()) Then Return "binair"
		Return "tekst"

	End Function

	'================================================================================================
	' Kolom-alias zoals de Lblview-titel van de EasyList die levert
	'================================================================================================
	''' <summary>
	''' Verborgen hulpkolommen (de "url"- en term-ID-kolommen) die niet op het scherm staan.
	''' </summary>
	Public Shared Function IsHiddenHelperColumn(rawName As String) As Boolean

		' This is a case-insensitive prefix test, so every raw name starting with URL or
		' TERMID is hidden, for example "UrlDetail".
		Dim up As String = (If(rawName, "")).ToUpperInvariant()
		Return up.StartsWith("URL") OrElse up.StartsWith("TERMID")

	End Function

	Public Shared Sub ParseAlias(rawName As String, ByRef label As String, ByRef termID As Integer)

		Dim width As String = Nothing
		ParseAlias(rawName, label, termID, width)

	End Sub

	''' <summary>
	''' Zet de kolom alias uiteen in label, termID en breedte, bijvoorbeeld "Naam,5" of "Naam,5,500px".
	''' </summary>
	Public Shared Sub ParseAlias(rawName As String, ByRef label As String, ByRef termID As Integer, ByRef width As String)

		' Examples: "Naam,5,500px" gives label "Naam", termID 5, width "500px". "Naam,,20%"
		' gives "Naam", 0, "20%". "A,B,5" gives "A,B", 5. "Naam,-3" is left whole, because
		' negative numbers are not taken as a term.
		label = If(rawName, "")
		termID = 0
		width = Nothing

		Dim parts As String() = label.Split(","c)
		Dim tail As Integer = 0

		'Als de laatste waarde een breedte is dan kan de term een nummer er voor staan.
		If parts.Length >= 2 AndAlso IsWidth(parts(parts.Length - 1)) Then
			'breedte, eventueel voorafgegaan door een (lege) termID
			width = parts(parts.Length - 1).Trim()
			' When the part before the width is neither empty nor a non-negative number, it
			' stays in the label. For example, "A,B,10px" gives label "A,B".
			tail = 1
			If parts.Length >= 3 Then
				Dim termPart As String = parts(parts.Length - 2).Trim()
				If termPart.Length = 0 Then
					'lege term
					tail = 2
				ElseIf Integer.TryParse(termPart, Nothing) AndAlso Integer.Parse(termPart) >= 0 Then
					termID = Integer.Parse(termPart)
					tail = 2
				End If
			End If
		Else
			'Als er geen width staat als laatste waarde dan kan er een term staan als laatste waarde
			Dim maybeTerm As Integer
			If parts.Length >= 2 AndAlso Integer.TryParse(parts(parts.Length - 1), maybeTerm) AndAlso maybeTerm >= 0 Then
				termID = maybeTerm
				tail = 1
			End If
		End If

		'Als er term/breedte-onderdelen zijn gevonden dan worden die afgepeld; dit geeft de pure label tekst.
		If tail > 0 Then label = String.Join(",", parts, 0, parts.Length - tail)

		' The HTML prefix is removed only when text remains after it. "HTMLOmschrijving"
		' becomes "Omschrijving", but "HTML" stays "HTML".
		If label.ToUpperInvariant().StartsWith("HTML") AndAlso label.Length > 4 Then
			label = label.Substring(4)
		End If

	End Sub

	Public Shared Function ColumnCaption(term As Term, label As String, termID As Integer) As String

		Dim caption As String = term.String(termID, If(label, ""))
		If caption Is Nothing Then Return ""
		' A trailing HID is cut off only when something remains. "KlantHID" becomes "Klant",
		' but "HID" stays.
		If caption.ToUpperInvariant().EndsWith("HID") AndAlso caption.Length > 3 Then
			caption = caption.Substring(0, caption.Length - 3).Trim()
		End If
		Return caption

		'Geef de pure column caption terug. Als een column caption een HID heeft dan wordt dat er afgehaald.
	End Function

	Public Shared Function IsWidth(s As String) As Boolean

		' A bare number such as "500" is not a width. ParseAlias therefore reads it as a
		' termID.
		Return s IsNot Nothing AndAlso WidthPattern.IsMatch(s)

	End Function


	'================================================================================================
	' Zichtbare kolommen van de (tijdelijke) EasyList-view, in lbl-volgorde
	'================================================================================================
	''' <summary>
	''' Loopt de kolommen van <paramref name="table"/> af en levert, in de volgorde waarin de
	''' gebruiker ze op het scherm ziet
	''' (<c>lblview</c>-volgorde), een <see cref="ColumnInfo"/> per zichtbare kolom.
	''' <paramref name="rawNameOf"/> vertelt hoe de <c>lbl</c>-kolom van een DataColumn
	''' aan zijn naam komt
	''' (dat kan per webui technologie verschillen); zo blijft deze functie vrij van de
	''' interface.
	''' Niet-zichtbare kolommen (zoals de verborgen "url"- en term-ID-kolommen) worden
	''' overgeslagen.
	''' </summary>
	Public Shared Function VisibleColumns(table As DataTable, rawNameOf As Func(Of DataColumn, String)) As List(Of ColumnInfo)

		Dim result As New List(Of ColumnInfo)()
		If table Is Nothing Then Return result

		' Nr counts only the visible columns and starts at 1. The stored ColumnNr values use
		' this numbering, not the DataTable ordinal. Changing the hidden-column rule shifts
		' every number after a hidden column.
		Dim nr As Integer = 0
		For Each col As DataColumn In table.Columns

			Dim rawName As String = rawNameOf(col)

			If Not IsHiddenHelperColumn(rawName) Then

				nr += 1

				Dim label As String = Nothing
				Dim termID As Integer = 0
				ParseAlias(rawName, label, termID)


				result.Add(New ColumnInfo() With {
					.Nr = nr,
					.RawName = rawName,
					.Label = label,
					.TermID = termID,
					.InternalName = col.ColumnName,
					.DataType = col.DataType
					}
				)

			End If
		Next

		Return result

		'geef per zichtbare kolom een ColumnInfo object met de kolom-informatie terug.
	End Function

	'================================================================================================
	' Definitie + zichtbare kolommen  -- runtime
	'================================================================================================
	''' <summary>
	''' Legt de definitie (AlreTorListTotalColumns/Groups) vast op de kolomposities van de zichtbare kolommen.
	''' Ongeldige onderdelen worden overgeslagen met een melding in <see cref="Runtime.Warnings"/>.
	''' </summary>
	Public Shared Function Resolve(def As TotalsDefinition, visible As List(Of ColumnInfo)) As Runtime

		Dim result As New Runtime()

		'geen definitie
		If def Is Nothing OrElse Not def.IsActive OrElse visible Is Nothing Then Return result

		'de kolommen: alleen bestaande, getalvelden, geldig aggregaat
		For Each d As TotalColumn In def.Columns

			Dim vis As ColumnInfo = visible.FirstOrDefault(Function(v) v.Nr = d.ColumnNr)

			'ontbreekt in deze view, dus geen totaal
			If vis Is Nothing Then

				result.Warnings.Add("Totaal op kolom " & d.ColumnNr & ": die kolom bestaat niet (de lijst heeft " & visible.Count & " zichtbare kolommen).")
				Continue For

			End If

			Dim aggName As String = (If(d.Aggregate, "")).Trim().ToLowerInvariant()

			If Not AllAggregates.Contains(aggName) Then
				result.Warnings.Add("Totaal op kolom " & d.ColumnNr & " (" & vis.Label & "): onbekend aggregaat '" & d.Aggregate & "'.")
				Continue For
			End If

			' Only sum and average need a numeric column. Count, minimum and maximum are
			' accepted on any type.
			If (aggName = AGG_SUM OrElse aggName = AGG_AVG) AndAlso Not vis.IsNumeric Then
				result.Warnings.Add(
				"Totaal op kolom " & d.ColumnNr & " (" & vis.Label & "): " & AggregateCaption(aggName).ToLower() & " kan alleen op een getalkolom, dit is " _
				& TypeDescription(vis.DataType) & ".")
				Continue For
			End If

			' The numeric check runs first. A non-numeric checkbox column with a sum therefore
			' gets the type warning, not this one.
			If vis.IsCheckbox Then
				result.Warnings.Add("Totaal op kolom " & d.ColumnNr & ": de vinkjeskolom kan niet getotaliseerd worden.")
				Continue For
			End If

			result.Columns.Add(New ResolvedColumn() With {.Definition = d, .Column = vis, .Aggregate = aggName})
		Next

		' Without at least one usable total column, groups and the grand total are not
		' resolved. A setup with only groups gives nothing.
		If result.Columns.Count = 0 Then Return result

		'de groepeer-kolommen, op volgorde van niveau
		For Each g As TotalGroup In def.Groups.OrderBy(Function(x) x.Level)

			' Level 0 or lower is the grand total. Only the first one is kept, and later ones
			' are dropped without a warning.
			If g.Level <= 0 Then

				If result.GrandTotal Is Nothing Then
					result.GrandTotal = New ResolvedGroup() With {.Definition = g, .Level = 0, .Column = Nothing}
				End If
				Continue For
			End If

			' Levels need not be consecutive. Levels 1 and 3 give two groups at index 0 and 1,
			' so an index in Groups is not a level.
			If g.Level > MAX_LEVELS Then
				result.Warnings.Add("Niveau " & g.Level & " wordt niet getoond: maximaal " & MAX_LEVELS & " subtotaalniveaus.")
				Continue For
			End If
			Dim col As ColumnInfo = visible.FirstOrDefault(Function(v) v.Nr = g.ColumnNr)
			If col Is Nothing Then
				result.Warnings.Add("Niveau " & g.Level & ": groepeerkolom " & g.ColumnNr & " bestaat niet.")
				Continue For
			End If
			If col.IsCheckbox Then
				result.Warnings.Add("Niveau " & g.Level & ": groeperen op de vinkjeskolom kan niet.")
				Continue For
			End If


			'een kolom kan maar een keer op een niveau voorkomen. Dus als deze column al in de groups lijst voorkomt:
			If result.Groups.Any(Function(x) x.Column.Nr = col.Nr) Then
				result.Warnings.Add("Niveau " & g.Level & ": kolom " & col.Nr & " (" & col.Label & ") is al een groepeerkolom van een hoger niveau.")
				Continue For
			End If


			' Groups stays in ascending level order, with index 0 as the outermost grouping.
			' BuildSegments depends on this order. GrandTotal never enters this list, so
			' Column is never Nothing here.
			result.Groups.Add(New ResolvedGroup() With {.Definition = g, .Level = g.Level, .Column = col})
		Next

		Return result

	End Function

	'================================================================================================
	' Segmenten uitrekenen
	'================================================================================================
	''' <summary>
	''' Verdeelt de rijen 0 t/m <paramref name="lastIndex"/> van de table per groepeerniveau in segmenten:
	''' aaneengesloten rijen met dezelfde waarde in de groepkolom van dat niveau en van alle niveaus erboven.
	''' Wijzigt de waarde op een niveau, dan worden de segmenten van dat niveau en alle lagere niveaus afgesloten
	''' en nieuwe geopend.
	'''
	''' De output is een lijst per niveau met de segmenten van dat niveau.
	''' </summary>
	''' <remarks>
	''' Zonder groepen (bijvoorbeeld alleen een eindtotaal) wordt een lege lijst teruggegeven.
	''' </remarks>
	Public Shared Function BuildSegments(table As DataTable, rt As Runtime, lastIndex As Integer) As List(Of List(Of Segment))

		' Rows must already be sorted on the group columns, outer level first. Only adjacent
		' equal values are joined, so an unsorted value gets several segments.
		Dim pointer As New List(Of List(Of Segment))()

		'Geen table, definitie, groups of te berekenen rijen: een lijst zonder segmenten
		If table Is Nothing OrElse rt Is Nothing OrElse Not rt.HasGroups OrElse lastIndex < 0 Then Return pointer

		'Voeg een segmentenlijst per group toe.
		For i As Integer = 0 To rt.Groups.Count - 1 Step 1
			pointer.Add(New List(Of Segment)())
		Next


		'per group het huidige (open) segment
		Dim current(rt.Groups.Count - 1) As Segment

		' lastIndex must be below table.Rows.Count. It is not clamped here, unlike the row
		' range in Aggregate.
		For r As Integer = 0 To lastIndex

			Dim row As DataRow = table.Rows(r)
			Dim diff As Integer = -1 'groep-index

			If r = 0 Then
				'eerste iteratie altijd (de eerste rij)
				diff = 0
			Else
				Dim prev As DataRow = table.Rows(r - 1)
				'bepaal de eerste group (van hoog naar laag) waarvan de waarde wijzigt
				For g As Integer = 0 To rt.Groups.Count - 1 Step 1
					' The scan runs from the outer level inward. The first change also closes
					' all inner levels. With rows (A,x) and (B,x), level 1 breaks at row 1
					' even though x is equal.
					If Not SameValue(row(rt.Groups(g).Column.InternalName), prev(rt.Groups(g).Column.InternalName)) Then
						diff = g
						Exit For
					End If
				Next
			End If

			'Grens gevonden: sluit het huidige segment van dit en alle lagere niveaus af, en open een nieuw.
			If diff >= 0 Then

				Dim g As Integer = diff

				Do While g < rt.Groups.Count

					' On row 0 nothing is open yet, so segments are only opened.
					If current(g) IsNot Nothing Then
						'sluit het segment af:
						current(g).EndIndex = r - 1

						'bewaar het segment per Group:
						pointer(g).Add(current(g))
					End If

					' start het group segment opnieuw...
					current(g) = New Segment() With {.LevelIndex = g, .Group = rt.Groups(g), .StartIndex = r, .EndIndex = r}

					g += 1 'volgende niveau
				Loop

			End If

		Next

		'sluit de nog open segmenten af
		For g As Integer = 0 To rt.Groups.Count - 1
			' Afterwards each level's segments cover rows 0 to lastIndex without gaps or
			' overlap. Example: one level with values A, A, B and lastIndex 2 gives [0-1] and
			' [2-2].
			If current(g) IsNot Nothing Then
				current(g).EndIndex = lastIndex
				pointer(g).Add(current(g))
			End If
		Next

		Return pointer

		'Geeft per niveau een lijst met segments terug (het bereik van de rijen per waarde in de groepkolom).
	End Function

	''' <summary>Waarden vergelijken voor groepsgrens-detectie. NULL = NULL, anders
	''' typegetrouwe gelijkheid. Strings hoofdletterongevoelig.</summary>
	Private Shared Function SameValue(a As Object, b As Object) As Boolean

		' Nothing and DBNull count as the same. Two empty values stay in one group, but empty
		' next to filled starts a new one.
		Dim aMissing As Boolean = a Is Nothing OrElse Convert.IsDBNull(a)
		Dim bMissing As Boolean = b Is Nothing OrElse Convert.IsDBNull(b)

		If aMissing AndAlso bMissing Then Return True
		If aMissing OrElse bMissing Then Return False

		' Texts that differ only in case fall into the same segment.
		If TypeOf a Is String AndAlso TypeOf b Is String Then Return [String].Equals(CType(a, String), CType(b, String), StringComparison.OrdinalIgnoreCase)
		Return a.Equals(b)

	End Function

	'================================================================================================
	' Het actuele segment van een kolom op een rij
	'================================================================================================
	''' <summary>
	''' Geeft het segment uit <paramref name="segments"/> waar rij <paramref name="rowIndex"/>
	''' onder valt,
	''' of <c>Nothing</c> als er geen is.
	''' </summary>
	Public Shared Function SegmentAt(segments As List(Of Segment), rowIndex As Integer) As Segment

		If segments Is Nothing Then Return Nothing
		For Each s In segments
			' Segments from BuildSegments do not overlap, so at most one matches. An index
			' past the last segment gives Nothing.
			If rowIndex >= s.StartIndex AndAlso rowIndex <= s.EndIndex Then Return s
		Next

		Return Nothing

	End Function

	'================================================================================================
	' Totalen berekenen
	'================================================================================================
	''' <summary>
	''' Berekent de aggregaat-waardes (kolom in de totaal rij) over de rijen <paramref name="fromIndex"/> t/m
	''' <paramref name="toIndex"/> (beide inclusief), per kolom in <paramref name="columns"/>.
	''' Rekent als een soort DataTable.Compute maar dan over een deel van de rijen.
	''' </summary>
	''' <remarks>
	''' Waarden die NULL zijn worden niet meegetotaliseerd
	''' </remarks>
	Public Shared Function Aggregate(table As DataTable, fromIndex As Integer, toIndex As Integer, columns As List(Of ResolvedColumn)) As List(Of AggregateValue)

		Dim results As New List(Of AggregateValue)()

		If table Is Nothing OrElse columns Is Nothing Then Return results

		For Each rc As ResolvedColumn In columns

			'deze vars worden per te totaliseren kolom gereset.
			Dim sum As Decimal = 0D
			' The row range is clamped to the table. If fromIndex > toIndex, the count is 0,
			' the sum is 0, and average, minimum and maximum stay Nothing.
			Dim nonNulls As Integer = 0
			Dim totalRows As Integer = 0
			Dim minimum As Object = Nothing
			Dim maximum As Object = Nothing

			'per kolom kijken of het een min, max, sum of count en/of avg is.
			For r As Integer = Math.Max(0, fromIndex) To Math.Min(toIndex, table.Rows.Count - 1)

				' This is counted before the NULL check. The count and the average can
				' therefore include empty rows.
				totalRows += 1 'tel alle rijen (ook lege)

				Dim value As Object = table.Rows(r)(rc.Column.InternalName)

				If value Is Nothing OrElse Convert.IsDBNull(value) Then Continue For

				nonNulls += 1

				Select Case rc.Aggregate


					Case AGG_SUM, AGG_AVG

						' Sum and average are added up in Decimal. A Double or Single outside
						' the Decimal range throws OverflowException here.
						sum += Convert.ToDecimal(value)

					Case AGG_MIN

						' The first filled value becomes the minimum. On a tie the earlier
						' value is kept.
						If minimum IsNot Nothing AndAlso Compare(value, minimum) >= 0 Then Continue For
						minimum = value

					Case AGG_MAX

						' Only a strictly greater value replaces the maximum, so on a tie the
						' earlier value is kept.
						If maximum Is Nothing OrElse Compare(value, maximum) > 0 Then maximum = value

					Case Else
						'AGG_COUNT: telt alleen
				End Select

			Next

			'create a new agg value
			Dim av As New AggregateValue() With {.Column = rc}

			Select Case rc.Aggregate

				Case AGG_SUM
					' With no filled values the sum is 0, not Nothing, so an empty segment
					' still shows 0.
					av.Value = sum

				' Example: 5 rows with 2 empty give 5 with IncludeNulls and 3 without.
				Case AGG_COUNT
					'alle rijen of alleen de gevulde?
					av.Value = If(rc.Definition.IncludeNulls, totalRows, nonNulls)

				Case AGG_AVG

					' deler van de avg = rows or nonnulls
					Dim divisor As Integer = If(rc.Definition.IncludeNulls, totalRows, nonNulls)

					' Example: 10, 20 and an empty row give 30/3 = 10 with IncludeNulls and
					' 30/2 = 15 without. A divisor of 0 gives Nothing, which FormatAggregate
					' shows as empty.
					av.Value = If(divisor = 0, Nothing, CObj(sum / divisor))

				Case AGG_MIN
					' Minimum and maximum keep the original boxed value, so FormatAggregate
					' can format them like the column.
					av.Value = minimum

				Case AGG_MAX
					av.Value = maximum
			End Select

			results.Add(av)
		Next

		Return results

		'geef een set met subtotaal waarden terug.
	End Function

	''' <summary>
	''' Order of attempts: both texts, compared case-insensitively; then the same type through
	''' IComparable; then as Decimal; if conversion fails, the ToString texts.
	''' </summary>
	Private Shared Function Compare(a As Object, b As Object) As Integer

		'check of hetzelfde datatype
		If TypeOf a Is String AndAlso TypeOf b Is String Then Return [String].Compare(CType(a, String), CType(b, String), StringComparison.OrdinalIgnoreCase)

		Dim comparable As IComparable = TryCast(a, IComparable)
		If comparable IsNot Nothing AndAlso a.GetType() Is b.GetType() Then Return comparable.CompareTo(b)

		'anders gebruik decimal
		Try
			Return Convert.ToDecimal(a).CompareTo(Convert.ToDecimal(b))
		Catch
			Return [String].Compare(a.ToString(), b.ToString(), StringComparison.OrdinalIgnoreCase)
		End Try

	End Function

	'================================================================================================
	' Opmaak van een subtotalen
	'================================================================================================
	''' <summary>
	''' Geeft de opgemaakte text van een group voor het weer te geven.
	''' In de Caption staan eventueel {count}, {value} en {<kolomnr>} placeholders voor een subtotaal text.
	''' Als een text niet is gedefinieerd dan wordt voor het eindtotaal term 8904 gebruikt (totaal-label).
	''' </summary>
	Public Shared Function FormatCaption(env As Environment, term As Term, group As ResolvedGroup, table As DataTable, firstRowIndex As Integer, count As Integer, visible As List(Of ColumnInfo)) As String

		Dim caption As String = ""
		If group IsNot Nothing AndAlso group.Definition IsNot Nothing Then
			' A term caption uses the stored Caption as its fallback text.
			If group.Definition.CaptionID > 0 Then
				caption = term.String(group.Definition.CaptionID, If(group.Definition.Caption, ""))
			Else
				caption = If(group.Definition.Caption, "")
			End If
		End If

		'Als caption niet gezet is door de gebruiker een standaard text gebruiken
		If String.IsNullOrWhiteSpace(caption) Then
			'Als het een grandTotal is dan een default text geven
			If group Is Nothing OrElse group.Column Is Nothing Then
				' Only the grand total has no Column, so only it gets the total label. A group
				' defaults to its own value.
				caption = term.String(8904, "Total")
			Else
				'anders de groepswaarde
				caption = "{value}"
			End If
		End If

		'De eerste rij van het segment.
		Dim firstrow As DataRow = Nothing
		' Placeholders are filled from the segment's first row. Its values for this level and
		' the levels above hold for the whole segment. Other columns show only that first
		' row's value.
		If table IsNot Nothing AndAlso firstRowIndex >= 0 AndAlso firstRowIndex < table.Rows.Count Then firstrow = table.Rows(firstRowIndex)

		'Vervang de placeholders:
		'{count}: rows count
		caption = Regex.Replace(caption, "\{count\}", count.ToString(), RegexOptions.IgnoreCase)
		' {count} is replaced before {value}. A group value that contains the text "{count}"
		' is therefore left as it is.
		If group IsNot Nothing AndAlso group.Column IsNot Nothing AndAlso firstrow IsNot Nothing Then
			caption = Regex.Replace(caption, "\{value\}", Function(m) FormatValue(env, term, group.Column, firstrow(group.Column.InternalName)), RegexOptions.IgnoreCase)
		Else
			' For the grand total, {value} becomes empty.
			caption = Regex.Replace(caption, "\{value\}", "", RegexOptions.IgnoreCase)
		End If
		'{<kolomnr>}: Dit is het kolom-alias getal (dus geen database veldnaam)
		If firstrow IsNot Nothing AndAlso visible IsNot Nothing Then
			' This runs after {value}, so a group value that itself contains something like
			' {2} is replaced as well. An unknown column number becomes empty. Without a first
			' row the {n} placeholders stay in the text.
			caption = Regex.Replace(caption, "\{(\d+)\}",
				Function(m)
					Dim nr As Integer = Integer.Parse(m.Groups(1).Value)
					Dim goldColumn As ColumnInfo = visible.FirstOrDefault(Function(v) v.Nr = nr)
					If goldColumn Is Nothing Then Return ""
					Return FormatValue(env, term, goldColumn, firstrow(goldColumn.InternalName))
				End Function)
		End If

		'=== Aantal waardes laten zien

		If group IsNot Nothing AndAlso group.Definition IsNot Nothing AndAlso group.Definition.ShowCount Then caption = caption & $" ({count})"
		Return caption

	End Function

	Public Shared Function FormatValue(ByRef env As Environment, ByRef term As Term, col As ColumnInfo, value As Object) As String

		' Nothing and DBNull both show as empty text.
		If value Is Nothing OrElse Convert.IsDBNull(value) Then Return ""
		Dim t As Type = col.DataType

		If IsIntegerType(t) Then 'gehele getallen

			If col.IsHID Then
				Return Exact.Core.Tools.FormatHumanID(CType(value, String))
			ElseIf t Is GetType(Byte) OrElse t Is GetType(SByte) Then
				'ja/nee
				Return If(Convert.ToInt32(value) <> 0, term.String(1014, "Yes"), term.String(1015, "No"))
			Else
				'integer values: geen decimalen
				Return env.FormatNumber(value, 0, True, False, Nothing)
			End If

		ElseIf IsDecimalType(t) Then
			'decimale value, 2 cijfers:
			Return env.FormatNumber(value, 2, True, False, Nothing)

		ElseIf t Is GetType(Boolean) Then
			'boolean als Ja of Nee:
			Return If(CType(value, Boolean), term.String(1014, "Yes"), term.String(1015, "No"))

		ElseIf t Is GetType(DateTime) OrElse t Is GetType(DateTime) Then

			Dim d As DateTime = CType(value, DateTime)
			' A value in the year 1899 is shown as a time only. Midnight values are shown as a
			' date only.
			If d.Year = 1899 Then Return env.FormatDateTime(d, DateTimeFormat.LongTime)
			If d.Hour = 0 AndAlso d.Minute = 0 Then Return env.FormatDateTime(d, DateTimeFormat.ShortDate)
			Return env.FormatDateTime(d, DateTimeFormat.DateAndTime)
		ElseIf t Is GetType(Guid) Then

			' Format "B" puts the Guid between braces.
			Return CType(value, Guid).ToString("B")
		Else

			'strings
			Return value.ToString()

		End If

	End Function

	Public Shared Function FormatAggregate(ByRef env As Environment, ByRef term As Term, av As AggregateValue) As String

		If av Is Nothing OrElse av.Value Is Nothing Then Return ""

		' Sum, average and count use ResolvedColumn.Decimals. For example, a count shows 0
		' decimals, an average 2, and a sum on an integer column 0.
		Select Case av.Column.Aggregate

			Case AGG_SUM, AGG_AVG, AGG_COUNT
				Return env.FormatNumber(av.Value, av.Column.Decimals, True, False, Nothing)

			Case Else

				'een min/max kolom volgt het formaat van zijn kolom, tenzij er decimalen zijn opgegeven voor een getalkolom.
				If av.Column.Column.IsNumeric AndAlso av.Column.Definition.Decimals >= 0 Then
					' Only an explicit Decimals (>= 0) overrides the column format for minimum
					' and maximum.
					Return env.FormatNumber(av.Value, av.Column.Decimals, True, False, Nothing)
				Else
					Return FormatValue(env, term, av.Column.Column, av.Value)
				End If

		End Select

	End Function

	'================================================================================================
	' Opzoeken van de zichtbare kolommen van een gewone EasyList
	'================================================================================================
	''' <summary>
	''' Zoekt de zichtbare kolommen die op een bepaald scherm gedefinieerd staan
	''' (de <see cref="ColumnInfo"/>-lijst), op basis van het
	''' normale lijst-scherm.
	''' Dit wordt toegepast voor het bewerken van de subtotaal-definitie.
	''' Heeft de lijst geen zichtbare kolommen of gaat er iets mis, dan wordt Nothing teruggegeven.
	''' </summary>
	Public Shared Function GetVisibleColumnsForList(ByRef env As Environment, ByRef term As Term, easyListID As String) As List(Of ColumnInfo)

		If String.IsNullOrWhiteSpace(easyListID) Then Return Nothing

		Try

			'Bouw een EasyList-object op zonder weergave-controls.
			Dim easyList As New EasyListWorker(env, term, Nothing, Nothing, Nothing, False, False, False, 0, easyListID, False, False, True, "", False)
			' If InitList fails, the result is Nothing, the same as a list without visible
			' columns.
			If Not easyList.InitList() Then Return Nothing

			'Laad de lijstdata zodat de zichtbare kolommen bekend zijn:

			easyList.InitListData()

			'haal de kolommen op:
			Dim vis As List(Of ColumnInfo) = easyList.VisibleColumns

			'Geen zichtbare kolommen
			If vis Is Nothing OrElse vis.Count = 0 Then Return Nothing

			Return vis

		Catch

			' Every exception gives Nothing as well, so callers cannot tell an error from an
			' empty list.
			Return Nothing

		End Try

	End Function

	''' <summary>
	''' De ruwe waarde van een aggregaat; som en gemiddelde afgerond op het aantal decimalen van de kolom.
	''' </summary>
	Public Shared Function RawAggregate(av As AggregateValue) As Object

		If av Is Nothing OrElse av.Value Is Nothing Then Return Nothing

		Select Case av.Column.Aggregate

			Case AGG_SUM, AGG_AVG
				' Math.Round on Decimal rounds half to even by default, so 2.345 at 2 decimals
				' becomes 2.34.
				Return Math.Round(Convert.ToDecimal(av.Value), Math.Max(0, av.Column.Decimals))

			Case Else
				Return av.Value

		End Select

	End Function

	'================================================================================================
	' De opgeslagen (permanente) definitie
	'================================================================================================
	Public Class TotalColumn
		Public Property ID As String
		Public Property ColumnNr As Integer
		Public Property Aggregate As String
		Public Property IncludeNulls As Boolean
		''' <summary>
		''' -1 means not set. ResolvedColumn.Decimals then picks the default.
		''' </summary>
		Public Property Decimals As Integer = -1

	End Class

	Public Class TotalGroup
		Public Property ID As String
		Public Property Level As Integer
		Public Property ColumnNr As Integer
		Public Property Caption As String
		Public Property CaptionID As Integer
		Public Property ShowCount As Boolean

	End Class

	Public Class TotalsDefinition
		Public Property Columns As New List(Of TotalColumn)()
		Public Property Groups As New List(Of TotalGroup)()
		<System.Xml.Serialization.XmlIgnore>
		Public ReadOnly Property IsActive As Boolean
			Get
				' Only columns activate a definition. Groups alone do not.
				Return Columns IsNot Nothing AndAlso Columns.Count > 0
			End Get
		End Property

	End Class

#Region "pbv runtime --------"

	''' <summary>
	''' Een zichtbare kolom van de lijst.
	''' </summary>
	Public Class ColumnInfo
		''' <summary>
		''' This is the 1-based position among the visible columns, as used by ColumnNr and the
		''' {n} placeholders.
		''' </summary>
		Public Property Nr As Integer
		Public Property RawName As String
		Public Property Label As String
		Public Property TermID As Integer
		Public Property InternalName As String
		Public Property DataType As System.Type

		'helpers
		Public ReadOnly Property IsNumeric As Boolean
			Get
				Return TotalsWorker.IsIntegerType(DataType) OrElse TotalsWorker.IsDecimalType(DataType)
			End Get
		End Property

		Public ReadOnly Property IsInteger As Boolean
			Get
				Return TotalsWorker.IsIntegerType(DataType)
			End Get
		End Property

		Public ReadOnly Property IsDate As Boolean
			Get
				Return DataType Is GetType(Date) OrElse DataType Is GetType(DateTime)
			End Get
		End Property

		Public ReadOnly Property IsText As Boolean
			Get
				Return DataType Is GetType(String) OrElse DataType Is GetType(Char)
			End Get
		End Property

		'De vinkjeskolom:
		Public ReadOnly Property IsCheckbox As Boolean
			Get
				Return (If(RawName, "")).ToUpperInvariant().StartsWith("CHKKEY")
			End Get
		End Property

		''' <summary>
		''' Aanname: een label "HID" of eindigend op "HID".
		''' </summary>
		Public ReadOnly Property IsHID As Boolean
			Get
				' "KlantHID" and "HID" are both HID columns, although ColumnCaption strips
				' only the first.
				Dim lbl As String = (If(Label, "")).ToUpperInvariant()
				Return lbl = "HID" OrElse lbl.EndsWith("HID")
			End Get
		End Property

		''' <summary>
		''' Een instruerende tekst voor de gebruiker (ui text).
		''' </summary>
		Public ReadOnly Property PickerText As String
			Get
				Return "" & Nr & " · " & Label & " (" & TotalsWorker.TypeDescription(DataType) & ")"
			End Get
		End Property

	End Class

	'================================================================================================
	'================================================================================================
	' Runtime
	'================================================================================================
	'================================================================================================

	''' <summary>
	''' De definitie gekoppeld aan een zichtbare kolom.
	''' </summary>
	Public Class ResolvedColumn
		Public Property Definition As TotalColumn
		Public Property Column As ColumnInfo
		Public Property Aggregate As String

		''' <summary>
		''' Aantal te tonen decimalen.
		''' </summary>
		Public ReadOnly Property Decimals As Integer
			Get
				' Examples: an explicit 3 gives 3; a count gives 0; an average gives 2; a sum,
				' minimum or maximum gives 0 on an integer column and 2 otherwise.
				If Definition.Decimals >= 0 Then Return Definition.Decimals
				' een aantal is altijd geheel: 0 decimalen
				If Aggregate = AGG_COUNT Then Return 0
				'een gemiddelde 2, de rest 0 bij een gehele kolom, anders 2
				If Aggregate = AGG_AVG Then Return 2
				Return If(Column.IsInteger, 0, 2)
			End Get
		End Property

	End Class

	''' <summary>
	''' Een groepeer-kolom, gekoppeld aan zijn zichtbare kolom.
	''' </summary>
	Public Class ResolvedGroup
		Public Property Definition As TotalGroup
		Public Property Level As Integer
		Public Property Column As ColumnInfo

	End Class

	''' <summary>
	''' De bruikbare groups/aggregaat kolommen voor deze lijst.
	''' </summary>
	Public Class Runtime

		'per kolom het uitrekenen van totalen.
		Public Property Columns As New List(Of ResolvedColumn)()

		'ieder level heeft een groupkolom.
		Public Property Groups As New List(Of ResolvedGroup)()

		'Het eindtotaal (niveau 0); staat niet in Groups.
		Public Property GrandTotal As ResolvedGroup

		''' <summary>
		''' Resolve keeps going after each warning. Invalid parts are left out, not fatal.
		''' </summary>
		Public Property Warnings As New List(Of String)()

		Public ReadOnly Property IsActive As Boolean
			Get
				Return Columns.Count > 0
			End Get
		End Property

		Public ReadOnly Property HasGroups As Boolean
			Get
				Return Groups.Count > 0
			End Get
		End Property

		''' <summary>
		''' Of er op de kolom met dit nummer een totaal berekend wordt.
		''' </summary>
		Public Function IsAggregated(columnNr As Integer) As Boolean

			Return Columns.Any(Function(c) c.Column.Nr = columnNr)

		End Function

		Public Function GetColumn(columnNr As Integer) As ResolvedColumn

			Return Columns.FirstOrDefault(Function(c) c.Column.Nr = columnNr)

		End Function

	End Class

	'================================================================================================
	'================================================================================================
	' De uitkomsten van segment berekeningen.
	'================================================================================================
	'================================================================================================

	''' <summary>
	''' Een aaneengesloten reeks rijen met dezelfde groepswaarde op een niveau.
	''' </summary>
	Public Class Segment
		Public Property LevelIndex As Integer
		Public Property Group As ResolvedGroup
		Public Property StartIndex As Integer
		Public Property EndIndex As Integer
		Public ReadOnly Property RowCount As Integer
			Get
				' Both ends are inclusive, so StartIndex 4 and EndIndex 6 give 3 rows.
				Return EndIndex - StartIndex + 1
			End Get
		End Property

	End Class

	''' <summary>
	''' De uitkomst van een aggregaat op een kolom over een segment.
	''' </summary>
	Public Class AggregateValue
		Public Property Column As ResolvedColumn
		Public Property Value As Object

	End Class

#End Region

End Class
