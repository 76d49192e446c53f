''' <summary>
''' Data access on the Almas accounting database, the same catalog as TicketConnectionString:
''' cyvirioo_almasaccounting, whose tables (tblCodeNarmafzar, T1, tblAghsatOnline, the ticket
''' tables) its callers use.
''' </summary>
Public Class classAlmas
    Inherits Class1
    Public MyIp As String = "."

    Public Overridable Function Connect() As String
        Return "Data Source=" & MyIp & ";Initial Catalog=cyvirioo_almasaccounting;Integrated Security=True;Connect Timeout=30"
    End Function

    Public Overloads Function GDtTB(ByVal sql As String) As DataTable
        Return GDtTB(sql, Connect())
    End Function

    Public Overloads Sub gAp(ByVal sql As String)
        gAp(sql, Connect())
    End Sub

    Public Overloads Function SingleSelect(ByVal sql As String) As Object
        Return SingleSelect(sql, Connect())
    End Function
End Class
