Imports System.Data.SqlClient

''' <summary>
''' Data access on a connection string that the caller passes with each call.
''' </summary>
Public Class Class1
    Private Shared ReadOnly Rnd As New Random()

    Public Function GDtTB(ByVal sql As String, ByVal connStr As String) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, connStr)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Sub gAp(ByVal sql As String, ByVal connStr As String)
        Using cn As New SqlConnection(connStr), cmd As New SqlCommand(sql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The first column of the first row: Nothing when there is no row, DBNull for NULL.
    ''' </summary>
    Public Function SingleSelect(ByVal sql As String, ByVal connStr As String) As Object
        Using cn As New SqlConnection(connStr), cmd As New SqlCommand(sql, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A number from min up to but not including max.
    ''' </summary>
    Public Function GetRandom(ByVal min As Integer, ByVal max As Integer) As Integer
        SyncLock Rnd
            Return Rnd.Next(min, max)
        End SyncLock
    End Function
End Class
