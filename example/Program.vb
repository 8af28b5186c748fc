Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports StockReports

' Calls each job of StReports once for a month, a year and a product level, and prints what it gets back:
'   dotnet run --project example -- MONTH YEAR SHOPID    (connection string in STOCKREPORTS_DB)
Module Program
    ''' <summary>
    ''' Expects at least three integer arguments; a missing or non-numeric one throws before any
    ''' connection is opened.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim month = CInt(args(0)), year = CInt(args(1)), shopID = CInt(args(2))
        Using cnn As New MySqlConnection(Environment.GetEnvironmentVariable("STOCKREPORTS_DB"))
            cnn.Open()
            Dim reports As New StReports
            Dim db As New CDBUtil
            ' The month is not zero-padded, so 11/2026 gives ReportBranchCostTable_11_2026, the
            ' table the tests read, and March gives ..._3_....
            Dim branchCostTable = "ReportBranchCostTable_" & month & "_" & year

            Print("ReportProductList", reports.ReportProductList("", cnn))

            ' These start as Nothing and are passed to StockCardReport to be filled, so the loop
            ' below relies on groupData being set by that call.
            Dim data As DataTable = Nothing, groupData As DataTable = Nothing, groupDataL As DataTable = Nothing
            reports.StockCardReport("", "", data, groupData, groupDataL, shopID, month, year, "a.MaterialCode", cnn)
            Print("StockCardReport GetData", data)
            Print("StockCardReport groupData", groupData)
            Print("StockCardReport GroupDataL", groupDataL)

            ' Each row of groupData supplies a DocumentTypeGroupID, so one
            ' MaterialTypeGroupDocument result is printed per group.
            For Each group As DataRow In groupData.Rows
                Print("MaterialTypeGroupDocument " & group("DocumentTypeGroupID").ToString,
                      reports.MaterialTypeGroupDocument("", "", shopID, CInt(group("DocumentTypeGroupID")), month, year, 1, "order by b.DocumentDate", cnn))
            Next

            reports.GenBranchCostData(0, shopID, month, year, cnn)
            Print("GenBranchCostData: " & branchCostTable, db.List("select * from " & branchCostTable, cnn))
            ' Both jobs write the same table name, so each is read right after its own call; the
            ' second read shows only the Old job's rows.
            reports.GenBranchCostDataOld(0, shopID, month, year, cnn)
            Print("GenBranchCostDataOld: " & branchCostTable, db.List("select * from " & branchCostTable, cnn))
        End Using
    End Sub

    Sub Print(ByVal title As String, ByVal table As DataTable)
        Console.WriteLine("== " & title & " (" & table.Rows.Count & " rows)")
        Console.WriteLine(String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRow In table.Rows
            ' DBNull fields turn into empty text here, so a missing value shows as an empty
            ' tab-separated cell.
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
    End Sub
End Module
