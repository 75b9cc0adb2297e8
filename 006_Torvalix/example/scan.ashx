<%@ WebHandler Language="C#" Class="ScanPage" %>
