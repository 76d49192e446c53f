<%-- Stand-in for the SMS provider: the pattern-SMS service. --%>
<%@ WebService Language="VB" Class="SmsStandIn.smsserver" %>
