' Declares the data shapes for a customer ticket service: results for one-time code requests and
' checks, sessions, quotas, ticket creation, messages and attachment uploads and downloads, plus
' list items and customer summaries. Every class holds only auto-implemented properties and has no
' methods. Many results pair Success with Message, but no class inherits from another, so each
' repeats those fields.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services.Description
Imports System.Collections.Generic
Imports CalvoNia
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Data.OleDb
Imports System.Web.Services.Protocols.SoapHeader
Imports System.Web.Services.Protocols.SoapException
Imports System.Data.Common


''' <summary>
''' RetryAfterSeconds and ExpiresInSeconds are plain Integers, and nothing here checks them against
''' each other or against zero.
''' </summary>
Public Class TicketOtpRequestResult
	Public Property Success As Boolean
	Public Property Message As String
	Public Property RetryAfterSeconds As Integer
	Public Property ExpiresInSeconds As Integer
End Class

Public Class TicketCustomerSummary
	Public Property CodeMoshtari As String
	Public Property Name As String
	Public Property Semat As String
	Public Property Level As String
End Class

Public Class TicketOtpVerifyResult
	Public Property Success As Boolean
	Public Property Message As String
	Public Property SessionToken As String
	Public Property RequiresCustomerSelection As Boolean
	Public Property ActiveCodeMoshtari As String
	''' <summary>
	''' This list has no initializer, so it stays Nothing until it is assigned.
	''' </summary>
	Public Property Customers As List(Of TicketCustomerSummary)
End Class

Public Class TicketSessionInfo
	Public Property Success As Boolean
	Public Property Message As String
	Public Property Mobile As String
	Public Property ActiveCodeMoshtari As String
	Public Property RequiresCustomerSelection As Boolean
	''' <summary>
	''' This also starts as Nothing, as in the verify result.
	''' </summary>
	Public Property Customers As List(Of TicketCustomerSummary)
End Class

Public Class TicketListItem
	Public Property Id As Long
	Public Property Subject As String
	Public Property Status As String
	Public Property StatusFa As String
	Public Property Kind As String
	''' <summary>
	''' Date and time are strings, so these classes do no parsing or formatting.
	''' </summary>
	Public Property DateValue As String
	Public Property TimeValue As String
End Class

Public Class TicketQuotaResult
	Public Property Success As Boolean
	Public Property Message As String
	Public Property SupportLevel As String
	Public Property MonthlyLimit As Integer
	Public Property UsedCount As Integer
	Public Property RemainingCount As Integer
	''' <summary>
	''' RemainingCount and CanCreate are stored separately from MonthlyLimit and UsedCount, so
	''' whoever fills them must keep them consistent.
	''' </summary>
	Public Property CanCreate As Boolean
End Class

Public Class TicketCreateResult
	Public Property Success As Boolean
	Public Property Message As String
	Public Property TicketId As Long
End Class

Public Class TicketMessageItem
	Public Property Id As Long
	Public Property Body As String
	Public Property SenderType As String
	Public Property Status As String
	Public Property StatusFa As String
	Public Property DateValue As String
	Public Property TimeValue As String
	Public Property HasAttachment As Boolean
	Public Property AttachmentName As String
	''' <summary>
	''' HasAttachment is a separate flag, so it can disagree with the name and URL fields.
	''' </summary>
	Public Property AttachmentUrl As String
End Class

Public Class TicketAttachmentUploadResult
	Public Property Success As Boolean
	Public Property Message As String
	Public Property AttachmentToken As String
	Public Property FileName As String
End Class

Public Class TicketAttachmentDownloadResult
	Public Property Success As Boolean
	Public Property Message As String
	Public Property FileName As String
	Public Property ContentType As String
	''' <summary>
	''' The class only holds the content string and does not encode or decode it.
	''' </summary>
	Public Property ContentBase64 As String
End Class

Public Class TicketApiResult
	Public Property Success As Boolean
	Public Property Message As String
End Class

''' <summary>
''' The customer's ticket session found from its token: the session row's id, the mobile it was
''' opened for and the customer code chosen in it (Nothing until one is chosen).
''' </summary>
Friend Class TicketSessionContext
	''' <summary>
	''' Friend limits this class to its own assembly, unlike the public result classes.
	''' </summary>
	Public Property SessionId As Long
	Public Property Mobile As String
	Public Property ActiveCodeMoshtari As String
End Class
