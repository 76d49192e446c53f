<%-- Stand-in for the SMS provider: the SendSoap service. --%>
<%@ WebService Language="VB" Class="SmsStandIn.Send" %>
