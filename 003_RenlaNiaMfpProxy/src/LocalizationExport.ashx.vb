Imports System.IO
Imports System.IO.Compression
Imports System.Web
Imports System.Xml
Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' LocalizationExport.ashx, which the localization manager's Export asks for a language: every English
''' template of ~/App_LocalResources as a CSV of name,value rows, named as the manager's import reads it
''' back ("Centro.aspx.fr.resx.csv"), in one zip. With missingonly=true, only the entries that the
''' language's own file lacks or leaves empty, and no CSV for a template that lacks none.
''' </summary>
Public Class LocalizationExport
    Inherits HandlerBase
    Implements IHttpHandler

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        CheckPermission("LocalizationManager.aspx", AuthorizationRolePermission.PermissionTypes.FullControl)

        Dim strLanguage As String = context.Request("language")
        Dim blnMissingOnly As Boolean = String.Equals(context.Request("missingonly"), "true", StringComparison.OrdinalIgnoreCase)
        Dim strFolder As String = context.Server.MapPath("~\App_LocalResources")
        Dim objZip As New MemoryStream

        Using objArchive As New ZipArchive(objZip, ZipArchiveMode.Create, True)
            For Each strTemplate As String In Directory.GetFiles(strFolder, "*.en.resx")
                Dim strName As String = Path.GetFileName(strTemplate)
                strName = strName.Substring(0, strName.Length - ".en.resx".Length) & "." & strLanguage & ".resx"
                Dim objTranslated As Dictionary(Of String, String) = ReadEntries(Path.Combine(strFolder, strName))
                Dim objRows As New List(Of String)
                For Each objEntry As KeyValuePair(Of String, String) In ReadEntries(strTemplate)
                    Dim strTranslation As String = Nothing
                    If blnMissingOnly AndAlso objTranslated.TryGetValue(objEntry.Key, strTranslation) AndAlso strTranslation <> String.Empty Then Continue For
                    objRows.Add(Quote(objEntry.Key) & "," & Quote(objEntry.Value))
                Next
                If objRows.Count = 0 Then Continue For

                Using objWriter As New StreamWriter(objArchive.CreateEntry(strName & ".csv").Open(), Encoding.UTF8)
                    objWriter.WriteLine("name,value")
                    objRows.ForEach(AddressOf objWriter.WriteLine)
                End Using
            Next
        End Using

        context.Response.Clear()
        context.Response.ContentType = "application/zip"
        context.Response.AddHeader("Content-Disposition", "attachment;filename=Localization." & strLanguage & ".zip")
        context.Response.BinaryWrite(objZip.ToArray())
        context.Response.End()
    End Sub

    ''' <summary>
    ''' The data entries of a resource file, as Localization reads them; none when the file is missing.
    ''' </summary>
    Private Shared Function ReadEntries(ByVal ResourceFile As String) As Dictionary(Of String, String)
        Dim objEntries As New Dictionary(Of String, String)
        If Not File.Exists(ResourceFile) Then Return objEntries
        Dim objDocument As New XmlDocument()
        objDocument.Load(ResourceFile)
        For Each objData As XmlElement In objDocument.SelectNodes("//root/data")
            Dim objValue As XmlNode = objData.SelectSingleNode("value")
            If objValue IsNot Nothing Then objEntries(objData.GetAttribute("name")) = objValue.InnerText
        Next
        Return objEntries
    End Function

    Private Shared Function Quote(ByVal Value As String) As String
        Return """" & Value.Replace("""", """""") & """"
    End Function

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
