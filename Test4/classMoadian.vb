''' <summary>
''' Data access on the tax (Moadian) database: its callers name the schema draravio_moadian, so
''' the catalog of that name.
''' </summary>
Public Class classMoadian
    Inherits classAlmas

    Public Overrides Function Connect() As String
        Return "Data Source=" & MyIp & ";Initial Catalog=draravio_moadian;Integrated Security=True;Connect Timeout=30"
    End Function
End Class
