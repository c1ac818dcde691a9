<%@ WebService Language="vb" CodeBehind="Acionar.asmx.vb" Class="WSMonitor.WebServiceMonitor" %>
