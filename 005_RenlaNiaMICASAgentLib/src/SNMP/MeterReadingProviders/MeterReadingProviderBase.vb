' Chooses the SNMP meter-reading provider for a device and gives providers shared helpers. Create
' picks a concrete provider from the device's third-party flag, model name and manufacturer, and
' hands it the SNMPWrapper that its ListJobCounters override reads through. Derived classes build
' entries with CreateJobCounter, which stamps each one with the current time.
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Data

Namespace SNMP.MeterReadingProviders

	Public MustInherit Class MeterReadingProviderBase

		'''*****************************************************************************************************************************
		'''<summary>
		'''This function queries all jobcounter of the current meter and returns a list of jobcounters
		'''</summary>
		'''*****************************************************************************************************************************
		Public MustOverride Function ListJobCounters() As JobCounterList

		Public Shared Function Create(ByVal Device As MfpDevice, ByVal SNMPWrapper As SNMPWrapper) As MeterReadingProviderBase

			' Non-third-party devices are chosen by model: the two listed names get
			' PantumMeterProvider and all others SharpMeterProvider. Third-party devices are
			' chosen by lower-cased manufacturer, so "LEXMARK" also matches. Any other maker gets
			' NullMeterProvider, and a Nothing Manufacturer throws on ToLower.
			If Not Device.IsThirdParty Then
				'Filter here for Entries with different SP Layout
				If Globals.ValueIsAnyOf(Device.ModelName, {"DX-B351PL", "DX-B352P"}) Then
					Return New PantumMeterProvider(SNMPWrapper)
				Else
					Return New SharpMeterProvider(SNMPWrapper)
				End If

				' --------- OEM Devices -----------
			ElseIf Device.Manufacturer.ToLower = "lexmark" Then
				Return New LexmarkMeterProvider(SNMPWrapper)
			ElseIf Device.Manufacturer.ToLower = "pantum" Then
				Return New PantumMeterProvider(SNMPWrapper)
			Else
				Return New NullMeterProvider(SNMPWrapper)

			End If

		End Function

#Region " DesignerTools "

		Private mobjSNMPWrapper As SNMPWrapper

		Protected Property SNMPWrapper As SNMPWrapper

#End Region

#Region " OEM functions "

		Protected Function CreateJobCounter(ByVal ColorType As JobCounter.JobColorTypes, ByVal CounterType As JobCounter.JobCounterTypes, ByVal Count As Integer) As JobCounter
			Dim _JobCounter As New JobCounter

			_JobCounter.ReadingDate = Now
			_JobCounter.JobColorTypeIndex = ColorType
			_JobCounter.JobCounterTypeIndex = CounterType
			_JobCounter.Count = Count
			Return _JobCounter

		End Function

#End Region

	End Class

End Namespace
