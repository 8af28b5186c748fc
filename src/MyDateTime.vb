Namespace Global.POSMySQL.GlobalFunctions
    ' Dates as quoted SQL literals, ready to splice into the reports' SQL.
    Public Class MyDateTime
        Function FormatDate(ByVal Day As Integer, ByVal Month As Integer, ByVal Year As Integer) As String
            FormatDate = "'" & New DateTime(Year, Month, Day).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        Function CurrentDateTime() As String
            CurrentDateTime = "'" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function
    End Class
End Namespace
