<%@ WebService Language="VB" CodeBehind="MobileWebService.asmx.vb" Class="WSmobile.MobileWebService" %>
