' A device model that adds a summary to the shared members it inherits from DeviceBase.
Namespace Models
<Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1034:NestedTypesShouldNotBeVisible")> _
Public NotInheritable Class Device : Inherits DeviceBase

    Public Property Summary As DeviceSummary

End Class
End Namespace
