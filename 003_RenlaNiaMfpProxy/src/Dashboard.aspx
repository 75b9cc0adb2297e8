<%@ Page Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.Dashboard" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="~/Controls/Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="OverviewPanel" Src="~/DashboardControls/OverviewPanel.ascx" %>
<%@ Register TagPrefix="uc" TagName="AlertsPanel" Src="~/DashboardControls/AlertsPanel.ascx" %>
<%@ Register TagPrefix="uc" TagName="MetersPanel" Src="~/DashboardControls/MetersPanel.ascx" %>
<%@ Register TagPrefix="uc" TagName="TonerPanel" Src="~/DashboardControls/TonerPanel.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
  <title>Dashboard</title>
  <script type="text/javascript" src="Scripts/jquery.min.js"></script>
  <script type="text/javascript" src="Scripts/modalDialog.js"></script>
</head>
<body>
<form id="form1" runat="server">
  <asp:ScriptManager ID="ctlScriptManager" runat="server" />
  <uc:Banner ID="ctlBanner" runat="server" />
  <h1>Dashboard</h1>
  <h2>Overview</h2>
  <uc:OverviewPanel ID="ctlOverviewPanel" runat="server" />
  <div id="ctlAlertsSection">
    <h2>Alerts</h2>
    <uc:AlertsPanel ID="ctlAlertsPanel" runat="server" />
  </div>
  <h2>Meters</h2>
  <uc:MetersPanel ID="ctlMetersPanel" runat="server" />
  <h2>Toner</h2>
  <uc:TonerPanel ID="ctlTonerPanel" runat="server" />
</form>
</body>
</html>
