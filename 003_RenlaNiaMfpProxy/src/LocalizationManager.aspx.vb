' A page open only to users with full control that lists languages for exporting translations and
' imports uploaded CSV translations into XML resource files under App_LocalResources. Page_Load
' checks permission, localizes its controls and, on first load, fills the language list and wires
' the export and add-language links to client script. An upload is saved in an "import" folder
' under the data directory, either as one CSV or as a zip whose CSVs are extracted there. That
' folder is emptied before and after each upload. Each CSV is merged into the resource file that
' shares its name, which is seeded from the matching English file when it does not yet exist.
Imports System.Collections.Generic
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports System.IO.Compression
Imports System.Xml

Public Class LocalizationManager
    Inherits PageBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckPermission(AuthorizationRolePermission.PermissionTypes.FullControl)
        LocalizePage()

        If Not IsPostBack Then
            ' On a 32-bit process the import panel is hidden and an explanatory message is shown
            ' in its place.
            If Not Environment.Is64BitProcess Then
                pnlImport.Visible = False
                lblImportMessage.Text = Localize("ImportMessage", "Import is not available in the 32 bit version of MICAS Agent.  Use the 64 bit version instead.")
                lblImportMessage.Visible = True
            End If

            LoadLists()
            ' The client function names carry the page's ClientID as a prefix, and "return false"
            ' stops the link from posting back.
            lnkExport.OnClientClick = Me.ClientID + "_Export(); return false;"
            lnkAddLanguage.OnClientClick = Me.ClientID + "_AddCustomLanguage(); return false;"
        End If
    End Sub

    Public Sub LocalizePage()
        Localize(lblLocalizationHeading)
        Localize(ctlExportSettingsHeading)
        Localize(lblLanguage)
        Localize(chkMissingOnly)
        Localize(lblCustom)
        Localize(lnkAddLanguage)
        Localize(lnkExport)

        Localize(ctlImportSettingsHeading)
        Localize(lblImport)
        Localize(lnkImport)
    End Sub

    Public Sub LoadLists()
        Dim cultures As New SortedDictionary(Of String, String)
        Dim languages As New SortedDictionary(Of String, String)

        ' Cultures are keyed by two-letter ISO code, so only the first culture seen for each code
        ' supplies its display name.
        For Each culture As System.Globalization.CultureInfo In System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.AllCultures)
            If Not cultures.ContainsKey(culture.TwoLetterISOLanguageName) Then
                cultures.Add(culture.TwoLetterISOLanguageName, culture.DisplayName)
            End If
        Next

        ' The map is turned around so the list sorts by display name. For example, "en" →
        ' "English" becomes "English" → "en", which gives the item text "English [en]" and the
        ' value "en".
        For Each key As String In cultures.Keys
            languages.Add(cultures(key), key)
        Next

        For Each key As String In languages.Keys
            lstLanguage.Items.Add(New ListItem(String.Format("{0} [{1}]", key, languages(key)), languages(key)))
        Next

        Try
            ' SelectedValue throws when no item has the value "en", which is why the assignment is
            ' wrapped in Try.
            lstLanguage.SelectedValue = "en"
        Catch ex As Exception
            ' do nothing -- failure to select English is not fatal.
        End Try
    End Sub

    Private Sub lnkImport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkImport.Click
        ' Nothing is saved or cleared when the upload has no file name.
        If ctlFile.PostedFile Is Nothing OrElse ctlFile.PostedFile.FileName = String.Empty Then
            lblUploadMessage.Text = Localize("NoFileImportMessage", "Please select a file to upload.")
            Return
        End If

        Dim Folder As String = Path.Combine(DatabaseUtilities.GetDataDirectory, "import")
        If Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
        ' Clearing first keeps files left from an earlier upload from being extracted beside, or
        ' imported with, this one.
        ClearImportFolder(Folder)

        ' GetFileName keeps only the file name, dropping any client path sent with the upload.
        Dim FullPath As String = Path.Combine(Folder, Path.GetFileName(ctlFile.PostedFile.FileName))
        Dim Extension As String = Path.GetExtension(ctlFile.PostedFile.FileName).ToLower

        Select Case Extension
            Case ".zip"
                ' save zip to disk, then extract all csv files to import folder.
                ctlFile.PostedFile.SaveAs(FullPath)
                ' The zip is extracted into the same folder it was saved in. The loop below then
                ' imports only the CSVs at the top level of that folder, and the .zip itself is
                ' skipped by the extension check.
                ZipFile.ExtractToDirectory(FullPath, Folder)

                ' loop through each csv file in the import folder and import.
                For Each File As String In Directory.EnumerateFiles(Folder)
                    Extension = Path.GetExtension(File).ToLower
                    Select Case Extension
                        Case ".csv"
                            Import(File)
                    End Select
                Next

            Case ".csv"
                ctlFile.PostedFile.SaveAs(FullPath)
                Import(FullPath)

            Case Else
                lblUploadMessage.Text = Localize("ValidFileExtensionMessage", "Please select a file of type csv or zip (containing csv files).")
        End Select

        ' Removing the upload and the extracted files afterwards leaves the import folder empty
        ' between requests.
        ClearImportFolder(Folder)
    End Sub

    ''' <summary>
    ''' Deletion errors are swallowed so that cleanup never aborts the import. Subfolders are
    ''' removed recursively.
    ''' </summary>
    Private Sub ClearImportFolder(Folder As String)
        'cleanup import folder if it exists.
        For Each File As String In Directory.EnumerateFiles(Folder)
            Try
                IO.File.Delete(File)
            Catch ex As Exception
                ' do nothing -- failure to delete may be transient.
            End Try
        Next
        For Each SubFolder As String In Directory.EnumerateDirectories(Folder)
            Try
                Directory.Delete(SubFolder, True)
            Catch ex As Exception
                ' do nothing -- failure to delete may be transient.
            End Try
        Next
    End Sub

    Public Sub Import(FullPath As String)
        'Import csv to modify translation databases.

        Dim TemplateFile As String
        ' The resource name is the CSV's name without ".csv". For "Default.aspx.fr.resx.csv" it is
        ' "Default.aspx.fr.resx", which splits into four parts.
        Dim ResourceName As String = IO.Path.GetFileNameWithoutExtension(FullPath)
        Dim ResourceParts As String() = ResourceName.Split(".")
        Dim Extension As String = IO.Path.GetExtension(FullPath).ToLower
        Select Case Extension
            Case ".csv"
            Case Else
                Return
        End Select

        Dim count As Integer
        Dim done As Boolean = False
        Dim MultiLine As Boolean

        Dim TargetFile As String = IO.Path.Combine(HttpContext.Current.Server.MapPath("~\App_LocalResources"), ResourceName)
        Dim Parser As FileIO.TextFieldParser = New FileIO.TextFieldParser(FullPath)
        Parser.TextFieldType = FileIO.FieldType.Delimited
        Parser.SetDelimiters(",")
        ' Quoted fields let a value contain commas or line breaks.
        Parser.HasFieldsEnclosedInQuotes = True
        Try

            ' The second-to-last part is replaced with "en" to find the template. With four parts,
            ' "Default.aspx.fr.resx" maps to "Default.aspx.en.resx", and with three,
            ' "Site.fr.resx" maps to "Site.en.resx". Any other part count is rejected.
            If ResourceParts.Length = 3 Then
                TemplateFile = ResourceParts(0) + ".en." + ResourceParts(2)
            ElseIf ResourceParts.Length = 4 Then
                TemplateFile = ResourceParts(0) + "." + ResourceParts(1) + ".en." + ResourceParts(3)
            ElseIf ResourceParts.Length = 5 Then
                TemplateFile = ResourceParts(0) + "." + ResourceParts(1) + "." + ResourceParts(2) + ".en." + ResourceParts(4)
            Else
                lblImport.Text = "Unrecognized resource: " + ResourceName
                Exit Sub
            End If

            TemplateFile = System.IO.Path.Combine(HttpContext.Current.Server.MapPath("~\App_LocalResources"), TemplateFile)

            ' A CSV is imported only when an English resource file of the matching name exists.
            If IO.File.Exists(TemplateFile) Then

                If Not Parser Is Nothing Then

                    Dim xml As XmlDocument = New XmlDocument
                    ' An existing target is updated in place. Otherwise the English file is loaded
                    ' and stripped of every data entry, keeping its root structure as an empty
                    ' shell.
                    If IO.File.Exists(TargetFile) Then
                        xml.Load(TargetFile)
                    Else
                        xml.Load(TemplateFile)
                        For Each Node As XmlElement In xml.SelectNodes("//data")
                            xml.SelectSingleNode("//root").RemoveChild(Node)
                        Next
                    End If

                    Do While (Not done AndAlso Parser.EndOfData = False)
                        MultiLine = False
                        count = count + 1

                        Dim Values As String() = Parser.ReadFields()
                        ' Rows with fewer than two fields are skipped, and any columns beyond the
                        ' second are ignored.
                        If Values.Length < 2 Then Continue Do
                        Dim Name As String = Values(0)
                        Dim Value As String = Values(1)
                        ' A header row of "name,value" is skipped, compared case-insensitively.
                        If Name.ToLower = "name" AndAlso Value.ToLower = "value" Then Continue Do

                        Dim Node As XmlElement = Nothing
                        ' Entries are matched on the name attribute. Because each row overwrites
                        ' the value it finds, the last of several rows with the same name wins.
                        For Each Candidate As XmlElement In xml.SelectNodes("//data")
                            If Candidate.GetAttribute("name") = Name Then
                                Node = Candidate
                                Exit For
                            End If
                        Next
                        If Node Is Nothing Then
                            Node = xml.CreateElement("data")
                            Node.SetAttribute("name", Name)
                            Node.SetAttribute("xml:space", "preserve")
                            xml.SelectSingleNode("//root").AppendChild(Node)
                        End If

                        ' An existing value child is reused, or one is added if the entry lacks
                        ' it.
                        Dim ValueElement As XmlElement = Node.SelectSingleNode("value")
                        If ValueElement Is Nothing Then
                            ValueElement = xml.CreateElement("value")
                            Node.AppendChild(ValueElement)
                        End If

                        ValueElement.InnerText = Value
                    Loop

                    ' Saving writes the whole document to the target, replacing the file on disk.
                    xml.Save(TargetFile)

                    Parser.Close()

                    lblUploadMessage.Text = "Import Complete."
                End If

            Else
                lblImport.Text = "Unrecognized resource: " + ResourceName
                Exit Sub
            End If

        Finally
            ' The Finally block closes the parser on every path, including the early Exit Sub when
            ' the resource name is not recognized.
            Parser.Close()
        End Try

    End Sub

End Class
