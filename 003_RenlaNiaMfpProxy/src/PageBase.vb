Imports System.Web
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' Base of the site's pages: localisation through one Localization object per page, the check of
''' the signed-in user's permission on a resource (a page's file name), and the switches of the
''' Apps table.
''' </summary>
Public Class PageBase
    Inherits Page

    Private mobjLocalization As Localization

    Private ReadOnly Property Localization() As Localization
        Get
            If mobjLocalization Is Nothing Then mobjLocalization = New Localization(Me)
            Return mobjLocalization
        End Get
    End Property

#Region "Localize"
    Public Function LocalizeGlobal(ByVal Key As String, ByVal DefaultValue As String) As String
        Return Me.Localization.LocalizeGlobal(Key, DefaultValue)
    End Function
    Public Overloads Function Localize(ByVal Key As String, ByVal DefaultValue As String) As String
        Return Me.Localization.Localize(Key, DefaultValue)
    End Function
    Public Overloads Sub Localize(ByVal Control As Repeater)
        Me.Localization.Localize(Control)
    End Sub
    Public Overloads Sub Localize(ByVal Control As GridView)
        Me.Localization.Localize(Control)
    End Sub
    Public Overloads Sub Localize(ByVal Control As HtmlGenericControl)
        Me.Localization.Localize(Control)
    End Sub
    Public Overloads Sub Localize(ByVal Control As Label)
        Me.Localization.Localize(Control)
    End Sub
    Public Overloads Sub Localize(ByVal Control As Button)
        Me.Localization.Localize(Control)
    End Sub
    Public Overloads Sub Localize(ByVal Control As LinkButton)
        Me.Localization.Localize(Control)
    End Sub
    Public Overloads Sub Localize(ByVal Control As HyperLink)
        Me.Localization.Localize(Control)
    End Sub
    Public Overloads Sub Localize(ByVal Control As CheckBox)
        Me.Localization.Localize(Control)
    End Sub
    Public Overloads Sub Localize(ByVal Control As Literal)
        Me.Localization.Localize(Control)
    End Sub
    Public Overloads Sub Localize(ByVal Control As Literal, ByVal Key As String)
        Me.Localization.Localize(Control, Key)
    End Sub
#End Region

    ''' <summary>
    ''' The permission on this page's own file name.
    ''' </summary>
    Public Sub CheckPermission(ByVal Permission As AuthorizationRolePermission.PermissionTypes)
        CheckPermission(IO.Path.GetFileName(Request.CurrentExecutionFilePath), Permission)
    End Sub

    Public Sub CheckPermission(ByVal ResourceIdentifier As String, ByVal Permission As AuthorizationRolePermission.PermissionTypes)
        DemandPermission(Context, ResourceIdentifier, Permission)
    End Sub

    ''' <summary>
    ''' While the agent's settings require authentication, a user who is not signed in, or whose
    ''' role lacks the permission on the resource, is sent to log in; a user who must change the
    ''' password is sent to the login page's password change. FullControl holds every permission.
    ''' </summary>
    Friend Shared Sub DemandPermission(ByVal Context As HttpContext, ByVal ResourceIdentifier As String, ByVal Permission As AuthorizationRolePermission.PermissionTypes)
        Using objProvider As New SqlCeProvider
            If Not objProvider.GetMfpHelperSettings().RequireAuthentication Then Return

            Dim blnAllowed As Boolean = False
            If Context.User IsNot Nothing AndAlso Context.User.Identity.IsAuthenticated Then
                Try
                    Dim intGranted As AuthorizationRolePermission.PermissionTypes = objProvider.GetUserPermission(Context.User.Identity.Name, ResourceIdentifier)
                    blnAllowed = (intGranted And AuthorizationRolePermission.PermissionTypes.FullControl) <> 0 OrElse (intGranted And Permission) = Permission
                Catch ex As ResetPasswordException
                    Context.Response.Redirect("login.aspx?changepassword=1&ReturnUrl=" & HttpUtility.UrlEncode(Context.Request.RawUrl), True)
                End Try
            End If
            If Not blnAllowed Then Context.Response.Redirect("login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(Context.Request.RawUrl), True)
        End Using
    End Sub

    ''' <summary>
    ''' An app is on when its row in the Apps table is Enabled.
    ''' </summary>
    Public Shared Function IsAppEnabled(ByVal AppName As String) As Boolean
        Using objProvider As New SqlCeProvider
            Dim objApp As Apps = objProvider.GetAppByName(AppName)
            Return objApp IsNot Nothing AndAlso objApp.Status = Apps.AgentAppStatus.Enabled
        End Using
    End Function
End Class
