<%@ WebService Language="VB" CodeBehind="ServicioWebEllevex.asmx.vb" Class="FenleNia.ServicioWebEllevex" %>
