<%@ WebService Language="C#" Class="RenlaNia.MfpProxy.OsaEventManager" %>
