''' <summary>
''' Dates in the Persian solar (Shamsi, Jalali) calendar.
''' </summary>
Public Class clShamsi
    ''' <summary>
    ''' Today as yyyymmdd, for example 14050924.
    ''' </summary>
    Public Function CurrentFullJalaliDate() As Long
        Dim y, m, d As Integer
        JalaliDate(Today.Year, Today.Month, Today.Day, y, m, d)
        Return y * 10000L + m * 100 + d
    End Function

    Public Sub JalaliDate(ByVal gYear As Integer, ByVal gMonth As Integer, ByVal gDay As Integer, ByRef jYear As Integer, ByRef jMonth As Integer, ByRef jDay As Integer)
        Dim pc As New System.Globalization.PersianCalendar()
        Dim value As New Date(gYear, gMonth, gDay)
        jYear = pc.GetYear(value)
        jMonth = pc.GetMonth(value)
        jDay = pc.GetDayOfMonth(value)
    End Sub
End Class
