Imports CostingClass.pRoMiSeCosting
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports StockReports
Imports Xunit

' The jobs create and drop shared work tables in one database: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test starts from the rows of Seed on the MariaDB that db/mariadb.sh starts (STOCKREPORTS_DB).
' Material 1 (group G1, grouping 1/11) and 2 (G2, 1/12) move in November 2026 at product level 1:
' this month's standard cost of material 1 is (100+500)/(50+150) = 3 a unit, October's 200/100 = 2.
Public Class StReportsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for every test, so each test gets its own connection, cleanup and
    ''' seed.
    ''' </summary>
    Private ReadOnly cnn As New MySqlConnection(Environment.GetEnvironmentVariable("STOCKREPORTS_DB"))
    Private ReadOnly db As New CDBUtil
    Private ReadOnly reports As New StReports

    Public Sub New()
        cnn.Open()
        ' Empties every table in the current schema before seeding, so rows left by an earlier
        ' test cannot leak into the next.
        For Each r As DataRow In db.List("select table_name from information_schema.tables where table_schema=database()", cnn).Rows
            db.sqlExecute("delete from " & r(0).ToString, cnn)
        Next
        Seed()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cnn.Close()
    End Sub

    Private Sub Row(ByVal table As String, ByVal ParamArray values() As Object)
        ' Parameters are named @p0, @p1 and so on by position; with no column list, values must
        ' match the table's columns in order and count.
        Dim params = values.Select(Function(v, i) New MySqlParameter("@p" & i, v)).ToArray()
        db.sqlExecute("insert into " & table & " values (" & String.Join(",", params.Select(Function(p) p.ParameterName)) & ")", cnn, params)
    End Sub

    ' A document of product level (and shop) level, with lines of (material, small units, net price).
    Private Sub Doc(ByVal id As Integer, ByVal type As Integer, ByVal level As Integer, ByVal status As Integer, ByVal day As Date, ByVal fromInv As Integer, ByVal ParamArray lines() As Decimal)
        Row("Document", id, level, type, level, status, day, day.Month, day.Year, id, 1, 1, level, fromInv, 1, 1)
        ' Lines are read three at a time; a count that is not a multiple of three throws on the
        ' last group.
        For i = 0 To lines.Length - 1 Step 3
            ' Every line is put in unit 1; the test at 232 adds a line in unit 2 directly.
            Row("DocDetail", id, level, lines(i), 1, lines(i + 1), lines(i + 2))
        Next
    End Sub

    Private Sub Seed()
        Row("ProductLevel", 1, "Shop A", 0) : Row("ProductLevel", 2, "Shop B", 0)
        Row("UnitSmall", 1, "g")
        Row("MaterialGroup", 1, "G1") : Row("MaterialGroup", 2, "G2")
        Row("MaterialDept", 1, "D1", 1) : Row("MaterialDept", 2, "D2", 2)
        Row("Materials", 1, "M01", "Flour", 1, 1, 0) : Row("Materials", 2, "M02", "Sugar", 2, 1, 0) : Row("Materials", 3, "M03", "Salt", 2, 1, 0)
        Row("Report_Material_Grouping", 1, 11, "Dry", "D1") : Row("Report_Material_Grouping", 1, 12, "Sweet", "D2")
        ' Types are seeded for both shops because the cost query joins DocumentType on the
        ' document's ShopID as well.
        For shop = 1 To 2 ' DocumentTypeID, ShopID, LangID, name, MovementInStock, CalculateStandardProfitLoss
            Row("DocumentType", 10, shop, 1, "Beginning", 1, 1) : Row("DocumentType", 1, shop, 1, "Receive", 1, 1)
            Row("DocumentType", 2, shop, 1, "Use", -1, 0) : Row("DocumentType", 5, shop, 1, "Transfer in", 1, 0)
        Next
        ' DocumentTypeGroupID, GroupHeader, GroupName, GroupProperty, ActualCost, Ordering
        Row("DocumentTypeGroup", 1, "Rec", "Receive", 1, 1, 10) : Row("DocumentTypeGroup", 2, "Trf", "Transfer", 1, 0, 20)
        Row("DocumentTypeGroup", 3, "Use", "Usage", -1, 0, -10)
        Row("DocumentTypeGroupValue", 1, 1) : Row("DocumentTypeGroupValue", 2, 5) : Row("DocumentTypeGroupValue", 3, 2)
        Row("Staffs", 1, "Ann", "Lee") : Row("Vendors", 1, 1, 1, "Mill")
        ' October receipt of 100 units at 200 gives material 1's October cost of 2; it falls
        ' outside November's range.
        Doc(100, 1, 1, 2, #10/5/2026#, 0, 1, 100, 200)
        ' The beginning document also carries material 2: 10 units at 50, a price of 5 a unit.
        Doc(1, 10, 1, 2, #11/1/2026#, 0, 1, 50, 100, 2, 10, 50)
        Doc(2, 1, 1, 2, #11/10/2026#, 0, 1, 150, 500)
        ' Type 2 has MovementInStock -1, so these 80 units count as -80 and are left out of the
        ' standard cost (CalculateStandardProfitLoss 0).
        Doc(3, 2, 1, 2, #11/20/2026#, 0, 1, 80, 0)
        Doc(4, 5, 1, 2, #11/21/2026#, 1, 1, 20, 0)
        Doc(5, 5, 1, 2, #11/22/2026#, 2, 1, 10, 0)
        Doc(6, 1, 1, 1, #11/23/2026#, 0, 1, 1000, 9999) ' not approved
        ' Material 2's 10 units at 70 count only when every level is asked for: its TotalPrice
        ' becomes 50+70=120 over 20 units, 6 a unit.
        Doc(7, 1, 2, 2, #11/12/2026#, 0, 2, 10, 70) ' product level 2
        Doc(8, 1, 1, 2, #12/1/2026#, 0, 1, 1000, 9999) ' next month
    End Sub

    <Fact>
    Public Sub ReportProductListOrdersAndFiltersLists()
        Row("Report_Product_List", 1, "A", 3) : Row("Report_Product_List", 2, "B", 1) : Row("Report_Product_List", 3, "C", 2)
        ' Expects lists ordered by the third value (3,1,2 gives ListIDs 2,3,1), and a comma list
        ' to keep only those IDs.
        Assert.Equal({2, 3, 1}, reports.ReportProductList("", cnn).AsEnumerable().Select(Function(r) CInt(r("ListID"))))
        Assert.Equal({3, 1}, reports.ReportProductList("1,3", cnn).AsEnumerable().Select(Function(r) CInt(r("ListID"))))
    End Sub

    <Fact>
    Public Sub StockCardReportCarriesBeginningGroupsAndStandardCost()
        Dim data As DataTable = Nothing, groups As DataTable = Nothing, groupsL As DataTable = Nothing
        Assert.StartsWith("<br>'2026-", reports.StockCardReport("", "", data, groups, groupsL, 1, 11, 2026, "a.MaterialCode", cnn)) ' its timings
        Assert.Equal({1, 2}, groups.AsEnumerable().Select(Function(r) CInt(r("DocumentTypeGroupID"))))
        Assert.Equal(3, CInt(groupsL.Rows(0)("DocumentTypeGroupID")))
        Assert.Equal({"M01", "M02", "M03"}, data.AsEnumerable().Select(Function(r) r("MaterialCode").ToString))
        Dim m1 = data.Rows(0)
        ' Material 1 expects beginning 50/100, receipt 150/500, transfers 20+10=30, and usage -80
        ' units with an absolute total of 80.
        Assert.Equal({50D, 100D, 150D, 500D, 30D, -80D, 80D}, {m1("NetSmallAmount0"), m1("ProductNetPrice0"), m1("NetSmallAmount1"), m1("ProductNetPrice1"), m1("NetSmallAmount2"), m1("NetSmallAmount3"), m1("TotalAmount3")}.Select(Function(v) CDec(v)))
        Assert.Equal({600D, 200D, 2D, 500D}, {m1("TotalPrice"), m1("TotalAmount"), m1("BeginningPricePerUnit"), m1("RecTotalPrice")}.Select(Function(v) CDec(v)))
        Assert.Equal(10D, CDec(data.Rows(1)("NetSmallAmount0")))
        ' Material 2 has no receipt at level 1, so its group 1 column is NULL rather than zero.
        Assert.True(IsDBNull(data.Rows(1)("NetSmallAmount1")))

        db.sqlExecute("update MaterialGroup set MaterialGroupCode='Kid''s' where MaterialGroupID=2", cnn) ' a code is a value, not SQL
        ' A quote inside the filter must be matched as data; only the group 2 materials M02 and
        ' M03 are expected.
        reports.StockCardReport("'Kid's'", "", data, groups, groupsL, 1, 11, 2026, "a.MaterialCode", cnn)
        Assert.Equal({"M02", "M03"}, data.AsEnumerable().Select(Function(r) r("MaterialCode").ToString))
    End Sub

    <Fact>
    Public Sub MaterialTypeGroupDocumentPricesAGroupsDocuments()
        Row("DocDetail", 2, 1, 1, 2, 50, 100) ' material 1 also received in unit 2, at 2 a unit: its own standard cost row
        Dim received = reports.MaterialTypeGroupDocument("", "", 1, 1, 11, 2026, 1, "order by b.DocumentID", cnn)
        ' Only document 2 is expected, since document 6 is not approved and document 7 belongs to
        ' level 2.
        Assert.Equal(2, CInt(received.Rows.Cast(Of DataRow).Single()("DocumentID")))
        ' 500 from the seeded line plus the added 50 units at 2 gives 600.
        Assert.Equal(600D, CDec(received.Rows(0)("TotalDocPrice"))) ' ActualCost=1: the net prices
        Assert.Equal("Ann Lee", received.Rows(0)("ApproveStaff").ToString)
        Assert.Equal("Mill", received.Rows(0)("VendorName").ToString)
        Dim used = reports.MaterialTypeGroupDocument("", "", 1, 3, 11, 2026, 1, "order by b.DocumentID", cnn)
        ' Usage is priced at November's standard cost, (100+500)/(50+150)=3, so -80 units give
        ' -240.
        Assert.Equal(-240D, CDec(used.Rows.Cast(Of DataRow).Single()("TotalDocPrice"))) ' ActualCost=0: 80 units at 3
        Dim beginning = reports.MaterialTypeGroupDocument("", "", 1, 0, 11, 2026, 1, "order by b.DocumentID", cnn)
        Assert.Equal(1, CInt(beginning.Rows.Cast(Of DataRow).Single()("DocumentID")))
        ' Beginning prices are summed over both materials: 100 plus 50.
        Assert.Equal(150D, CDec(beginning.Rows(0)("TotalDocPrice")))
    End Sub

    <Fact>
    Public Sub MaterialStdCostSumsTheMonthsApprovedDocumentsOfOneOrEveryLevel()
        Dim cost As New CostClass
        Dim columns = {"TotalPrice", "TotalAmount", "RecTotalPrice", "RecTotalAmount", "BeginningPricePerUnit"}
        cost.MaterialStdCost("StdCostTest", 11, 2026, 1, cnn)
        Dim rows = db.List("select * from StdCostTest order by MaterialID", cnn).Rows
        Assert.Equal({600D, 200D, 500D, 150D, 2D}, columns.Select(Function(c) CDec(rows(0)(c))))
        Assert.Equal({50D, 10D, 0D, 0D, 5D}, columns.Select(Function(c) CDec(rows(1)(c))))
        ' Material 3 never moves, so COALESCE leaves every column at zero.
        Assert.Equal({0D, 0D, 0D, 0D, 0D}, columns.Select(Function(c) CDec(rows(2)(c))))
        cost.MaterialStdCost("StdCostTest", 11, 2026, 0, cnn)
        rows = db.List("select * from StdCostTest order by MaterialID", cnn).Rows
        Assert.Equal({120D, 20D, 70D, 10D, 5D}, columns.Select(Function(c) CDec(rows(1)(c))))
        ' The table is temporary but lives as long as the connection, so it is dropped here.
        db.sqlExecute("drop table StdCostTest", cnn)
    End Sub

    ' ShopID/DocumentTypeGroupID/SubGroupingID -> TotalPrice of ReportBranchCostTable_11_2026, and the HistoryGenData rows.
    Private Function BranchCost() As Dictionary(Of String, Decimal)
        ' Exactly one HistoryGenData row is expected, naming the job, month and year.
        Assert.Equal("BranchCostData 11 2026", String.Join("|", db.List("select * from HistoryGenData", cnn).AsEnumerable().Select(Function(r) $"{r("GenDataName")} {r("GenMonth")} {r("GenYear")}")))
        Return db.List("select * from ReportBranchCostTable_11_2026", cnn).AsEnumerable().ToDictionary(Function(r) $"{r("ShopID")}/{r("DocumentTypeGroupID")}/{r("SubGroupingID")}", Function(r) CDec(r("TotalPrice")))
    End Function

    <Fact>
    Public Sub GenBranchCostDataValuesEveryLevelsGroupsAtStandardCost()
        reports.GenBranchCostData(0, 0, 11, 2026, cnn)
        Dim cost = BranchCost()
        ' Beginning at October's cost; receipt, usage, transfers (FromInvID 1: group 2, else 8888) and closing stock at November's.
        Assert.Equal({100D, 450D, -240D, 60D, 30D, 450D, 60D, 60D}, {"1/9999/11", "1/1/11", "1/3/11", "1/2/11", "1/8888/11", "1/7777/11", "1/7777/12", "2/1/12"}.Select(Function(k) cost(k)))
        Assert.Equal("คงเหลือวัตถุดิบ", db.List("select GroupName from ReportBranchCostTable_11_2026 where DocumentTypeGroupID=7777", cnn).Rows(0)(0).ToString)
    End Sub

    <Fact>
    Public Sub GenBranchCostDataOldValuesActualCostGroupsAtNetPrice()
        reports.GenBranchCostDataOld(0, 1, 11, 2026, cnn)
        Dim cost = BranchCost()
        ' Actual-cost groups take net prices directly: receipt 500 and beginning 100 and 50.
        ' Transfers, 30 units at 3, give 90, and usage still gives -240.
        Assert.Equal({500D, 100D, 50D, 90D, -240D}, {"1/1/11", "1/9999/11", "1/9999/12", "1/2/11", "1/3/11"}.Select(Function(k) cost(k)))
        ' Asked for level 1 only, level 2's receipt gets no row.
        Assert.False(cost.ContainsKey("2/1/12"))
    End Sub
End Class
