' Declares an empty dashboard user control with no code-behind logic.
Namespace DashboardControls
Public Class MachineStatusPanel
    Inherits System.Web.UI.UserControl

End Class
End Namespace
