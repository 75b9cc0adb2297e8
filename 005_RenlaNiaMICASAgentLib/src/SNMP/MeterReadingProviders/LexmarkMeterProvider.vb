Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models

Namespace SNMP.MeterReadingProviders

	''' <summary>
	'''This class contains reading SNMP Meters for Lexmark Devices 
	''' </summary>
	Public Class LexmarkMeterProvider
		Inherits MeterReadingProviderBase

		Sub New(ByVal SNMPWrapper As SNMPWrapper)

			Me.SNMPWrapper = SNMPWrapper

		End Sub

		''' <summary>
		'''This function queries all jobcounter of the current meter and returns a list of jobcounters
		''' <returns>Returns a list of JobCounter in Counter-ID Sharp SP Layout. Some devices (Pantum, Lexmark) are not using/return meter readings with the default layout. Therefore we need to convert this information (Meters) into a readable/usable layout for our module.</returns>
		''' </summary>
		Public Overrides Function ListJobCounters() As JobCounterList

			Dim JobCounters As New JobCounterList
			Dim Indexes As String()
			Dim table As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)

			' The vendor counter table is walked once. The type, color and value columns are all
			' taken from this one result.
			table = SNMPWrapper.List("1.3.6.1.4.1.641.6.4.2.1")
			Dim CounterType As String
			Dim ColorType As String
			Dim CounterValue As String

			If table.Count > 0 Then

				' Get a List of all CounterIndexes
				Indexes = SNMPHelper.GetIndexValues(table, "1.3.6.1.4.1.641.6.4.2.1.1.2")
				' Row indexes come from the counter-type column. The same index then picks that
				' row's cells in the other columns.
				For Each Index In Indexes

					' Get the CounterType String for current Index
					CounterType = SNMPHelper.GetResultValueByOID(table, "1.3.6.1.4.1.641.6.4.2.1.1.2", Index, True)
					ColorType = SNMPHelper.GetResultValueByOID(table, "1.3.6.1.4.1.641.6.4.2.1.1.3", Index, True)
					CounterValue = SNMPHelper.GetResultValueByOID(table, "1.3.6.1.4.1.641.6.4.2.1.1.4", Index, True)

					' Try to parse the counter value to convert it into a integer (for the list of jobcounter you need Count as integer)
					Dim _CounterValue As Integer
					' A row whose value is not a whole number, or is outside Integer range, is
					' skipped without error.
					If Integer.TryParse(CounterValue, _CounterValue) Then
						' Only these type IDs are mapped. Any other ID in the table adds no
						' counter.
						Select Case CounterType
							' Lexmark: No ID=3 is mentioned in the cheat sheet which we found
							' 17. 1 = Sw-Prints PG_S total
							' 18. 1 = Color Prints PG_S total
							' 33. 1 = Copy PG_S total
							' 34. 1 = Color Copy Page PG_S total
							' 49. 1 = Fax PG_S total
							Case "17"	' 1 = Sw-Prints PG_S total
								JobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print, _CounterValue))
							Case "18"	' 1 = Color Prints PG_S total
								JobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Print, _CounterValue))
							Case "33"	' 1 = Copy PG_S total
								JobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Copy, _CounterValue))
							Case "34"	' 1 = Color Copy Page PG_S total
								JobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Copy, _CounterValue))
							Case "49"	' 1 = Receive Fax
								JobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.NULL, JobCounter.JobCounterTypes.FAXReceivedLine1, _CounterValue))
						End Select
					End If

				Next
			End If

			' This fallback runs only when the vendor table was empty or gave no mapped, parsable
			' row. The Printer MIB marker life count is then reported as a single monochrome print
			' counter.
			If JobCounters.Count = 0 Then

				' Read PrintMIB for Marker Counter
				Dim MarkerTable As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
				MarkerTable = SNMPWrapper.List("1.3.6.1.2.1.43.10.2")

				Dim Value As String = SharpSNMPPrintMIBHelper.GetMarkerLifeCount(MarkerTable)

				' Try to parse the counter value to convert it into a integer (for the list of jobcounter you need Count as integer)
				Dim _CounterValue As Integer
				' If the marker count does not parse either, the list stays empty.
				If Integer.TryParse(Value, _CounterValue) Then
					' Add Print - Monochrome
					JobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print, _CounterValue))
				End If

			End If

			Return JobCounters

		End Function

	End Class

End Namespace
