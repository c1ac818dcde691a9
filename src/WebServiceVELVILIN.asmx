<%@ WebService Language="vb" CodeBehind="WebServiceVELVILIN.asmx.vb" Class="WSMonitor.WebServiceVELVILIN" %>
