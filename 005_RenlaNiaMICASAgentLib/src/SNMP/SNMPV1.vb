' Wraps SnmpSharpNet's SimpleSnmp for SNMP version 1 reads against one MfpDevice. Each of Get,
' GetNext and List builds a fresh SimpleSnmp from Device.NetworkAddress, copies the community,
' timeout, retry and exception settings into it, and returns its dictionary keyed by OID. Device
' must be set, through the constructor or the property, before any call.
Imports RenlaNia.MICASAgent.Lib.Data
Imports SnmpSharpNet

Namespace SNMP
	Public Class SNMPV1

		''' <summary>
		''' Never empty after construction: both constructors and the Community setter fall back to
		''' "public" for Nothing or an empty value.
		''' </summary>
		Dim mstrCommunity As String

		Public Property Device As MfpDevice

		Public Property SuppressExceptions As Boolean

		''' <summary>
		''' Left at 0 unless set, and passed unchanged to SimpleSnmp on every call.
		''' </summary>
		Public Property Timeout As Integer

		Public Property Retry As Integer = 1

		Public Sub New()
			mstrCommunity = "public"
		End Sub

		Public Sub New(ByVal Device As MfpDevice)
			mstrCommunity = "public"
			Me.Device = Device
		End Sub

		Public Property Community As String
			Get
				Return mstrCommunity
			End Get
			Set(value As String)
				If value Is Nothing OrElse value = String.Empty Then
					value = "public"
				End If
				mstrCommunity = value
			End Set
		End Property

		Public Function [Get](ByVal OID As String) As Dictionary(Of Oid, AsnType)
			Dim objSnmp As New SimpleSnmp(Device.NetworkAddress)
			Dim objReturn As Dictionary(Of Oid, AsnType)

			objSnmp.SuppressExceptions = SuppressExceptions
			objSnmp.Community = Community
			objSnmp.Timeout = Timeout
			objSnmp.Retry = Retry
			objReturn = objSnmp.Get(SnmpVersion.Ver1, {OID})
			Return objReturn
		End Function

		Public Function GetNext(ByVal OID As String) As Dictionary(Of Oid, AsnType)
			Dim objSnmp As New SimpleSnmp(Device.NetworkAddress)
			Dim objReturn As Dictionary(Of Oid, AsnType)

			objSnmp.SuppressExceptions = SuppressExceptions
			objSnmp.Community = Community
			objSnmp.Timeout = Timeout
			objSnmp.Retry = Retry
			objReturn = objSnmp.GetNext(SnmpVersion.Ver1, {OID})
			Return objReturn
		End Function

		Public Function List(ByVal OID As String) As Dictionary(Of Oid, AsnType)
			Dim objSnmp As New SimpleSnmp(Device.NetworkAddress)
			Dim objReturn As Dictionary(Of Oid, AsnType)

			objSnmp.SuppressExceptions = SuppressExceptions
			objSnmp.Community = Community
			objSnmp.Timeout = Timeout
			objSnmp.Retry = Retry
			' Walk returns every OID in the subtree below the given one, which is how a whole
			' table OID from SNMPReference is read.
			objReturn = objSnmp.Walk(SnmpVersion.Ver1, OID)
			Return objReturn
		End Function


	End Class

End Namespace
