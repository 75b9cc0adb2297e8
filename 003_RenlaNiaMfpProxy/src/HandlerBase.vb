Imports System.Web
Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' Base of the site's handlers: the same permission check as the pages'.
''' </summary>
Public Class HandlerBase
    Public Sub CheckPermission(ByVal ResourceIdentifier As String, ByVal Permission As AuthorizationRolePermission.PermissionTypes)
        PageBase.DemandPermission(HttpContext.Current, ResourceIdentifier, Permission)
    End Sub
End Class
