Imports System.Collections.Generic
Imports System.Runtime.Serialization

Namespace Models
	''' <summary>
	''' Holds one agent's identity, network address details, queued remote commands, devices,
	''' settings and dashboard data.
	''' </summary>
	Public Class Agent
		Public Property ID As Guid
		Public Property Dealership As Dealership
		Public Property Customer As Customer
		Public Property RegistrationKey As String
		''' <summary>
		''' Data-contract serializers skip HasPendingCommands, so it is neither written nor read
		''' when the agent is serialized that way.
		''' </summary>
		<IgnoreDataMember()>
		Public Property HasPendingCommands As Boolean
		Public Property LANIPAddress As String
		Public Property IPAddress As String
		Public Property LocalPort As Integer
		Public Property Description As String
		Public Property ApplicationVersion As String
		Public Property HostName As String
		Public Property DomainName As String

		''' <summary>
		''' Each kind of remote command has its own list, and no constructor here creates them, so
		''' each list stays Nothing until a caller assigns it.
		''' </summary>
		Public Property RemoteRegisterCommands As List(Of RemoteRegisterCommand)
		Public Property RemoteDiscoveryCommands As List(Of RemoteDiscoveryCommand)
		Public Property RemoteFirmwareUpdateCommands As List(Of RemoteFirmwareUpdateCommand)
		Public Property RemoteSNMPWalkCommands As List(Of RemoteSNMPWalkCommand)


		Public Property Devices As IList(Of Device)
		Public Property Dashboard As DashboardData
		Public Property AgentSettings As AgentSettings


		''' <summary>
		''' Groups the summary, alerts, toner levels and meter readings that belong to this agent's
		''' dashboard.
		''' </summary>
		Public Class DashboardData
			Public Property Summary As DashboardSummary
			Public Property Alerts As List(Of DeviceAlert)
			Public Property TonerLevels As List(Of DeviceTonerLevel)
			Public Property Meters As List(Of DeviceMeter)
		End Class
	End Class

End Namespace
