<%@ WebService Language="VB" CodeBehind="fenleraservice_Token.asmx.vb" Class="Test4.fenleraservice_Token" %>
