Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.CostingClass.pRoMiSeCosting
    Public Class CostClass
        ' Drops and fills TableName, a temporary table of this connection, with one row for every material:
        ' the month's standard cost sums over the approved documents of product level ShopID (every level when ShopID is 0).
        ' TotalPrice/TotalAmount: types with CalculateStandardProfitLoss=1; RecTotal...: the same without the
        ' beginning documents (type 10); BeginningPricePerUnit: the beginning documents' price per small unit.
        Sub MaterialStdCost(ByVal TableName As String, ByVal Month As Integer, ByVal Year As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection)
            Dim objDB As New CDBUtil
            ' The month runs from BeginDate up to but not including BeginDate.AddMonths(1); for
            ' November 2026 that is 2026-11-01 up to 2026-12-01, so a document dated December 1 is
            ' left out. A Month outside 1 to 12 throws here.
            Dim BeginDate As New DateTime(Year, Month, 1)
            ' Dropping first lets a caller reuse one name; the test calls this twice with
            ' StdCostTest and gets fresh rows each time.
            objDB.sqlExecute("DROP TABLE IF EXISTS " & TableName, objCnn)
            objDB.sqlExecute("create temporary table " & TableName & " (MaterialID int PRIMARY KEY, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4))", objCnn)
            ' Materials is the left side of the join, so a material with no documents still gets a
            ' row, zeroed by COALESCE and by the IF that stops a zero BeginAmount from dividing.
            ' Documents need status 2 and a DocumentType row for their own ShopID in LangID 1, or
            ' the inner join drops them. Beginning sums ignore MovementInStock and
            ' CalculateStandardProfitLoss. Example from the test seed: material 1 at level 1 has a
            ' type 10 line of 50 units at 100 and a type 1 line of 150 at 500, giving TotalPrice
            ' 600, TotalAmount 200, Rec 500/150, and BeginningPricePerUnit 100/50=2.
            objDB.sqlExecute("insert into " & TableName & " select m.MaterialID, COALESCE(s.TotalPrice,0), COALESCE(s.TotalAmount,0)," &
                             " IF(s.BeginAmount<>0, s.BeginPrice/s.BeginAmount, 0), COALESCE(s.RecTotalPrice,0), COALESCE(s.RecTotalAmount,0)" &
                             " from Materials m left outer join (select b.ProductID," &
                             " sum(IF(dt.CalculateStandardProfitLoss=1, dt.MovementInStock*b.ProductNetPrice, 0)) AS TotalPrice," &
                             " sum(IF(dt.CalculateStandardProfitLoss=1, dt.MovementInStock*b.UnitSmallAmount, 0)) AS TotalAmount," &
                             " sum(IF(dt.CalculateStandardProfitLoss=1 AND a.DocumentTypeID<>10, dt.MovementInStock*b.ProductNetPrice, 0)) AS RecTotalPrice," &
                             " sum(IF(dt.CalculateStandardProfitLoss=1 AND a.DocumentTypeID<>10, dt.MovementInStock*b.UnitSmallAmount, 0)) AS RecTotalAmount," &
                             " sum(IF(a.DocumentTypeID=10, b.ProductNetPrice, 0)) AS BeginPrice, sum(IF(a.DocumentTypeID=10, b.UnitSmallAmount, 0)) AS BeginAmount" &
                             " from Document a inner join DocDetail b ON a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID" &
                             " inner join DocumentType dt ON a.DocumentTypeID=dt.DocumentTypeID AND a.ShopID=dt.ShopID AND dt.LangID=1" &
                             " where a.DocumentStatus=2 AND a.DocumentDate >= @BeginDate AND a.DocumentDate < @EndDate AND (@ShopID=0 OR a.ProductLevelID=@ShopID)" &
                             " group by b.ProductID) s ON m.MaterialID=s.ProductID", objCnn,
                             New MySqlParameter("@BeginDate", BeginDate), New MySqlParameter("@EndDate", BeginDate.AddMonths(1)),
                             New MySqlParameter("@ShopID", ShopID))
        End Sub
    End Class
End Namespace
