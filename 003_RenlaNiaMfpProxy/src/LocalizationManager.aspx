<%@ Page Language="C#" AutoEventWireup="false" EnableEventValidation="false" Inherits="RenlaNia.MfpProxy.LocalizationManager" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server" id="Head1">
  <title>Localization Manager</title>
  <link href="css/site.css" rel="stylesheet" type="text/css" />
  <script type="text/javascript">
    // Export asks LocalizationExport.ashx for the chosen language.
    function __Page_Export() {
      var lang = document.getElementById('lstLanguage').value;
      var missing = document.getElementById('chkMissingOnly').checked;
      window.location.href = 'LocalizationExport.ashx?language=' + encodeURIComponent(lang) + '&missingonly=' + missing;
    }
    // Adds the typed language code to the list (or selects it if it is there) without a postback.
    function __Page_AddCustomLanguage() {
      var code = document.getElementById('txtCustom').value.replace(/^\s+|\s+$/g, '');
      if (code === '') return;
      var list = document.getElementById('lstLanguage');
      for (var i = 0; i < list.options.length; i++) {
        if (list.options[i].value === code) { list.selectedIndex = i; return; }
      }
      list.options.add(new Option('Custom [' + code + ']', code));
      list.value = code;
    }
  </script>
</head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1><asp:Label ID="lblLocalizationHeading" runat="server" Text="Localization Manager" /></h1>

  <fieldset>
    <legend><asp:Literal ID="ctlExportSettingsHeading" runat="server" Text="Export Translations" /></legend>
    <p>
      <asp:Label ID="lblLanguage" runat="server" Text="Language" />
      <asp:DropDownList ID="lstLanguage" runat="server" />
      <asp:CheckBox ID="chkMissingOnly" runat="server" Text="Only missing translations" />
    </p>
    <p>
      <asp:Label ID="lblCustom" runat="server" Text="Custom language code" />
      <asp:TextBox ID="txtCustom" runat="server" Columns="10" />
      <asp:LinkButton ID="lnkAddLanguage" runat="server" Text="Add Language" />
    </p>
    <p><asp:LinkButton ID="lnkExport" runat="server" Text="Export" /></p>
  </fieldset>

  <fieldset>
    <legend><asp:Literal ID="ctlImportSettingsHeading" runat="server" Text="Import Translations" /></legend>
    <p><asp:Label ID="lblImportMessage" runat="server" CssClass="Error" Visible="false" /></p>
    <asp:Panel ID="pnlImport" runat="server">
      <p>
        <asp:Label ID="lblImport" runat="server" Text="Select a .csv file, or a .zip file of .csv files, to import." />
        <input type="file" id="ctlFile" runat="server" />
        <asp:LinkButton ID="lnkImport" runat="server" Text="Import" />
      </p>
    </asp:Panel>
    <p><asp:Label ID="lblUploadMessage" runat="server" /></p>
  </fieldset>
</form>
</body>
</html>
