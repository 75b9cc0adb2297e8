Imports RenlaNia.MICASAgent.Lib.Data

Namespace SNMP.MeterReadingProviders

	Public Class NullMeterProvider
		Inherits MeterReadingProviderBase

		Sub New(ByVal SNMPWrapper As SNMPWrapper)

			Me.SNMPWrapper = SNMPWrapper

		End Sub

		''' <summary>
		'''This class is used in case you use MICAS with a device not for reading the meters, but the provider for reading the meter is someone else (a different device)
		'''This can be useful when using counters stored in a cloud, because we used multiple different hosts but we wanted to connect everything to one counting provider
		''' </summary>
		Public Overrides Function ListJobCounters() As JobCounterList

			' The list is always empty and no SNMP query is made. The stored wrapper is never read
			' here.
			Dim JobCounters As New JobCounterList

			Return JobCounters

		End Function

	End Class

End Namespace
