' WCF contract for sharing progress: one operation sets percent complete and state together, and
' two others read each back separately.
Imports System.ServiceModel
Imports RenlaNia.MICASAgent.Lib.Data.StatusData

<ServiceContract>
Public Interface IIPCService

    <OperationContract()>
    Sub SetCurrentState(ByVal PercentComplete As Integer, ByVal State As StatusStates)

    <OperationContract()>
    Function GetCurrentState() As StatusStates

    <OperationContract()>
    Function GetPercentComplete() As Integer

End Interface
