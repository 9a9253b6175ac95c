''' <summary>
''' Standard cost of materials for a shop and month.
''' </summary>
Public Class CostClass

    ''' <summary>
    ''' Drops and fills TableName with one row per material that has costed movement or an opening
    ''' price in the month. TotalPrice and TotalAmount sum ProductNetPrice and UnitSmallAmount times
    ''' MovementInStock over approved documents whose type has CalculateStandardProfitLoss = 1.
    ''' BeginningPricePerUnit is the price in the approved type 10 opening document of the month.
    ''' </summary>
    Public Sub MaterialStdCost(ByVal TableName As String, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection)
        Dim sql As String = "DROP TABLE IF EXISTS " & TableName & ";" & _
        "CREATE TEMPORARY TABLE " & TableName & " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), PRIMARY KEY (MaterialID));" & _
        "INSERT INTO " & TableName & " (MaterialID,TotalPrice,TotalAmount) " & _
        "SELECT b.ProductID,SUM(b.ProductNetPrice*c.MovementInStock),SUM(b.UnitSmallAmount*c.MovementInStock) " & _
        "FROM Document a, DocDetail b, DocumentType c " & _
        "WHERE a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID AND a.ShopID=c.ShopID " & _
        "AND a.DocumentDate>=@FromDate AND a.DocumentDate<@ToDate AND c.LangID=1 AND c.CalculateStandardProfitLoss=1 " & _
        "AND a.DocumentStatus=2 AND a.ProductLevelID=@ShopID GROUP BY b.ProductID;" & _
        "INSERT INTO " & TableName & " (MaterialID,BeginningPricePerUnit) " & _
        "SELECT b.ProductID,b.ProductPricePerUnit FROM Document a, DocDetail b " & _
        "WHERE a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=10 AND a.DocumentStatus=2 " & _
        "AND a.DocumentDate>=@FromDate AND a.DocumentDate<@ToDate AND a.ProductLevelID=@ShopID " & _
        "ON DUPLICATE KEY UPDATE BeginningPricePerUnit=VALUES(BeginningPricePerUnit)"
        Dim fromDate As New Date(selYear, selMonth, 1)
        Using cmd As New MySqlCommand(sql, objCnn)
            cmd.Parameters.AddWithValue("@FromDate", fromDate)
            cmd.Parameters.AddWithValue("@ToDate", fromDate.AddMonths(1))
            cmd.Parameters.AddWithValue("@ShopID", ShopID)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
