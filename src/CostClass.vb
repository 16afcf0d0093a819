Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions

Namespace Global.CostingClass.pRoMiSeCosting

Public Class CostClass
    Dim objDB As New CDBUtil

    Public Sub MaterialStdCost(ByVal TableName As String, ByVal Month As Integer, ByVal Year As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection)
        Dim strSQLStatement As String = "select b.ProductID As MaterialID, SUM(IF(a.DocumentTypeID=10,b.UnitSmallAmount,0)) As BeginningAmount, SUM(IF(a.DocumentTypeID=10,b.ProductNetPrice,0)) As BeginningPrice, SUM(IF(a.DocumentTypeID<>10 AND e.MovementInStock>0,b.UnitSmallAmount,0)) As RecTotalAmount, SUM(IF(a.DocumentTypeID<>10 AND e.MovementInStock>0,b.ProductNetPrice,0)) As RecTotalPrice from document a inner join docdetail b ON a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID left outer join DocumentType e ON a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID AND e.LangID=1 where a.DocumentStatus=2 AND a.ProductLevelID=@ShopID AND a.DocumentMonth=@Month AND a.DocumentYear=@Year group by b.ProductID"

        ' Dropping the table first lets each call rebuild it from scratch. The table name is
        ' joined into the SQL text, so it cannot be a parameter.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TableName, objCnn)
        objDB.sqlExecute("create table " & TableName & " (MaterialID int, BeginningPricePerUnit decimal(18,4), RecTotalAmount decimal(18,4), RecTotalPrice decimal(18,4), TotalAmount decimal(18,4), TotalPrice decimal(18,4))", objCnn)
        ' Type 10 documents give the beginning. Other status 2 documents whose DocumentType has a
        ' positive MovementInStock give receipts; a missing type row makes that test NULL, so it
        ' adds 0. Example: a beginning of 10 units for 400 and receipts of 20 for 1000 give 40 per
        ' unit, 30 units and 1400. A zero beginning gives 0 per unit instead of a division error.
        objDB.sqlExecute("insert into " & TableName & " select MaterialID, IF(BeginningAmount=0,0,BeginningPrice/BeginningAmount), RecTotalAmount, RecTotalPrice, BeginningAmount+RecTotalAmount, BeginningPrice+RecTotalPrice from (" & strSQLStatement & ") std", objCnn, New MySqlParameter("@ShopID", ShopID), New MySqlParameter("@Month", Month), New MySqlParameter("@Year", Year))
    End Sub

End Class

End Namespace
