''' <summary>
''' Checks that CalvoNia.DatatableToJson turns each row into an object whose values are all strings,
''' escapes quotes, backslashes and line feeds, and writes an empty string for a DBNull value or for
''' a table with no rows.
''' </summary>
Public Class DatatableToJsonTests
    <Fact>
    Public Sub RowsBecomeAnArrayOfStringValuedObjects()
        Dim t As New DataTable()
        t.Columns.Add("Id", GetType(Long))
        t.Columns.Add("Name", GetType(String))
        t.Rows.Add(7L, "a""b\c" & vbLf)
        t.Rows.Add(8L, DBNull.Value)
        Dim json = New CalvoNia.DatatableToJson().ConvertDataTableToJSON(t)
        Assert.Equal("[{""Id"":""7"",""Name"":""a\""b\\c\u000a""},{""Id"":""8"",""Name"":""""}]", json)
        ' Clone copies the columns but none of the rows, so this is the empty-table case, which
        ' gives an empty string rather than "[]".
        Assert.Equal("", New CalvoNia.DatatableToJson().ConvertDataTableToJSON(t.Clone()))
    End Sub
End Class
