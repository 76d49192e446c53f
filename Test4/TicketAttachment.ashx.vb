''' <summary>
''' The link that GetMyTicketMessages gives a message's audio or video attachment: serves the file
''' with the same checks as DownloadMyTicketAttachment (the session, its customer, the ticket).
''' </summary>
Public Class TicketAttachment
    Implements System.Web.IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim q = context.Request.QueryString
        Dim ticketId, messageId As Long
        Long.TryParse(q("ticketId"), ticketId)
        Long.TryParse(q("messageId"), messageId)
        Dim result = New fenleraservice().DownloadMyTicketAttachment(q("token"), ticketId, messageId)
        If Not result.Success Then
            context.Response.StatusCode = 404
            context.Response.Write(result.Message)
            Return
        End If
        context.Response.ContentType = result.ContentType
        context.Response.BinaryWrite(Convert.FromBase64String(result.ContentBase64))
    End Sub
End Class
