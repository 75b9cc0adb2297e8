Namespace Models
	Public MustInherit Class AgentRemoteCommand
		Public Property ID As Guid
		Public Property MfpHelperID As Guid

		Public Property Status As Integer
		Public Property StatusMessage As String

#Region "Command Statuses Enumerator"
		Public Enum CommandStatuses
			Pending = 0
			' Retries when a previous send command failed or taks too long to reply 
			Retry1 = 1
			Retry2 = 2
			Retry3 = 3
			' ========================
			Success = 99
			[Error] = 100
			Cancelled = 101
		End Enum
#End Region

	End Class
End Namespace
