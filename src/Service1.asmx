<%@ WebService Language="vb" CodeBehind="Service1.asmx.vb" Class="WSMonitor.Service1" %>
