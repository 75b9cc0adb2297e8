<%@ WebHandler Language="C#" Class="RenlaNia.MfpProxy.DashboardControls.DashboardExport" %>
<%-- In this folder because the panels link it as ~/dashboardcontrols/dashboard.Export.ashx. --%>
