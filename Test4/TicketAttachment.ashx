<%@ WebHandler Language="VB" CodeBehind="TicketAttachment.ashx.vb" Class="Test4.TicketAttachment" %>
