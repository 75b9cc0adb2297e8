<%@ Control Language="C#" AutoEventWireup="false" Inherits="RenlaNia.MfpProxy.DashboardControls.MachineStatusPanel" %>
