<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.Upgrade" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<!DOCTYPE html>
<html>
<head>
  <title>Upgrade</title>
  <link href="css/site.css" rel="stylesheet" type="text/css" />
  <script type="text/javascript">
    // Dialogs are panels hidden with display:none; the code-behind passes them as '#<ClientID>'.
    function __Page_Show(selector, show) {
      var el = document.getElementById(selector.replace(/^#/, ''));
      if (el) el.style.display = show ? '' : 'none';
      return el;
    }
    function __Page_OpenDialog(selector) { __Page_Show(selector, true); }
    function __Page_CloseDialog(selector) { __Page_Show(selector, false); }

    // The manual upgrade dialog with its error message shown and no progress bar.
    function __Page_DisplayManualDialogError(selector) {
      __Page_Show('#pnlProgressBar', false);
      __Page_Show(selector, true);
    }

    // An install has started: show the progress in the upload dialog and poll the agent's /status
    // ({"CurrentState":0|1|7,"PercentComplete":n}) until it reports Complete (7), or is back at
    // NotUpgrading (0) after it was seen upgrading or unreachable (the service restarts), then reload
    // with ?progress=1, which shows the upgrade log. After 10 minutes, ?progress=2 (timed out).
    var __Page_Polls = 0, __Page_Started = false;
    function __Page_CheckUpgradeStatus(message) {
      __Page_Show('#pnlManualUpdate', true);
      __Page_Show('#divUploadInput', false);
      __Page_Show('#lnkManualUpgradeCancel', false);
      __Page_Show('#lnkManualUpgradeClose', true);
      __Page_Show('#pnlProgressBar', true);
      var msg = document.getElementById('lblProgressMessage');
      if (msg) msg.innerHTML = message;
      __Page_Poll();
    }
    function __Page_InstallPlugins(message) { __Page_CheckUpgradeStatus(message); }

    function __Page_Finish(progress) {
      window.location.href = window.location.pathname + '?progress=' + progress;
    }
    function __Page_Poll() {
      var x = new XMLHttpRequest();
      x.open('GET', '/status?r=' + new Date().getTime(), true);
      x.onreadystatechange = function () {
        if (x.readyState !== 4) return;
        var s = null;
        if (x.status === 200) { try { s = JSON.parse(x.responseText); } catch (e) { s = null; } }
        if (s === null) {
          __Page_Started = true;
        } else {
          var bar = document.getElementById('lblProgress');
          if (bar) { bar.style.width = s.PercentComplete + '%'; bar.innerHTML = s.PercentComplete + '%'; }
          if (s.CurrentState === 7 || (__Page_Started && s.CurrentState === 0)) { __Page_Finish(1); return; }
          if (s.CurrentState !== 0) __Page_Started = true;
        }
        if (++__Page_Polls >= 300) { __Page_Finish(2); return; }
        setTimeout(__Page_Poll, 2000);
      };
      x.send();
    }
  </script>
</head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1><asp:Label ID="lblUpgradeHeader" runat="server" Text="Upgrade" /></h1>

  <asp:Panel ID="pnlWarningMessage" runat="server" CssClass="Warning">
    <asp:Label ID="lblUpgradeMessage" runat="server" />
    <asp:HyperLink ID="lnkReleaseNotes2" runat="server" Target="_blank" Visible="false" />
    <asp:Label ID="lblUpgradeMessage2" runat="server" />
  </asp:Panel>

  <fieldset>
    <legend id="ctlInstalledComponentsLegend" runat="server">Installed Components</legend>
    <table class="List">
      <tr id="ctlHeaderRow" runat="server">
        <td class="Header"><asp:Literal ID="ctlNameHeading" runat="server" Text="Name" /></td>
        <td class="Header"><asp:Literal ID="ctlInstalledVersionHeading" runat="server" Text="Installed Version" /></td>
        <td class="Header"><asp:Literal ID="ctlNewVersionHeading" runat="server" Text="New Version" /></td>
        <td class="Header"><asp:Literal ID="ctlVersionStateHeading" runat="server" Text="Status" /></td>
      </tr>
      <asp:Repeater ID="repPackages" runat="server">
        <ItemTemplate>
          <tr>
            <td><asp:Label ID="lblName" runat="server" /></td>
            <td><asp:Label ID="lblCurrentVersion" runat="server" /></td>
            <td><asp:Label ID="lblLatestVersion" runat="server" /></td>
            <td>
              <asp:Image ID="imgIsCurrent" runat="server" ImageUrl="~/css/ok.png" CssClass="StatusIcon" AlternateText="Up to date" ToolTip="Up to date" />
              <asp:Image ID="imgWarning" runat="server" ImageUrl="~/css/warning.png" CssClass="StatusIcon" AlternateText="Warning" ToolTip="Warning" />
              <asp:LinkButton ID="lnkUpdate" runat="server" Text="Run Update" OnClick="lnkUpdate_Click" />
              <asp:HyperLink ID="lnkReleaseNotes" runat="server" Text="Release Notes" Target="_blank" />
              <asp:Label ID="lblMessage" runat="server" CssClass="Error" Visible="false" />
            </td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <p>
      <asp:Button ID="cmdOpenBrowseNewPluginsDialog" runat="server" Text="Browse New Plug-ins" />
      <asp:Button ID="cmdOpenManualUpgradeDialog" runat="server" Text="Manual Upgrade" OnClientClick="__Page_OpenDialog('#pnlManualUpdate'); return false;" />
      <asp:Button ID="cmdRestart" runat="server" Text="Restart" Visible="false" />
    </p>
  </fieldset>

  <fieldset>
    <legend>Updates</legend>
    <table>
      <tr>
        <td><asp:Label ID="lblUpdatesInfoCaption" runat="server" Text="Updates are installed:" /></td>
        <td>
          <asp:Label ID="lblUpdatesInfo" runat="server" />
          <asp:LinkButton ID="lnkChangeSettings" runat="server" Text="Change Settings" OnClientClick="__Page_OpenDialog('#pnlChangeSettings'); return false;" />
        </td>
      </tr>
      <tr>
        <td><asp:Label ID="lblMostRecentCheckCaption" runat="server" Text="Most recent check:" /></td>
        <td><asp:Label ID="lblMostRecentCheck" runat="server" /></td>
      </tr>
      <tr>
        <td><asp:Label ID="lblInstalledUpdatesCaption" runat="server" Text="Last update installed:" /></td>
        <td><asp:Label ID="lblInstalledUpdates" runat="server" /></td>
      </tr>
      <tr>
        <td><asp:Label ID="lblNextScheduledDateCaption" runat="server" Text="Next scheduled check:" /></td>
        <td><asp:Label ID="lblNextScheduledDate" runat="server" /></td>
      </tr>
    </table>
  </fieldset>

  <asp:Panel ID="pnlPluginsPanel" runat="server" CssClass="Dialog" style="display:none">
    <h2><asp:Literal ID="ctlInstallHeading" runat="server" Text="Install New Plug-ins" /></h2>
    <p><asp:Label ID="lblNoNewPlugins" runat="server" Text="No new plug-ins are available." Visible="false" /></p>
    <table class="List">
      <tr id="ctlPluginsHeaderRow" runat="server">
        <td class="Header"><asp:Literal ID="ctlInstallPluginNameHeading" runat="server" Text="Name" /></td>
        <td class="Header"><asp:Literal ID="ctlInstallPluginVersionHeading" runat="server" Text="Version" /></td>
        <td class="Header"></td>
      </tr>
      <asp:Repeater ID="repInstallPlugins" runat="server">
        <ItemTemplate>
          <tr>
            <td><asp:Label ID="lblName" runat="server" /></td>
            <td><asp:Label ID="lblVersion" runat="server" /></td>
            <td><asp:LinkButton ID="lnkInstallPlugin" runat="server" Text="Install Plugin" OnClick="lnkInstallPlugin_Click" /></td>
          </tr>
        </ItemTemplate>
      </asp:Repeater>
    </table>
    <p>
      <asp:LinkButton ID="lnkInstallPlugins1" runat="server" Text="Install Plug-ins" Visible="false" />
      <asp:LinkButton ID="lnkCancelInstall" runat="server" Text="Cancel" OnClientClick="__Page_CloseDialog('#pnlPluginsPanel'); return false;" />
    </p>
  </asp:Panel>

  <asp:Panel ID="pnlManualUpdate" runat="server" CssClass="Dialog" style="display:none">
    <h2><asp:Literal ID="ctlUploadDialogHeading" runat="server" Text="Manual Upgrade" /></h2>
    <div id="divUploadInput">
      <p>
        <input type="file" id="ctlFile" runat="server" />
        <asp:LinkButton ID="lnkManualUpgrade" runat="server" Text="Upload and Install" />
      </p>
    </div>
    <p><asp:Label ID="lblErrorMessage" runat="server" CssClass="Error" /></p>
    <p><asp:Label ID="lblProgressMessage" runat="server" /></p>
    <div id="pnlProgressBar" runat="server" class="ProgressBar" style="display:none"><asp:Label ID="lblProgress" runat="server" CssClass="ProgressFill" /></div>
    <p><asp:HyperLink ID="lnkUpgradeLog" runat="server" Text="View upgrade log" Target="_blank" Visible="false" /></p>
    <p>
      <asp:LinkButton ID="lnkManualUpgradeCancel" runat="server" Text="Cancel" OnClientClick="__Page_CloseDialog('#pnlManualUpdate'); return false;" />
      <asp:LinkButton ID="lnkManualUpgradeClose" runat="server" Text="Close" style="display:none" OnClientClick="__Page_CloseDialog('#pnlManualUpdate'); return false;" />
    </p>
  </asp:Panel>

  <asp:Panel ID="pnlChangeSettings" runat="server" CssClass="Dialog" style="display:none">
    <h2><asp:Literal ID="ctlChangeSettingsHeading" runat="server" Text="Automatic Updates" /></h2>
    <p><asp:Literal ID="ctlChangeSettingsMessage" runat="server" Text="When automatic updates are enabled, the agent checks for and installs updates on its own." /></p>
    <p>
      <asp:CheckBox ID="chkAutomaticUpdateEnabled" runat="server" />
      <asp:Label ID="lblAutomaticUpdateEnabled" runat="server" Text="Install updates automatically" />
    </p>
    <p>
      <asp:LinkButton ID="lnkApplySettings" runat="server" Text="Apply" />
      <asp:LinkButton ID="lnkChangeSettingsCancel" runat="server" Text="Cancel" OnClientClick="__Page_CloseDialog('#pnlChangeSettings'); return false;" />
    </p>
  </asp:Panel>

  <div class="Log"><asp:Label ID="lblLog" runat="server" /></div>
</form>
</body>
</html>
