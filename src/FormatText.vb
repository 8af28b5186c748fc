Namespace Global.POSMySQL.GlobalFunctions
    ' Text formatting for document numbers; StReports only creates it.
    Public Class FormatText
    End Class
End Namespace
