' Service contract that lets another process poll the upgrade's state and percent complete.
Imports System.ServiceModel

<ServiceContract()> _
Public Interface IIPCService
    <OperationContract()> _
    Function CurrentState() As StatusData.StatusStates
    <OperationContract()> _
    Function PercentComplete() As Integer

End Interface
