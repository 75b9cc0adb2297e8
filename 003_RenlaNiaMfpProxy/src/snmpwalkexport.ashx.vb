Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports System.IO
Imports System.Web
Imports System.Web.Services

Public Class SnmpWalkExport
    Inherits HandlerBase
    Implements System.Web.IHttpHandler


    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        ' The permission is checked against the walk page, so whoever may view that page may also
        ' export.
        CheckPermission("snmpwalk.aspx", AuthorizationRolePermission.PermissionTypes.View)

        Dim address As String = context.Request("address").ToString
        Dim connDetail As String = ""
        Dim strWriter As New StringWriter

        ' Reverses the page's encoding: Base64 back to the colon-joined UTF-8 string.
        If context.Request("conn") IsNot Nothing Then connDetail = Text.Encoding.UTF8.GetString(Convert.FromBase64String(context.Request("conn").ToString))

        Dim osa As New OsaController

        ' Five parts selects the SNMPv3 export and one part the community-only export. Any other
        ' count calls neither, and the CSV is sent empty. With no conn value, the community
        ' "public" is used.
        If connDetail <> String.Empty Then
            If connDetail.Split(":"c).Length = 5 Then
                osa.ExportSNMPWalk(strWriter, address, connDetail.Split(":"c)(0), connDetail.Split(":"c)(1), connDetail.Split(":"c)(2), connDetail.Split(":"c)(3), connDetail.Split(":"c)(4))
            ElseIf connDetail.Split(":"c).Length = 1 Then
                osa.ExportSNMPWalk(strWriter, address, connDetail.Split(":"c)(0))
            End If
        Else
            osa.ExportSNMPWalk(strWriter, address, "public")
        End If

        osa = Nothing

        ' Clearing first drops anything already buffered, so the response holds only the CSV. The
        ' download file name includes the address.
        context.Response.Clear()
        context.Response.Cache.SetMaxAge(System.TimeSpan.FromSeconds(60))
        context.Response.AddHeader("Content-Disposition", "attachment;filename=SNMPWalk-" + address + ".csv")
        context.Response.AddHeader("Content-Type", "text/csv")
        context.Response.Write(strWriter.ToString)
        context.Response.End()

    End Sub

    ''' <summary>
    ''' Returning False makes ASP.NET create a new handler instance for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
