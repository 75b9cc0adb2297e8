<%@ WebHandler Language="C#" Class="RenlaNia.MfpProxy.LocalizationExport" %>
