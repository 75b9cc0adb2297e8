<%@ WebService Language="C#" Class="Torvalix.BusinessObjects.OsaEventManager, Torvalix" %>
