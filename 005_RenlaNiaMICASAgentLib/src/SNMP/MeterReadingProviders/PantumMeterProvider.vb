Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models

Namespace SNMP.MeterReadingProviders

	''' <summary>
	'''This class contains reading SNMP Meters for Pantum Devices 
	''' </summary>
	Public Class PantumMeterProvider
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

			Dim TableOIDs As New List(Of Integer)
			Dim table As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
			' The table is walked once, and each OID below is looked up in that result.
			table = SNMPWrapper.List("1.3.6.1.4.1.40093.1.1.3")

			' All six values, fax included, are added into one total. For example, 1000, 200 and
			' 50 give one monochrome print counter of 1250.
			Dim OIDs As String() = {"1.3.6.1.4.1.40093.1.1.3.3",
								  "1.3.6.1.4.1.40093.1.1.3.4",
								  "1.3.6.1.4.1.40093.1.1.3.5",
								  "1.3.6.1.4.1.40093.1.1.3.6",
								  "1.3.6.1.4.1.40093.1.1.3.7",
								  "1.3.6.1.4.1.40093.1.1.3.17"}	'17 = Fax

			For Each OID In OIDs
				SetPrinterCounter(TableOIDs, table, OID)
			Next

			' This counter is added even when no OID parsed, and then it is 0. Enumerable.Sum
			' throws OverflowException if the total exceeds Integer range.
			JobCounters.Add(CreateJobCounter(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print, TableOIDs.Sum))

			Return JobCounters

		End Function

		''' <summary>
		''' Appends the parsed value to PrintCounters. The list is left unchanged when the OID is
		''' missing or not an integer.
		''' </summary>
		Private Sub SetPrinterCounter(ByVal PrintCounters As List(Of Integer), ByVal PrintTable As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType), ByVal OID As String)

			Dim strValue As String = SNMPHelper.GetResultValueByOID(PrintTable, OID, "", True)

			Dim intValue As Integer

			If Integer.TryParse(strValue, intValue) Then
				PrintCounters.Add(intValue)
			End If

		End Sub

	End Class

End Namespace
