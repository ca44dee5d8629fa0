<%@ WebService Language="VB" CodeBehind="service.asmx.vb" Class="Service" %>
