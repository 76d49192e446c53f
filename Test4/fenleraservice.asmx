<%@ WebService Language="VB" CodeBehind="fenleraservice.asmx.vb" Class="Test4.fenleraservice" %>
