' Supplies localized text for ASP.NET Web Forms controls by reading .resx XML files under
' App_LocalResources, picking the file by the browser's first preferred language and falling back
' to English. There are two lookups: one against a per-page file named from the request path, and
' one against a shared Global file. Each lookup checks the page cache first. On a miss it parses
' the whole file, caches every entry and returns the match. The Localize overloads build a key
' from the control ID and pass the control's current text as the default; Repeater support walks
' each bound item's control tree.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml

Public Class Localization
	Private Property Page As Page
	Private Property LocalResourceFile As String

	Sub New(ByVal Page As Page)
		Me.Page = Page
		' Removing every slash from the path makes the file prefix, e.g. "/Admin/Default.aspx"
		' becomes "AdminDefault.aspx", so the German file looked for is
		' "AdminDefault.aspx.de.resx".
		LocalResourceFile = HttpContext.Current.Request.CurrentExecutionFilePath.Replace("/", "")
	End Sub

	Sub New(ByVal Page As Page, LocalResourceFile As String)
		Me.Page = Page
		Me.LocalResourceFile = LocalResourceFile
	End Sub

	Public Function LocalizeGlobal(ByVal Key As String, DefaultValue As String) As String
		Dim language As String = GetSelectedLanguage()

		Dim LocalizationString As String = GetGlobalLocalizationString(Key, language)

		' A missing key and a key whose stored value is empty both return DefaultValue, since both
		' come back as String.Empty.
		Return IIf(LocalizationString = String.Empty, DefaultValue, LocalizationString).ToString()
	End Function

	Private Function GetGlobalLocalizationString(ByVal key As String, language As String) As String
		Dim localizationValue As String = String.Empty

		Dim found As Boolean = False

		' Only neutral-language files are used: "de-DE" is cut to "de" before the file name is
		' built.
		If language.IndexOf("-"c) >= 0 Then
			language = Split(language, "-")(0)
		End If

		Dim resourceFile As String
		resourceFile = IO.Path.Combine(HttpContext.Current.Server.MapPath("~\\App_LocalResources"), "Global." & language & ".resx")
		' When the language file does not exist, English is tried instead; if that is also absent
		' nothing is loaded and the caller gets its default.
		If Not IO.File.Exists(resourceFile) Then
			language = "en"
			resourceFile = IO.Path.Combine(HttpContext.Current.Server.MapPath("~\\App_LocalResources"), "Global." & language & ".resx")
		End If

		' A key with no dot, or one starting with a dot (IndexOf returns 0), gets ".Text"
		' appended, so "Title" is looked up as "Title.Text".
		If (key.IndexOf(".", StringComparison.Ordinal) < 1) Then
			key += ".Text"
		End If

		' The cache key uses the language after the fallback, e.g. "Global.en:Title.Text", so
		' English entries are shared by every request that fell back.
		Dim cacheKey As String = "Global." & language & ":" & key
		Dim cachedValue As Object = Page.Cache.Get(cacheKey)
		' Keys that are absent from the file are never cached, so each lookup of such a key
		' reloads and reparses the whole file.
		If Not (cachedValue Is Nothing) Then
			localizationValue = cachedValue.ToString
			found = True
		ElseIf IO.File.Exists(resourceFile) Then
			Dim xmlDocument As New XmlDocument()
			xmlDocument.Load(resourceFile)
			For Each xmlNode As XmlNode In xmlDocument.SelectNodes("//root/data")
				Dim xmlElement As XmlElement = xmlNode
				Dim nodeValue As XmlNode = xmlElement.SelectSingleNode("value")
				If Not (nodeValue Is Nothing) Then
					' Every entry is cached with no expiration. Cache.Add leaves an existing item
					' in place, so for a duplicated name the cache keeps the first value, while
					' the loop returns the last match.
					Me.Page.Cache.Add("Global." & language & ":" & xmlElement.GetAttribute("name"), nodeValue.InnerText, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.Normal, Nothing)
					If xmlElement.GetAttribute("name") = key Then
						localizationValue = nodeValue.InnerText
						found = True
					End If
				End If
				xmlElement = Nothing
			Next
		End If

		Return localizationValue
	End Function

	Public Function GetSelectedLanguage() As String
		If (Not HttpContext.Current.Request.UserLanguages Is Nothing AndAlso HttpContext.Current.Request.UserLanguages.Length > 0) Then
			Return HttpContext.Current.Request.UserLanguages(0)
		End If
		' Used when the request sends no Accept-Language values, for example from non-browser
		' clients.
		Return System.Globalization.CultureInfo.CurrentUICulture.Name
	End Function

	Public Function Localize(ByVal Key As String, DefaultValue As String) As String
		Dim language As String = GetSelectedLanguage()

		Dim LocalizationString As String = GetLocalizationString(Key, language)

		Return IIf(LocalizationString = String.Empty, DefaultValue, LocalizationString).ToString()
	End Function

	Private Function GetLocalizationString(ByVal key As String, language As String) As String
		Dim localizationValue As String = String.Empty

		Dim found As Boolean = False

		If language.IndexOf("-"c) >= 0 Then
			language = Split(language, "-")(0)
		End If

		Dim resourceFile As String
		' Same steps as the global lookup, but the file and cache keys are prefixed with this
		' page's LocalResourceFile instead of "Global".
		resourceFile = IO.Path.Combine(HttpContext.Current.Server.MapPath("~\\App_LocalResources"), LocalResourceFile & "." & language & ".resx")
		If Not IO.File.Exists(resourceFile) Then
			language = "en"
			resourceFile = IO.Path.Combine(HttpContext.Current.Server.MapPath("~\\App_LocalResources"), LocalResourceFile & "." & language & ".resx")
		End If

		If (key.IndexOf(".", StringComparison.Ordinal) < 1) Then
			key += ".Text"
		End If

		Dim cacheKey As String = LocalResourceFile & "." & language & ":" & key
		Dim cachedValue As Object = Page.Cache.Get(cacheKey)
		If Not (cachedValue Is Nothing) Then
			localizationValue = cachedValue.ToString
			found = True
		ElseIf IO.File.Exists(resourceFile) Then
			Dim xmlDocument As New XmlDocument()
			xmlDocument.Load(resourceFile)
			For Each xmlNode As XmlNode In xmlDocument.SelectNodes("//root/data")
				Dim xmlElement As XmlElement = xmlNode
				Dim nodeValue As XmlNode = xmlElement.SelectSingleNode("value")
				If Not (nodeValue Is Nothing) Then
					Me.Page.Cache.Add(LocalResourceFile & "." & language & ":" & xmlElement.GetAttribute("name"), nodeValue.InnerText, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.Normal, Nothing)
					If xmlElement.GetAttribute("name") = key Then
						localizationValue = nodeValue.InnerText
						found = True
					End If
				End If
				xmlElement = Nothing
			Next
		End If

		Return localizationValue
	End Function

	Public Sub Localize(ByVal Control As Repeater)
		' Each call adds another handler. The handler only runs for items bound afterwards, so
		' this must be called before DataBind.
		AddHandler Control.ItemDataBound, AddressOf LocalizeRepeater
	End Sub

	Private Sub LocalizeRepeater(ByVal sender As Object, ByVal e As RepeaterItemEventArgs)
		For Each Control As Control In e.Item.Controls
			LocalizeRepeaterControl(CType(sender, Repeater), Control)
		Next
	End Sub

	''' <summary>
	''' Only leaf controls are translated. The key uses the repeater ID, not the item index, so
	''' every item shares one key, e.g. "rptList.lblName.Text". Controls with children are only
	''' recursed into.
	''' </summary>
	Private Sub LocalizeRepeaterControl(ByVal sender As Repeater, ByVal Control As Control)
		If Control.Controls Is Nothing OrElse Control.Controls.Count = 0 Then
			If (TypeOf Control Is LinkButton) Then
				With DirectCast(Control, LinkButton)
					.Text = Me.Localize(sender.ID & "." & .ID & ".Text", .Text)
				End With
			ElseIf (TypeOf Control Is Label) Then
				With DirectCast(Control, Label)
					.Text = Me.Localize(sender.ID & "." & .ID & ".Text", .Text)
				End With
			ElseIf (TypeOf Control Is HyperLink) Then
				With DirectCast(Control, HyperLink)
					.Text = Me.Localize(sender.ID & "." & .ID & ".Text", .Text)
				End With
			ElseIf (TypeOf Control Is Literal) Then
				With DirectCast(Control, Literal)
					.Text = Me.Localize(sender.ID & "." & .ID & ".Text", .Text)
				End With
			End If
		End If

		If Control.Controls IsNot Nothing AndAlso Control.Controls.Count > 0 Then
			For Each SubControl As Control In Control.Controls
				LocalizeRepeaterControl(sender, SubControl)
			Next
		End If
	End Sub

	Private Function ReplaceSpecialCharacters(ByVal Value As String) As String
		' Makes a header usable in a key: "Unit Price" on grid "gvItems" gives
		' "gvItems.Column.UnitPrice".
		Return Value.Replace(" ", "").Replace("/", "")
	End Function

	Public Sub Localize(ByVal Control As GridView)
		For Each Column As DataControlField In Control.Columns
			Column.HeaderText = Me.Localize(Control.ID & ".Column." & ReplaceSpecialCharacters(Column.HeaderText), Column.HeaderText)
		Next
	End Sub

	Public Sub Localize(ByVal Control As Web.UI.HtmlControls.HtmlGenericControl)
		Control.InnerText = Me.Localize(Control.ID & ".Text", Control.InnerText)
		If Not (Control.Attributes("title") Is Nothing) Then
			' The title's default is the already localized inner text, not the old title value.
			Control.Attributes("title") = Me.Localize(Control.ID & ".Title", Control.InnerText)
		End If
	End Sub

	Public Sub Localize(ByVal Control As Label)
		Control.Text = Me.Localize(Control.ID & ".Text", Control.Text)
	End Sub

	Public Sub Localize(ByVal Control As Button)
		Control.Text = Me.Localize(Control.ID & ".Text", Control.Text)
	End Sub

	Public Sub Localize(ByVal Control As LinkButton)
		Control.Text = Me.Localize(Control.ID & ".Text", Control.Text)
	End Sub

	Public Sub Localize(ByVal Control As HyperLink)
		Control.Text = Me.Localize(Control.ID & ".Text", Control.Text)
	End Sub

	Public Sub Localize(ByVal Control As CheckBox)
		Control.Text = Me.Localize(Control.ID & ".Text", Control.Text)
	End Sub

	Public Sub Localize(ByVal Control As Literal)
		Control.Text = Me.Localize(Control.ID & ".Text", Control.Text)
	End Sub

	Public Sub Localize(ByVal Control As Literal, ByVal Key As String)
		' The caller's key is used as given, except that a dotless key still gets ".Text" appended
		' during lookup.
		Control.Text = Me.Localize(Key, Control.Text)
	End Sub

End Class
