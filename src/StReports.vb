Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports CostingClass.pRoMiSeCosting
Imports BackOfficeClass.Configuration
Public Class StReports
    ''' <summary>
    ''' Helpers shared by the report methods. objDB runs statements and returns query results as
    ''' DataTables. DateTimeUtil builds the date values and timestamps that are placed into the SQL
    ''' text. CostInfo fills the per-material cost tables. getInfo reads ProductLevel rows.
    ''' </summary>
    Dim objDB As New CDBUtil
    Dim DateTimeUtil As New MyDateTime
    Dim FormatDocNumber As New FormatText
    Dim CostInfo As New CostClass
    Dim getInfo As New CCategory

    ' A caller's list such as 1,3 or 'G1','G2' as parameters @Name0,@Name1,... added to params.
    Private Function ListParams(ByVal Name As String, ByVal Values As String, ByVal params As List(Of MySqlParameter)) As String
        ' Splits on commas, then trims spaces and single quotes from each item, and names the
        ' items by position. For example, Name "GroupCode" and Values "'G1', 'G2'" add
        ' @GroupCode0='G1' and @GroupCode1='G2' and return "@GroupCode0,@GroupCode1". An empty
        ' item such as the middle of "1,,3" becomes an empty-string parameter, so callers first
        ' check that the whole value is not blank.
        Dim items() As MySqlParameter = Values.Split(","c).Select(Function(v, i) New MySqlParameter("@" & Name & i, Trim(v).Trim("'"c))).ToArray()
        ' The parameters are appended to the caller's list so that several filters can share one
        ' query. Each call therefore needs a distinct Name, or two parameters would get the same
        ' name.
        params.AddRange(items)
        ListParams = String.Join(",", items.Select(Function(p) p.ParameterName))
    End Function

    ' A caller's order: column names, each with ASC or DESC or not, split by commas, and no other SQL.
    Private Const OrderColumns As String = "[\w.]+(\s+(asc|desc))?(\s*,\s*[\w.]+(\s+(asc|desc))?)*"
    ''' <summary>
    ''' The pattern is anchored at both ends, so the whole text must match, ignoring case and outer
    ''' spaces. The text is then returned unchanged. For example, "a.MaterialCode desc,
    ''' a.MaterialName" passes, but text containing a semicolon, brackets or a function call throws
    ''' ArgumentException before any query runs. The Pattern argument lets a caller wrap
    ''' OrderColumns, for example to allow an optional "order by" prefix.
    ''' </summary>
    Private Function OrderText(ByVal Text As String, ByVal Pattern As String) As String
        If Not Regex.IsMatch(Text, "^\s*" & Pattern & "\s*$", RegexOptions.IgnoreCase) Then Throw New ArgumentException("Not a list of columns to order by: " & Text)
        OrderText = Text
    End Function

    ''' <summary>
    ''' Returns every Report_Product_List row ordered by Ordering, optionally limited to the IDs in
    ''' ListID. The "0=0" condition lets each optional filter be appended with a leading AND.
    ''' </summary>
    Function ReportProductList(ByVal ListID As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlstr As String = ""
        Dim params As New List(Of MySqlParameter)

        ' A blank or all-space ListID adds no filter, so every list row is returned.
        If Trim(ListID) <> "" Then
            sqlstr = sqlstr & " AND ListID IN (" & ListParams("ListID", ListID, params) & ")"
        End If
        ReportProductList = objDB.List("select * from Report_Product_List where 0=0 " & sqlstr & " order by Ordering", objCnn, params.ToArray())
    End Function


    ''' <summary>
    ''' Builds a month's stock card with one row per non-deleted material. The row holds its
    ''' beginning quantity, its quantity and price totals per document type group, and its standard
    ''' cost figures. The rows go back through GetData, and the two group lists go back through
    ''' groupData and GroupDataL. The String result holds four timestamps joined by "&lt;br&gt;",
    ''' taken between stages. All steps must use the same objCnn because DummyStockCard is a
    ''' temporary table that belongs to that connection.
    ''' </summary>
    Function StockCardReport(ByVal GroupCode As String, ByVal DeptCode As String, ByRef GetData As DataTable, ByRef groupData As DataTable, ByRef GroupDataL As DataTable, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As String
        Dim i As Integer
        Dim NextMonth, SearchNextMonth, SearchYear, SearchNextYear As Integer
        Dim sqlstr, complexSqlStr, tmpSqlStr As String
        Dim SearchMonth As Integer
        Dim EndDate, BeginDate As String
        Dim str As String
        Dim GetMaterialSQLStr As String
        Dim GetMaterialJoinStr As String
        Dim SearchStr As String = ""
        Dim params As New List(Of MySqlParameter)

        ' Group and department filters are sent as parameters built by ListParams. They apply only
        ' to the final material select.
        If Trim(GroupCode) <> "" Then
            SearchStr = SearchStr & " AND mg.MaterialGroupCode IN (" & ListParams("GroupCode", GroupCode, params) & ")"
        End If
        If Trim(DeptCode) <> "" Then
            SearchStr = SearchStr & " AND md.MaterialDeptCode IN (" & ListParams("DeptCode", DeptCode, params) & ")"
        End If

        ' The range runs from the first day of SelMonth up to the first day of the next month.
        ' December rolls into January of the next year: SelMonth 12 with year Y gives month 12 of
        ' Y to month 1 of Y+1, while SelMonth 5 gives month 5 to month 6 of the same year.
        If SelMonth = 12 Then
            SearchMonth = SelMonth
            NextMonth = 1
            SearchYear = SelYear
            SearchNextYear = SelYear + 1
        Else
            SearchMonth = SelMonth
            NextMonth = SelMonth + 1
            SearchYear = SelYear
            SearchNextYear = SelYear
        End If
        ' Both values are placed straight into the SQL text and compared with >= and <. The range
        ' is half-open, so documents dated on the first day of the next month are left out.
        BeginDate = DateTimeUtil.FormatDate(1, SearchMonth, SearchYear)
        EndDate = DateTimeUtil.FormatDate(1, NextMonth, SearchNextYear)
        ' The first part of the union takes every detail line of approved (status 2) documents of
        ' type 10 for the shop as Ordering 0, group 0, header 'Beginning', without summing. The
        ' second and third parts sum lines per group and product for groups with positive and with
        ' negative Ordering. NetSmallAmount multiplies by MovementInStock, so it carries the
        ' direction of movement, while TotalAmount sums the raw quantities.
        complexSqlStr = "(select 0 AS Ordering, 0 AS DocumentTypeGroupID,'Beginning' AS GroupHeader,ProductID As MaterialID,UnitSmallAmount As NetSmallAmount,UnitSmallAmount AS TotalAmount,ProductNetPrice, dt.CalculateStandardProfitLoss" & _
                        " FROM document aa, docdetail bb, documenttype dt where aa.DocumentID=bb.DocumentID AND aa.ShopID=bb.ShopID AND aa.DocumentTypeID=10 " & _
                        " AND aa.DocumentStatus=2 AND aa.DocumentTypeID=dt.DocumentTypeID AND dt.LangID=1 AND dt.ShopID=aa.ProductLevelID AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentDate >= " & BeginDate & " AND aa.DocumentDate < " & EndDate & " ) UNION ( " & _
                        "select d.Ordering, d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e" & _
                        " where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering > 0 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1 " & _
                        " AND a.DocumentDate >= " & BeginDate & " AND a.DocumentDate < " & EndDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID order by d.Ordering ) UNION ( " & _
                        "select d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e" & _
                        " where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering < 0 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1 " & _
                        " AND a.DocumentDate >= " & BeginDate & " AND a.DocumentDate < " & EndDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID ,CalculateStandardProfitLoss order by d.Ordering )"

        str = "<br>" & DateTimeUtil.CurrentDateTime
        ' Dropping first lets a table left by an earlier call on this connection be replaced
        ' instead of making CREATE fail.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyStockCard", objCnn)
        objDB.sqlExecute("create temporary table DummyStockCard (Ordering int, DocumentTypeGroupID int, GroupHeader varchar(50), MaterialID int, NetSmallAmount decimal(18,4),TotalAmount decimal(18,4), ProductNetPrice decimal(18,4), CalculateStandardProfitLoss int)", objCnn)
        ' The union's columns fill the temporary table by position, so their order must match the
        ' CREATE statement above.
        objDB.sqlExecute("insert into DummyStockCard " & complexSqlStr, objCnn)
        ' These indexes match the two join shapes built below: Ordering=0 with MaterialID for the
        ' beginning rows, and DocumentTypeGroupID with MaterialID for each group's rows.
        objDB.sqlExecute("ALTER TABLE dummystockcard ADD INDEX OrderingIndex (Ordering,MaterialID);", objCnn)
        objDB.sqlExecute("ALTER TABLE dummystockcard ADD INDEX GroupMaterialIndex (DocumentTypeGroupID,MaterialID);", objCnn)

        str = str & "<br>" & DateTimeUtil.CurrentDateTime
        ' Fills DummyMaterialStandardCost_For_Stock for the selected month and shop. The final
        ' select left-joins this table as std and reads TotalPrice, TotalAmount,
        ' BeginningPricePerUnit, RecTotalPrice and RecTotalAmount from it.
        CostInfo.MaterialStdCost("DummyMaterialStandardCost_For_Stock", SelMonth, SelYear, ShopID, objCnn)
        str = str & "<br>" & DateTimeUtil.CurrentDateTime

        ' groupData is also handed back to the caller, which can use each DocumentTypeGroupID to
        ' find that group's suffixed columns in GetData.
        groupData = objDB.List("select * from DocumentTypeGroup where Ordering > 0 order by Ordering", objCnn)
        ' The beginning-balance columns come from the Ordering=0 rows and carry the suffix 0.
        GetMaterialSQLStr = "u.UnitSmallName,a.UnitSmallID,a.MaterialID,a.MaterialName,a.MaterialCode,std.TotalPrice,std.TotalAmount,std.BeginningPricePerUnit,std.RecTotalPrice,std.RecTotalAmount,b.CalculateStandardProfitLoss AS CalculateStandardProfitLoss0,b.NetSmallAmount AS NetSmallAmount0,b.TotalAmount AS TotalAmount0,b.ProductNetPrice AS ProductNetPrice0"
        GetMaterialJoinStr = " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID left outer join DummyMaterialStandardCost_For_Stock std ON a.MaterialID=std.MaterialID left outer join DummyStockCard b on a.MaterialID=b.MaterialID AND b.Ordering=0 "

        ' Each group adds its own alias of DummyStockCard and four columns suffixed with its ID.
        ' For example, group ID 5 adds "left outer join DummyStockCard b5 ...
        ' b5.DocumentTypeGroupID=5" and the columns NetSmallAmount5, TotalAmount5,
        ' ProductNetPrice5 and CalculateStandardProfitLoss5. Left joins keep materials that had no
        ' movement, and those columns are then NULL.
        For i = 0 To groupData.Rows.Count - 1
            GetMaterialSQLStr = GetMaterialSQLStr & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & groupData.Rows(i)("DocumentTypeGroupID").ToString
            GetMaterialJoinStr = GetMaterialJoinStr & " left outer join DummyStockCard b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".MaterialID AND b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & groupData.Rows(i)("DocumentTypeGroupID").ToString
        Next
        ' Groups with negative Ordering are added in the same way after the positive ones and are
        ' returned through GroupDataL.
        GroupDataL = objDB.List("select * from DocumentTypeGroup where Ordering < 0 order by Ordering", objCnn)
        For i = 0 To GroupDataL.Rows.Count - 1
            GetMaterialSQLStr = GetMaterialSQLStr & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString
            GetMaterialJoinStr = GetMaterialJoinStr & " left outer join DummyStockCard b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".MaterialID AND b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString
        Next

        ' OrderParam is checked by OrderText while this string is built. If it does not pass, the
        ' exception leaves both work tables in place until a later DROP removes them.
        sqlstr = "select " & GetMaterialSQLStr & " from Materials a left outer join MaterialDept md ON a.MaterialDeptID=md.MaterialDeptID left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID " & GetMaterialJoinStr & " where a.deleted=0 " & SearchStr & " order by " & OrderText(OrderParam, OrderColumns)
        ' params carries only the GroupCode and DeptCode values added by ListParams.
        GetData = objDB.List(sqlstr, objCnn, params.ToArray())

        str = str & "<br>" & DateTimeUtil.CurrentDateTime
        ' The work tables are removed after GetData has been filled.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyStockCard", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCost_For_Stock", objCnn)

        StockCardReport = str

    End Function

    ''' <summary>
    ''' Returns one row per approved document of the selected month and filters. Each row carries
    ''' its staff, vendor and type details and a TotalDocPrice. For each line, TotalDocPrice uses
    ''' either the line's own net price or the month's average cost per small unit, chosen by the
    ''' document type group's ActualCost flag.
    ''' </summary>
    Function MaterialTypeGroupDocument(ByVal GroupCode As String, ByVal DeptCode As String, ByVal ProductLevelID As Integer, ByVal DocumentTypeGroupID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal OrderByString As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim i As Integer
        Dim NextMonth, SearchNextMonth, SearchYear, SearchNextYear As Integer
        Dim sqlstr, complexSqlStr, tmpSqlStr, tmpCon As String
        Dim SearchMonth As Integer
        Dim EndDate, BeginDate As String
        Dim SearchStr As String
        Dim returnTable As DataTable
        Dim getProductLevel As DataTable
        Dim cProductLevelID As Integer
        Dim selQuantity As String
        Dim params As New List(Of MySqlParameter)

        ' Same month rollover as StockCardReport: December runs to January of SelYear+1.
        If SelMonth = 12 Then
            SearchMonth = SelMonth
            NextMonth = 1
            SearchYear = SelYear
            SearchNextYear = SelYear + 1
        Else
            SearchMonth = SelMonth
            NextMonth = SelMonth + 1
            SearchYear = SelYear
            SearchNextYear = SelYear
        End If
        BeginDate = DateTimeUtil.FormatDate(1, SearchMonth, SearchYear)
        EndDate = DateTimeUtil.FormatDate(1, NextMonth, SearchNextYear)

        ' Rows(0) requires a ProductLevel row for ProductLevelID. A positive CalculateCostType
        ' replaces the level whose documents supply the average costs. For example,
        ' CalculateCostType 1 takes the costs from level 1, while the documents listed still come
        ' from ProductLevelID.
        getProductLevel = getInfo.GetProductLevel(ProductLevelID, objCnn)
        cProductLevelID = ProductLevelID
        If getProductLevel.Rows(0)("CalculateCostType") > 0 Then
            cProductLevelID = CInt(getProductLevel.Rows(0)("CalculateCostType"))
        End If

        ' For each material and unit, this sums the signed price and the signed quantity over
        ' approved documents whose type has calculatestandardprofitloss=1 in the month.
        ' TotalPrice/TotalAmount is then the average cost per small unit used below.
        selQuantity = "select b.ProductID as MaterialID, b.ProductUnit as UnitSmallID, sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount" & _
                      " from document a, docdetail b, documenttype c" & _
                      " where a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and" & _
                      " a.shopid=c.shopid and c.langid=1 and c.calculatestandardprofitloss=1 and a.documentstatus=2 and (a.documentdate >= " & BeginDate & " AND a.documentdate < " & EndDate & ") and a.productlevelid=" & cProductLevelID.ToString & " group by b.ProductID, b.ProductUnit"
        ' The table is temporary, so it belongs to objCnn. Its key (MaterialID, UnitSmallID)
        ' matches the GROUP BY of selQuantity, so the insert cannot produce duplicate keys.
        objDB.sqlExecute("Drop Table If Exists DummyMaterialStandardCost_For_GroupType ", objCnn)
        objDB.sqlExecute("create temporary table if not exists DummyMaterialStandardCost_For_GroupType (MaterialID int, UnitSmallID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), PRIMARY KEY (MaterialID,UnitSmallID))", objCnn)
        objDB.sqlExecute("insert into DummyMaterialStandardCost_For_GroupType " & selQuantity, objCnn)

        ' SearchStr starts as Nothing, which VB joins as an empty string. A ProductLevelID or
        ' LangID of 0 or less adds no filter.
        If ProductLevelID > 0 Then
            SearchStr = SearchStr & " AND b.ProductLevelID=" & ProductLevelID.ToString
        End If
        If LangID > 0 Then
            SearchStr = SearchStr & " AND a.LangID=" & LangID.ToString
        End If

        ' A positive group ID becomes the list of its document types, and -999 leads the list so
        ' that the comma before each ID fits. For example, types 3 and 7 give "IN (-999,3,7)". A
        ' group with no types adds no type filter. ID 0 keeps only type 10, and a negative ID adds
        ' no type filter.
        If DocumentTypeGroupID > 0 Then
            Dim DocumentTypeTable As DataTable
            Dim DocumentTypeStr As String
            DocumentTypeTable = objDB.List("select DocumentTypeID from DocumentTypeGroupValue where DocumentTypeGroupID=" & DocumentTypeGroupID.ToString, objCnn)
            DocumentTypeStr = ""
            For i = 0 To DocumentTypeTable.Rows.Count - 1
                DocumentTypeStr = DocumentTypeStr & "," & DocumentTypeTable.Rows(i)("DocumentTypeID").ToString
            Next
            If DocumentTypeStr <> "" Then
                SearchStr = SearchStr & " AND a.DocumentTypeID IN (-999" & DocumentTypeStr & ")"
            End If
        ElseIf DocumentTypeGroupID = 0 Then
            SearchStr = SearchStr & " AND a.DocumentTypeID IN (10)"
        End If

        ' These filters reach mg and md through the left joins to materials, so they drop lines
        ' whose material has no matching group or department code.
        If Trim(GroupCode) <> "" Then
            SearchStr = SearchStr & " AND mg.MaterialGroupCode IN (" & ListParams("GroupCode", GroupCode, params) & ")"
        End If
        If Trim(DeptCode) <> "" Then
            SearchStr = SearchStr & " AND md.MaterialDeptCode IN (" & ListParams("DeptCode", DeptCode, params) & ")"
        End If

        ' When the group's ActualCost is 0, each line is valued at UnitSmallAmount × TotalPrice /
        ' TotalAmount × MovementInStock. For example, a total of 500 over 100 units gives 5 per
        ' unit, so 20 units at movement -1 give -100. Any other ActualCost, or no group, uses
        ' ProductNetPrice × MovementInStock. A line without a std row gives NULL, which SUM skips.
        sqlstr = "select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff,a.DocumentTypeName,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber, b.DocumentID,b.ShopID,b.ProductLevelID,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName,SUM(IF(g.ActualCost=0,(c.UnitSmallAmount*std.TotalPrice*dt.MovementInStock)/std.TotalAmount,c.ProductNetPrice*dt.MovementInStock)) AS TotalDocPrice" & _
                " from documenttype a inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID" & _
                " inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID" & _
                " left outer join materials m ON c.ProductID=m.MaterialID" & _
                " left outer join MaterialDept md ON m.MaterialDeptID=md.MaterialDeptID" & _
                " left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID" & _
                " left outer join DummyMaterialStandardCost_For_GroupType std ON c.ProductID=std.MaterialID AND c.ProductUnit=std.UnitSmallID" & _
                " left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID" & _
                " left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND b.VendorShopID=v.ShopID" & _
                " left outer join Staffs s ON b.ApproveBy=s.StaffID" & _
                " left outer join Staffs s1 ON b.InputBy=s1.StaffID" & _
                " left outer join DocumentTypeGroupValue dg ON a.DocumentTypeID=dg.DocumentTypeID" & _
                " left outer join DocumentTypeGroup g ON dg.DocumentTypeGroupID=g.DocumentTypeGroupID" & _
                " left outer join DocumentType dt ON a.DocumentTypeID=dt.DocumentTypeID and a.ShopID=dt.ShopID and dt.LangID=1" & _
                " where b.DocumentStatus=2 AND b.DocumentDate >= " & BeginDate & " AND b.DocumentDate < " & EndDate & SearchStr & _
                " group by a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber, b.DocumentID,b.ShopID,b.ProductLevelID,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName " & OrderText(OrderByString, "(order\s+by\s+" & OrderColumns & ")?")

        ' The parameters come only from the GroupCode and DeptCode lists.
        returnTable = objDB.List(sqlstr, objCnn, params.ToArray())
        ' The cost table is dropped only after a successful query. If the query throws, the table
        ' stays until the DROP at the start of the next call.
        objDB.sqlExecute("Drop Table If Exists DummyMaterialStandardCost_For_GroupType ", objCnn)

        MaterialTypeGroupDocument = returnTable
    End Function

    ''' <summary>
    ''' Writes the branch cost report for a month into permanent tables named with the month and
    ''' year, for example ReportBranchCostTable_3_Y for SelMonth 3. It also adds a HistoryGenData
    ''' row. It returns Nothing, so callers read the results from those tables. Running it again for
    ''' the same month replaces that month's tables.
    ''' </summary>
    Function GenBranchCostData(ByVal ListType As Integer, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As String
        Dim complexSqlStr, tmpConcatField As String
        Dim i, NextMonth, SearchNextMonth, SearchYear, SearchNextYear As Integer
        Dim sqlstr, tmpSqlStr, tmpCon, concat As String
        Dim SearchMonth As Integer
        Dim EndDate, BeginDate As String
        Dim str, returnStr As String
        Dim StartGenDateTime As String
        Dim SearchStr As String
        Dim BeginShopID As String = ShopID.ToString
        Dim ProductLevelTable As DataTable

        ' ListType 0 keeps every grouping. Any other value limits the rows to that gp.GroupingID.
        If ListType <> 0 Then
            SearchStr = SearchStr & " AND gp.GroupingID=" & ListType.ToString
        End If
        ' For ShopID 0, every level returned by GetProductLevel(-999) is added. BeginShopID starts
        ' as "0" and the final prefix adds another "0". For example, levels 1 and 2 give "00,1,2",
        ' which MySQL reads as 0, 1 and 2.
        If ShopID = 0 Then
            ProductLevelTable = getInfo.GetProductLevel(-999, objCnn)
            For i = 0 To ProductLevelTable.Rows.Count - 1
                BeginShopID = BeginShopID & "," & ProductLevelTable.Rows(i)("ProductLevelID").ToString
            Next
            BeginShopID = "0" & BeginShopID
            SearchStr = SearchStr & " AND a.ProductLevelID IN (" & BeginShopID & ")"
        Else
            SearchStr = SearchStr & " AND a.ProductLevelID=" & ShopID.ToString
        End If

        ' Same month rollover as the other reports. The range is half-open from the first day of
        ' SelMonth.
        If SelMonth = 12 Then
            SearchMonth = SelMonth
            NextMonth = 1
            SearchYear = SelYear
            SearchNextYear = SelYear + 1
        Else
            SearchMonth = SelMonth
            NextMonth = SelMonth + 1
            SearchYear = SelYear
            SearchNextYear = SelYear
        End If
        BeginDate = DateTimeUtil.FormatDate(1, SearchMonth, SearchYear)
        EndDate = DateTimeUtil.FormatDate(1, NextMonth, SearchNextYear)

        str = str & "<br>" & DateTimeUtil.CurrentDateTime
        StartGenDateTime = DateTimeUtil.CurrentDateTime
        ' Copies of the group tables are made for this period, so the extra groups and changes
        ' below affect only the copies and never DocumentTypeGroup itself.
        objDB.sqlExecute("DROP TABLE IF EXISTS DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString, objCnn)
        objDB.sqlExecute("create table DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID int PRIMARY KEY, GroupHeader varchar(50), GroupName varchar(100), GroupProperty smallint, ActualCost tinyint, Ordering smallint) ENGINE=InnoDB", objCnn)
        objDB.sqlExecute("create table DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID int , DocumentTypeID int, PRIMARY KEY(DocumentTypeGroupID,DocumentTypeID)) ENGINE=InnoDB", objCnn)
        objDB.sqlExecute("insert into DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering) " & _
                          " select DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering from DocumentTypeGroup ", objCnn)
        objDB.sqlExecute("insert into DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,DocumentTypeID) " & _
                          " select DocumentTypeGroupID,DocumentTypeID from DocumentTypeGroupValue ", objCnn)
        ' The copy must be filled before these rows are added. Group 9999 'Beginning' holds
        ' document type 10 with ActualCost 1. If the source table already held ID 9999 or 8888,
        ' these inserts would break the primary key.
        objDB.sqlExecute("insert into DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering)" & _
                          " values (9999,'Beginning','Beginning',99,1,1)", objCnn)
        objDB.sqlExecute("insert into DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,DocumentTypeID)" & _
                          " values (9999,10)", objCnn)
        ' Group 8888 is given the same document types as group 2. The report query later splits
        ' those documents between the two groups by FromInvID.
        objDB.sqlExecute("insert into DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering)" & _
                          " values (8888,'รับโอนจากสาขา','รับโอนจากสาขา',1,0,35)", objCnn)
        objDB.sqlExecute("insert into DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,DocumentTypeID) " & _
                         " select 8888,DocumentTypeID from DocumentTypeGroupValue where DocumentTypeGroupID=2", objCnn)
        ' Only the copy's group 4 (GroupProperty -1, Ordering 47) and group 26 (Ordering 45) are
        ' changed.
        objDB.sqlExecute("update doctypegroup_" & SelMonth.ToString & "_" & SelYear.ToString & " set GroupProperty=-1,Ordering=47 where DocumentTypeGroupID=4", objCnn)
        objDB.sqlExecute("update doctypegroup_" & SelMonth.ToString & "_" & SelYear.ToString & " set Ordering=45 where DocumentTypeGroupID=26", objCnn)

        str = str & "<br>" & DateTimeUtil.CurrentDateTime
        ' Works out the month before SelMonth: SelMonth 1 gives month 12 of SelYear-1, and any
        ' other month gives SelMonth-1 of the same year. The 9999 rows are valued with that
        ' previous month's costs.
        SearchYear = SelYear
        If SelMonth = 1 Then
            SearchMonth = 12
            SearchYear = SelYear - 1
        Else
            SearchMonth = SelMonth - 1
        End If
        ' Both cost tables are filled for the same ShopID, including 0, and are joined below as e2
        ' (previous month) and e (current month).
        CostInfo.MaterialStdCost("DummyMaterialStandardCostPreviousMonth", SearchMonth, SearchYear, ShopID, objCnn)
        CostInfo.MaterialStdCost("DummyMaterialStandardCost", SelMonth, SelYear, ShopID, objCnn)

        str = str & "<br>" & DateTimeUtil.CurrentDateTime

        ' Four parts are combined in a union. The first covers groups with GroupProperty<>0 except
        ' 2 and 8888. The second covers group 2 with FromInvID=1, and the third covers group 8888
        ' with FromInvID<>1, the latter without the MovementInStock sign. The fourth adds group
        ' 7777 over all documents, signed by movement. Each line is valued as TotalPrice ×
        ' UnitSmallAmount / TotalAmount, or 0 when either figure is 0. For example, 1200 over 300
        ' units gives 4 per unit, so 10 units give 40. Lines whose material is missing from e,
        ' from e2 (in the first three parts), or from Report_Material_Grouping drop out.
        complexSqlStr = " (select a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName , " & _
                        "sum(IF(c.DocumentTypeGroupID = 9999,IF(e2.TotalPrice<>0 AND e2.TotalAmount <> 0, (e2.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e2.TotalAmount,0),IF(e.TotalPrice<>0 AND e.TotalAmount <> 0, (e.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e.TotalAmount,0) )) AS TotalPrice  " & _
                        " from document a, docdetail b, DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " c, doctypegroupvalue_" & SelMonth.ToString & "_" & SelYear.ToString & " d, DummyMaterialStandardCost e, ProductLevel pl, Materials m, MaterialDept md, Report_Material_Grouping gp, DocumentType dt, DummyMaterialStandardCostPreviousMonth e2 " & _
                        " where a.DocumentStatus=2 and a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=d.DocumentTypeID " & SearchStr & _
                        " and d.DocumentTypeGroupID=c.DocumentTypeGroupID and b.ProductID=e.MaterialID and b.ProductID=e2.MaterialID and c.GroupProperty<>0 " & _
                        " and md.MaterialDeptCode=gp.MaterialDeptCode and a.DocumentTypeID=dt.DocumentTypeID and a.ShopID=dt.ShopID and dt.LangID=1 " & _
                        " and a.ProductLevelID=pl.ProductLevelID and b.ProductID=m.MaterialID and m.MaterialDeptID=md.MaterialDeptID " & _
                        " and a.DocumentDate >= " & BeginDate & _
                        " AND a.DocumentDate < " & EndDate & _
                        " and c.DocumentTypeGroupID<>2 AND c.DocumentTypeGroupID<>8888 group by a.ProductLevelID,pl.ProductLevelName," & _
                        " c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName) " & _
                        " UNION (select a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName , " & _
                        "sum(IF(c.DocumentTypeGroupID = 9999,IF(e2.TotalPrice<>0 AND e2.TotalAmount <> 0, (e2.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e2.TotalAmount,0),IF(e.TotalPrice<>0 AND e.TotalAmount <> 0, (e.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e.TotalAmount,0) )) AS TotalPrice  " & _
                        " from document a, docdetail b, DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " c, doctypegroupvalue_" & SelMonth.ToString & "_" & SelYear.ToString & " d, DummyMaterialStandardCost e, ProductLevel pl, Materials m, MaterialDept md, Report_Material_Grouping gp, DocumentType dt, DummyMaterialStandardCostPreviousMonth e2 " & _
                        " where a.DocumentStatus=2 and a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=d.DocumentTypeID " & SearchStr & _
                        " and d.DocumentTypeGroupID=c.DocumentTypeGroupID and b.ProductID=e.MaterialID and b.ProductID=e2.MaterialID and c.GroupProperty<>0 " & _
                        " and md.MaterialDeptCode=gp.MaterialDeptCode and a.DocumentTypeID=dt.DocumentTypeID and a.ShopID=dt.ShopID and dt.LangID=1 " & _
                        " and a.ProductLevelID=pl.ProductLevelID and b.ProductID=m.MaterialID and m.MaterialDeptID=md.MaterialDeptID " & _
                        " and a.DocumentDate >= " & BeginDate & _
                        " AND a.DocumentDate < " & EndDate & _
                        " and c.DocumentTypeGroupID=2 AND FromInvID=1 group by a.ProductLevelID,pl.ProductLevelName," & _
                        " c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName) " & _
                        " UNION (select a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName , " & _
                        "sum(IF(e.TotalPrice<>0 AND e.TotalAmount <> 0, (e.TotalPrice*b.UnitSmallAmount)/e.TotalAmount,0) ) AS TotalPrice  " & _
                        " from document a, docdetail b, DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " c, doctypegroupvalue_" & SelMonth.ToString & "_" & SelYear.ToString & " d, DummyMaterialStandardCost e, ProductLevel pl, Materials m, MaterialDept md, Report_Material_Grouping gp, DummyMaterialStandardCostPreviousMonth e2 " & _
                        " where a.DocumentStatus=2 and a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=d.DocumentTypeID " & SearchStr & _
                        " and d.DocumentTypeGroupID=c.DocumentTypeGroupID and b.ProductID=e.MaterialID and b.ProductID=e2.MaterialID and c.GroupProperty<>0 " & _
                        " and md.MaterialDeptCode=gp.MaterialDeptCode  " & _
                        " and a.ProductLevelID=pl.ProductLevelID and b.ProductID=m.MaterialID and m.MaterialDeptID=md.MaterialDeptID " & _
                        " and a.DocumentDate >= " & BeginDate & _
                        " AND a.DocumentDate < " & EndDate & _
                        " and c.DocumentTypeGroupID=8888 AND FromInvID<>1 group by a.ProductLevelID,pl.ProductLevelName," & _
                        " c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName) " & _
                        " UNION (select a.ProductLevelID,pl.ProductLevelName, 7777, 'คงเหลือวัตถุดิบ', 77, gp.GroupingID, gp.SubGroupingID, gp.GroupingName , " & _
                        "sum(IF(e.TotalPrice<>0 AND e.TotalAmount <> 0, (e.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e.TotalAmount,0) ) AS TotalPrice  " & _
                        " from document a, docdetail b, DummyMaterialStandardCost e, ProductLevel pl, documenttype dt, Materials m, MaterialDept md, Report_Material_Grouping gp " & _
                        " where a.DocumentStatus=2 and a.documentid=b.documentid and a.shopid=b.shopid " & SearchStr & _
                        " and b.ProductID=e.MaterialID and a.DocumentTypeID=dt.DocumentTypeID and a.ShopID=dt.ShopID and dt.LangID=1 " & _
                        " and md.MaterialDeptCode=gp.MaterialDeptCode  " & _
                        " and a.ProductLevelID=pl.ProductLevelID and b.ProductID=m.MaterialID and m.MaterialDeptID=md.MaterialDeptID " & _
                        " and a.DocumentDate >= " & BeginDate & _
                        " AND a.DocumentDate < " & EndDate & _
                        " group by a.ProductLevelID,pl.ProductLevelName, gp.GroupingID, gp.SubGroupingID, gp.GroupingName)"

        ' The union's columns fill the table by position: ProductLevelID goes into ShopID and
        ' ProductLevelName into ShopName. Both indexes lead with ShopID and GroupProperty or
        ' DocumentTypeGroupID, plus SubGroupingID.
        objDB.sqlExecute("DROP TABLE IF EXISTS ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString, objCnn)
        objDB.sqlExecute("create table ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " (ShopID int , ShopName varchar(100), DocumentTypeGroupID int, GroupName varchar(100), GroupProperty smallint, GroupingID int, SubGroupingID int, GroupingName varchar(100), TotalPrice decimal(18,4)) ENGINE=InnoDB", objCnn)
        objDB.sqlExecute("alter table ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " add index `Index1` (`ShopID`, `GroupProperty`, `SubGroupingID`);", objCnn)
        objDB.sqlExecute("alter table ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " add index `Index2` (`ShopID`, `DocumentTypeGroupID`, `GroupProperty`, `SubGroupingID`);", objCnn)
        objDB.sqlExecute("insert into ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " " & complexSqlStr, objCnn)

        str = str & "<br>" & DateTimeUtil.CurrentDateTime
        returnStr = DateTimeUtil.CurrentDateTime
        ' One row is appended per run, holding the start and end times as they were concatenated.
        ' Repeated runs for a month therefore leave several history rows.
        objDB.sqlExecute("insert into HistoryGenData (GenDataID,GenDataName,GenMonth,GenYear,GenDateTime,StartGenDateTime) values (1,'BranchCostData'," & SelMonth.ToString & "," & SelYear.ToString & "," & returnStr & "," & StartGenDateTime & ")", objCnn)
        ' Only the two cost tables are dropped. The period's DocTypeGroup copies stay next to the
        ' report table.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCostPreviousMonth", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCost", objCnn)

        ' The timestamps collected in str are not returned.
        GenBranchCostData = Nothing
    End Function

    ''' <summary>
    ''' Writes the same period tables and the same HistoryGenData row as GenBranchCostData, but
    ''' values lines differently. It adds no 8888 group and makes no Ordering changes, uses a single
    ''' select, and uses received costs per branch as a fallback. Because the table names are
    ''' shared, whichever of the two runs last for a month sets ReportBranchCostTable for that
    ''' month.
    ''' </summary>
    Function GenBranchCostDataOld(ByVal ListType As Integer, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As String
        Dim complexSqlStr, tmpConcatField As String
        Dim i, NextMonth, SearchNextMonth, SearchYear, SearchNextYear As Integer
        Dim sqlstr, tmpSqlStr, tmpCon, concat As String
        Dim SearchMonth As Integer
        Dim EndDate, BeginDate As String
        Dim str, returnStr As String
        Dim StartGenDateTime As String
        Dim SearchStr As String
        Dim BeginShopID As String = ShopID.ToString
        Dim ProductLevelTable As DataTable

        ' The filter and shop list are built exactly as in GenBranchCostData, including the
        ' "00,..." list when ShopID is 0.
        If ListType <> 0 Then
            SearchStr = SearchStr & " AND gp.GroupingID=" & ListType.ToString
        End If
        If ShopID = 0 Then
            ProductLevelTable = getInfo.GetProductLevel(-999, objCnn)
            For i = 0 To ProductLevelTable.Rows.Count - 1
                BeginShopID = BeginShopID & "," & ProductLevelTable.Rows(i)("ProductLevelID").ToString
            Next
            BeginShopID = "0" & BeginShopID
            SearchStr = SearchStr & " AND a.ProductLevelID IN (" & BeginShopID & ")"
        Else
            SearchStr = SearchStr & " AND a.ProductLevelID=" & ShopID.ToString
        End If

        If SelMonth = 12 Then
            SearchMonth = SelMonth
            NextMonth = 1
            SearchYear = SelYear
            SearchNextYear = SelYear + 1
        Else
            SearchMonth = SelMonth
            NextMonth = SelMonth + 1
            SearchYear = SelYear
            SearchNextYear = SelYear
        End If
        BeginDate = DateTimeUtil.FormatDate(1, SearchMonth, SearchYear)
        EndDate = DateTimeUtil.FormatDate(1, NextMonth, SearchNextYear)

        str = str & "<br>" & DateTimeUtil.CurrentDateTime
        StartGenDateTime = DateTimeUtil.CurrentDateTime
        objDB.sqlExecute("DROP TABLE IF EXISTS DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString, objCnn)
        objDB.sqlExecute("create table DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID int PRIMARY KEY, GroupHeader varchar(50), GroupName varchar(100), GroupProperty smallint, ActualCost tinyint, Ordering smallint) ENGINE=InnoDB", objCnn)
        objDB.sqlExecute("create table DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID int , DocumentTypeID int, PRIMARY KEY(DocumentTypeGroupID,DocumentTypeID)) ENGINE=InnoDB", objCnn)
        objDB.sqlExecute("insert into DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering) " & _
                          " select DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering from DocumentTypeGroup", objCnn)
        objDB.sqlExecute("insert into DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,DocumentTypeID) " & _
                          " select DocumentTypeGroupID,DocumentTypeID from DocumentTypeGroupValue", objCnn)
        objDB.sqlExecute("insert into DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering)" & _
                          " values (9999,'Beginning','Beginning',99,1,1)", objCnn)
        objDB.sqlExecute("insert into DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,DocumentTypeID)" & _
                          " values (9999,10)", objCnn)

        str = str & "<br>" & DateTimeUtil.CurrentDateTime
        SearchYear = SelYear
        ' SearchMonth and SearchYear now point at the previous month. Both the previous-month cost
        ' table and DummyBranchItemCost below use them.
        If SelMonth = 1 Then
            SearchMonth = 12
            SearchYear = SelYear - 1
        Else
            SearchMonth = SelMonth - 1
        End If
        CostInfo.MaterialStdCost("DummyMaterialStandardCostPreviousMonth", SearchMonth, SearchYear, ShopID, objCnn)
        CostInfo.MaterialStdCost("DummyMaterialStandardCost", SelMonth, SelYear, ShopID, objCnn)

        str = str & "<br>" & DateTimeUtil.CurrentDateTime
        ' The key (MaterialID, ShopID) matches the GROUP BY below. The table is temporary, so it
        ' lasts only as long as objCnn.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyBranchItemCost", objCnn)
        objDB.sqlExecute("create temporary table if not exists DummyBranchItemCost (MaterialID int, ShopID int, ReceivePrice decimal(18,4), ReceiveQty decimal(18,4), PRIMARY KEY (MaterialID,ShopID))", objCnn)
        ' For levels above 1, this sums signed received price and quantity per material and level
        ' for the previous month, matched by documentmonth/documentyear rather than a date range.
        ' Only positive price totals are kept. By position, totalPrice fills ReceivePrice and
        ' totalAmount fills ReceiveQty.
        tmpSqlStr = "select b.ProductID As MaterialID,a.ProductLevelID AS ShopID, sum(c.MovementInStock*b.ProductNetPrice) as totalPrice," & _
                    "sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount from document a, docdetail b, documenttype c " & _
                    "where a.DocumentID=b.DocumentID and a.ShopID=b.ShopID  and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid" & _
                    " and c.langid=1 and c.calculatestandardprofitloss=1 and documentstatus=2 and a.ProductLevelID>1 " & _
                    " and a.documentmonth=" & SearchMonth.ToString & " and a.documentyear=" & SearchYear.ToString & _
                    " group by b.ProductID,a.ProductLevelID having totalPrice > 0"
        objDB.sqlExecute("insert into DummyBranchItemCost " & tmpSqlStr, objCnn)


        ' With ActualCost 1, level 1 uses ProductNetPrice × movement. Other levels use the current
        ' average cost, then the branch's received average, then 0. Groups with any other
        ' ActualCost try the same two averages and then fall back to BeginningPricePerUnit ×
        ' quantity × movement. For example, a ReceivePrice of 300 over a ReceiveQty of 60 gives 5
        ' per unit. e2 is inner-joined, so lines still need a previous-month cost row even though
        ' the formula does not read it.
        complexSqlStr = "select a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName , " & _
                        "sum(IF(c.ActualCost = 1,IF(a.ProductLevelID=1,b.ProductNetPrice*dt.MovementInStock,IF(e.TotalPrice<>0 AND e.TotalAmount <> 0, (e.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e.TotalAmount,IF(f.ReceivePrice <> 0 AND f.ReceiveQty <> 0, (f.ReceivePrice*b.UnitSmallAmount*dt.MovementInStock)/f.ReceiveQty ,0)) ), IF(e.TotalPrice<>0 AND e.TotalAmount <> 0, (e.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e.TotalAmount,IF(f.ReceivePrice <> 0 AND f.ReceiveQty <> 0, (f.ReceivePrice*b.UnitSmallAmount*dt.MovementInStock)/f.ReceiveQty ,e.BeginningPricePerUnit*b.UnitSmallAmount*dt.MovementInStock) ) )) AS TotalPrice  " & _
                        " from document a inner join docdetail b ON a.documentid=b.documentid and a.shopid=b.shopid inner join doctypegroupvalue_" & SelMonth.ToString & "_" & SelYear.ToString & " d ON a.documenttypeid=d.DocumentTypeID inner join DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " c ON d.DocumentTypeGroupID=c.DocumentTypeGroupID inner join  DummyMaterialStandardCost e ON b.ProductID=e.MaterialID inner join ProductLevel pl ON a.ProductLevelID=pl.ProductLevelID inner join Materials m ON b.ProductID=m.MaterialID inner join MaterialDept md ON m.MaterialDeptID=md.MaterialDeptID inner join Report_Material_Grouping gp ON md.MaterialDeptCode=gp.MaterialDeptCode inner join DocumentType dt ON a.DocumentTypeID=dt.DocumentTypeID and a.ShopID=dt.ShopID and dt.LangID=1 inner join DummyMaterialStandardCostPreviousMonth e2 ON b.ProductID=e2.MaterialID left outer join DummyBranchItemCost f ON b.ProductID=f.MaterialID AND b.ShopID=f.ShopID " & _
                        " where a.DocumentStatus=2 " & SearchStr & _
                        " and c.GroupProperty<>0 " & _
                        " and a.DocumentDate >= " & BeginDate & " AND a.DocumentDate < " & EndDate & _
                        " group by a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName  order by a.ProductLevelID,gp.GroupingID,c.GroupProperty"

        ' The table is replaced for the period and indexed the same way as in GenBranchCostData,
        ' and the select fills it by position.
        objDB.sqlExecute("DROP TABLE IF EXISTS ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString, objCnn)
        objDB.sqlExecute("create table ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " (ShopID int , ShopName varchar(100), DocumentTypeGroupID int, GroupName varchar(100), GroupProperty smallint, GroupingID int, SubGroupingID int, GroupingName varchar(100), TotalPrice decimal(18,4)) ENGINE=InnoDB", objCnn)
        objDB.sqlExecute("alter table ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " add index `Index1` (`ShopID`, `GroupProperty`, `SubGroupingID`);", objCnn)
        objDB.sqlExecute("alter table ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " add index `Index2` (`ShopID`, `DocumentTypeGroupID`, `GroupProperty`, `SubGroupingID`);", objCnn)
        objDB.sqlExecute("insert into ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " " & complexSqlStr, objCnn)

        str = str & "<br>" & DateTimeUtil.CurrentDateTime
        returnStr = DateTimeUtil.CurrentDateTime
        ' Appends the same history entry as GenBranchCostData, so the two cannot be told apart in
        ' HistoryGenData.
        objDB.sqlExecute("insert into HistoryGenData (GenDataID,GenDataName,GenMonth,GenYear,GenDateTime,StartGenDateTime) values (1,'BranchCostData'," & SelMonth.ToString & "," & SelYear.ToString & "," & returnStr & "," & StartGenDateTime & ")", objCnn)
        ' Only the current-month cost table is dropped here. DummyBranchItemCost ends with the
        ' connection or at the next call's DROP.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCost", objCnn)

        GenBranchCostDataOld = Nothing
    End Function

End Class
