Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.BackOfficeClass.Configuration
    Public Class CCategory
        ' The rows of ProductLevel for one level, or for every level when ProductLevelID is -999.
        Function GetProductLevel(ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim objDB As New CDBUtil
            GetProductLevel = objDB.List("select * from ProductLevel where @ProductLevelID=-999 or ProductLevelID=@ProductLevelID order by ProductLevelID", objCnn,
                                         New MySqlParameter("@ProductLevelID", ProductLevelID))
        End Function
    End Class
End Namespace
