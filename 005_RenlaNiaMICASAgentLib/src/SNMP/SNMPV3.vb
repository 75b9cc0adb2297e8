' Performs SNMP version 3 reads against one MfpDevice through one UdpTarget and one shared Pdu
' that Get, GetNext and List rewrite on each call, so an instance should serve one call at a time.
' IsEnabled runs engine discovery, and IsAuthenticated loads the keys and finds working
' algorithms; each runs once and caches its answer. Requests carry credentials only after
' IsAuthenticated has run. Replies pass through TransformResult, so any failure shows up as an
' empty dictionary.
Imports RenlaNia.MICASAgent.Lib.Data
Imports SnmpSharpNet

Namespace SNMP
	Public Class SNMPV3
		Implements IDisposable

		''' <summary>
		''' Undefined (99) marks a check not yet run; the two cached fields start there and switch
		''' to True or False on first read, so each network check runs once per instance.
		''' </summary>
		Public Enum TriState As Byte
			Undefined = 99
			[False] = 0
			[True] = 1
		End Enum

		Private disposedValue As Boolean

		Public Property Device As MfpDevice

		Public Property UDPTarget As UdpTarget
		Public Property mobjSecureAgentParameters As SecureAgentParameters
		Public Property Timeout As Integer = 5000
		Public Property Retry As Integer = 1
		''' <summary>
		''' One request object is shared by every call, including the authentication probes, which
		''' send whatever type and OID the last call left in it.
		''' </summary>
		Public Property PDU As New Pdu

		Private mintIsEnabled As TriState = TriState.Undefined

		Private mintIsAuthenticated As TriState = TriState.Undefined

		Public Sub New(ByVal Device As MfpDevice)
			Me.Device = Device
			' Parse throws when NetworkAddress is not a literal IP address, so host names are
			' rejected at construction.
			UDPTarget = New UdpTarget(Net.IPAddress.Parse(Me.Device.NetworkAddress))
			SecureAgentParameters = New SecureAgentParameters
		End Sub

		Public ReadOnly Property IsAuthenticated As TriState
			Get
				If mintIsAuthenticated = TriState.Undefined Then
					If CheckIsAuthenticated() Then
						mintIsAuthenticated = TriState.True
					Else
						mintIsAuthenticated = TriState.False
					End If
				End If
				Return mintIsAuthenticated
			End Get
		End Property

		Public ReadOnly Property IsEnabled As TriState
			Get
				If mintIsEnabled = TriState.Undefined Then
					If CheckIsSNMPV3Enabled() Then
						mintIsEnabled = TriState.True
					Else
						mintIsEnabled = TriState.False
						' Only a failed discovery is written back to the Device.
						Device.SNMPV3Enabled = False
					End If
				End If
				Return mintIsEnabled
			End Get
		End Property

		Public Property SecureAgentParameters As SecureAgentParameters
			Get
				Return mobjSecureAgentParameters
			End Get
			Set(value As SecureAgentParameters)
				mobjSecureAgentParameters = value
			End Set
		End Property

		Private Function CheckIsSNMPV3Enabled() As Boolean
			' Discovery uses a fixed 5000 ms and 3 retries; Get, GetNext and List restore Timeout
			' and Retry on the shared target afterwards.
			UDPTarget.Timeout = 5000
			UDPTarget.Retry = 3

			Try
				' Discovery stores the agent's engine data in SecureAgentParameters for later
				' authenticated requests; any exception counts as not enabled.
				If Not UDPTarget.Discovery(SecureAgentParameters) Then
					Return False
				Else
					Return True
				End If
			Catch ex As Exception
				Return False
			End Try

		End Function

		Public Function CheckIsAuthenticated() As Boolean
			Dim objSqlCeProvider As New SqlCeProvider
			Dim objMfpHelperSettings As MfpHelperSettings

			' DealershipID from the local settings is the argument the device needs to return its
			' authentication and privacy keys.
			objMfpHelperSettings = objSqlCeProvider.GetMfpHelperSettings
			objSqlCeProvider.Dispose()
			objSqlCeProvider = Nothing

			Dim mstrSNMPV3AuthenticationKey As String = Device.SNMPV3AuthenticationKey(objMfpHelperSettings.DealershipID)
			Dim mstrSNMPV3PrivacyKey As String = Device.SNMPV3PrivacyKey(objMfpHelperSettings.DealershipID)

			SecureAgentParameters.authPriv(Device.SNMPV3UserName, Device.SNMPV3AuthenticationAlgorithm, mstrSNMPV3AuthenticationKey, Device.SNMPV3PrivacyAlgorithm, mstrSNMPV3PrivacyKey)
			If Device.SNMPV3ContextName <> String.Empty Then
				SecureAgentParameters.ContextName.Set(Device.SNMPV3ContextName)
			End If

			Dim objSnmpV3Packet As SnmpV3Packet

			Try
				objSnmpV3Packet = GetResult()
				If objSnmpV3Packet IsNot Nothing Then
					' Success rests on the reply's authentication flag alone, not on its PDU type
					' or error status.
					If objSnmpV3Packet.MsgFlags.Authentication Then
						Return True
					End If
				End If

				If ScanProtocols(mstrSNMPV3AuthenticationKey, mstrSNMPV3PrivacyKey) Then
					Return True
				Else
					Return False
				End If
			Catch ex As Exception
				Return False
			End Try

		End Function

		Public Function ScanProtocols(ByVal AuthenticationKey As String, ByVal PrivacyKey As String) As Boolean
			Dim objSnmpV3Packet As SnmpV3Packet

			' 2 digests × 5 privacy protocols × 3 context names gives up to 30 requests with the
			' same keys; the first authenticated reply wins and is saved to the Device. A device
			' context of "mfpdirect" or blank is tried twice.
			For Each auth In {AuthenticationDigests.MD5, AuthenticationDigests.SHA1}
				For Each priv In {PrivacyProtocols.DES, PrivacyProtocols.AES128, PrivacyProtocols.AES192, PrivacyProtocols.AES256, PrivacyProtocols.TripleDES}
					For Each mfpContextName In {Device.SNMPV3ContextName, "mfpdirect", ""}
						SecureAgentParameters.authPriv(Device.SNMPV3UserName, auth, AuthenticationKey, priv, PrivacyKey)
						' An empty name clears the context rather than setting it to an empty
						' string.
						If mfpContextName = String.Empty Then
							SecureAgentParameters.ContextName.Clear()
						Else
							SecureAgentParameters.ContextName.Set(mfpContextName)
						End If
						Try
							objSnmpV3Packet = GetResult()
							If objSnmpV3Packet IsNot Nothing Then
								If objSnmpV3Packet.MsgFlags.Authentication Then
									Device.SNMPV3AuthenticationAlgorithm = auth
									Device.SNMPV3PrivacyAlgorithm = priv
									Device.SNMPV3ContextName = mfpContextName
									Return True
								End If
							End If
						Catch ex As Exception
						End Try
					Next
				Next
			Next
			Return False
		End Function

		Public Function [Get](ByVal OID As String) As Dictionary(Of Oid, AsnType)
			Dim objReturn As Dictionary(Of Oid, AsnType)

			PDU.Type = PduType.Get
			PDU.VbList.Clear()
			PDU.VbList.Add(New Oid(OID))
			UDPTarget.Timeout = Timeout
			UDPTarget.Retry = Retry
			objReturn = TransformResult(GetResult)
			Return objReturn
		End Function

		Public Function GetNext(ByVal OID As String) As Dictionary(Of Oid, AsnType)
			Dim objReturn As Dictionary(Of Oid, AsnType)

			PDU.Type = PduType.GetNext
			PDU.VbList.Clear()
			PDU.VbList.Add(New Oid(OID))
			UDPTarget.Timeout = Timeout
			UDPTarget.Retry = Retry
			objReturn = TransformResult(GetResult)
			Return objReturn
		End Function

		Public Function List(ByVal OID As String) As Dictionary(Of Oid, AsnType)
			Dim objReturn As Dictionary(Of Oid, AsnType)

			' A single GetBulk request, so the result holds only what one reply carries under the
			' Pdu's repetition settings.
			PDU.Type = PduType.GetBulk
			PDU.VbList.Clear()
			PDU.VbList.Add(New Oid(OID))
			UDPTarget.Timeout = Timeout
			UDPTarget.Retry = Retry
			objReturn = TransformResult(GetResult)

			Return objReturn
		End Function

		Private Function TransformResult(ByVal Result As SnmpV3Packet) As Dictionary(Of Oid, AsnType)
			Dim objReturn As New Dictionary(Of Oid, AsnType)
			Dim objVB As Vb

			If Result IsNot Nothing Then
				' Reports (returned, for example, after failed authentication), error responses
				' and Nothing all yield an empty dictionary.
				If Result.ScopedPdu.Type = PduType.Report Then
				ElseIf Result.ScopedPdu.Type = PduType.Response AndAlso Result.ScopedPdu.ErrorStatus = 0 Then
					For Each objVB In Result.ScopedPdu.VbList
						objReturn.Add(objVB.Oid, objVB.Value)
					Next
				End If
			End If

			Return objReturn
		End Function

		Private Function GetResult() As SnmpV3Packet
			Try
				' Any exception from the request, such as a timeout, becomes Nothing, which
				' callers treat as no reply.
				Return UDPTarget.Request(PDU, SecureAgentParameters)
			Catch ex As Exception
				Return Nothing
			End Try
		End Function


		Protected Overridable Sub Dispose(disposing As Boolean)
			If Not disposedValue Then
				If disposing Then
					If UDPTarget IsNot Nothing Then
						UDPTarget.Close()
					End If
				End If

				disposedValue = True
			End If
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
			Dispose(disposing:=True)
			GC.SuppressFinalize(Me)
		End Sub
	End Class

End Namespace
