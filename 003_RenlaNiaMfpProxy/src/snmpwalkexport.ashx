<%@ WebHandler Language="C#" Class="RenlaNia.MfpProxy.SnmpWalkExport" %>
