<%@ WebHandler Language="C#" Class="RenlaNia.MfpProxy.SSDPDesc" %>
