<%@ WebHandler Language="C#" Class="RenlaNia.MfpProxy.DashboardControls.RenderSimpleGraph" %>
