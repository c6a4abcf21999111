<%@ WebService Language="VB" CodeBehind="ServicioWebConffya.asmx.vb" Class="FenleNia.ServicioWebConffya" %>
