<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test a new database, inventory_test, made from db/schema.sql on the server that
''' INVENTORY_DB names. The tests share that database, so they run one at a time.
''' </summary>
Public MustInherit Class TestDb
    Implements IDisposable

    Protected ReadOnly Cnn As MySqlConnection
    Protected ReadOnly Inv As New InvClass
    Protected Msg As String
    Protected Table As DataTable

    Sub New()
        Dim cnnString As String = Environment.GetEnvironmentVariable("INVENTORY_DB")
        If cnnString = "" Then cnnString = "Server=127.0.0.1;Port=3307;User ID=root;Database=inventory;SslMode=None"
        Cnn = New MySqlConnection(cnnString)
        Cnn.Open()
        Exec("DROP DATABASE IF EXISTS inventory_test; CREATE DATABASE inventory_test; USE inventory_test;" & _
            IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")))
    End Sub

    ''' <summary>
    ''' Shop 1 in March 2024. Salt opens with 100 g at 3, a purchase (the only costed type) brings
    ''' Flour 5000 g for 250, Sugar 2000 g for 100 and Egg 30 pcs for 60, 1000 g of Flour is used,
    ''' and the pending count (document 4) has Flour 3.5 kg and Sugar 2.5 kg.
    ''' </summary>
    Protected Sub Seed()
        Exec("INSERT INTO ProductLevel VALUES (1,0);" & _
            "INSERT INTO DocumentType VALUES (1,1,1,1,1),(2,1,1,-1,0),(7,1,1,0,0),(10,1,1,1,0),(22,1,1,1,0),(23,1,1,-1,0);" & _
            "INSERT INTO UnitSmall VALUES (1,'g'),(2,'pc'); INSERT INTO UnitLarge VALUES (1,'kg'),(2,'pc');" & _
            "INSERT INTO UnitRatio VALUES (1,1,1000),(2,2,1);" & _
            "INSERT INTO MaterialGroup VALUES (1,'G1','Food',0); INSERT INTO MaterialDept VALUES (1,1,'D1','Dry',0);" & _
            "INSERT INTO Materials VALUES (1,1,'M1','Flour',1,0),(2,1,'M2','Sugar',1,0),(3,1,'M3','Egg',2,0),(4,1,'M4','Salt',1,0);" & _
            "INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber,DocumentDate,DocumentStatus,ProductLevelID) VALUES " & _
            "(1,1,10,2024,3,1,'2024-03-01',2,1),(2,1,1,2024,3,1,'2024-03-05',2,1),(3,1,2,2024,3,1,'2024-03-20',2,1),(4,1,7,2024,3,1,'2024-03-31',1,1);" & _
            "INSERT INTO DocDetail (DocumentID,ShopID,DocDetailID,ProductID,ProductUnit,UnitSmallAmount,ProductAmount,ProductPricePerUnit,ProductNetPrice) VALUES " & _
            "(1,1,1,4,1,100,100,3,300),(2,1,1,1,1,5000,5000,0.05,250),(2,1,2,2,1,2000,2000,0.05,100),(2,1,3,3,2,30,30,2,60),(3,1,1,1,1,1000,1000,0,0);" & _
            "INSERT INTO DocDetailTemp (DocumentID,ShopID,DocDetailID,ProductID,ProductUnit,UnitID,UnitName,UnitSmallAmount,ProductAmount) VALUES " & _
            "(4,1,1,1,1,1,'kg',3500,3.5),(4,1,2,2,1,1,'kg',2500,2.5)")
    End Sub

    Protected Function ListMarch(ByVal CalculateCost As Boolean) As Boolean
        Return Inv.MonthlyStock(Msg, Table, 0, 1, 3, 2024, CalculateCost, "1,1,2", 1, 5, "", Cnn)
    End Function

    Protected Function Approve(ByVal selMonth As Integer, ByVal selYear As Integer, Optional ByVal CalculateCost As Boolean = True) As Boolean
        Return Inv.MonthlyStock(Msg, Table, 1, 1, selMonth, selYear, CalculateCost, "1,1,2", 1, 5, "count", Cnn)
    End Function

    Protected Sub Exec(ByVal sql As String)
        Call New CDBUtil().sqlExecute(sql, Cnn)
    End Sub

    ''' <summary>
    ''' The rows of a query as "a:b|c:d".
    ''' </summary>
    Protected Function Text(ByVal sql As String) As String
        Return String.Join("|", New CDBUtil().List(sql, Cnn).Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)))
    End Function

    Protected Function Text(ByVal dt As DataTable, ByVal ParamArray columns As String()) As String
        Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", columns.Select(Function(c) r(c)))))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Cnn.Dispose()
    End Sub

End Class
