''' <summary>
''' Checks InvClass's monthly stock count against the database that TestDb rebuilds for each test.
''' Most tests call Seed for shop 1 in March 2024, run a listing, approval or report, and compare
''' table columns or query rows as colon-and-pipe text. Report and numbering tests read what an
''' approval leaves behind. Every expected string rests on Seed's IDs and amounts.
''' </summary>
Public Class InvClassTests
    Inherits TestDb

    <Fact>
    Public Sub Listing_ShowsComputedAndCountedStockInOrder()
        Seed()
        Assert.True(ListMarch(False), Msg)
        ' Flour is computed as 5000 g bought minus 1000 g used, which gives 4000 against 3500
        ' counted. Sugar is 2000 against 2500. Uncounted Egg and Salt expect the recorded amount
        ' to equal the computed one.
        Assert.Equal("Egg:30.0000:30.0000|Flour:4000.0000:3500.0000|Salt:100.0000:100.0000|Sugar:2000.0000:2500.0000", _
            Text(Table, "MaterialName", "Amount", "RecordAmount"))
    End Sub

    <Fact>
    Public Sub MonthlyStockBase_ListsAndPostsOnlyTheShopsMaterials()
        Seed()
        ' Only materials 2 and 4 are linked to shop 1, so the listing, the opening document 5 and
        ' the single adjustment line in document 6 are expected to hold only Salt and Sugar.
        Exec("UPDATE ProductLevel SET ListMaterialSetByMonthlyStock=1; INSERT INTO MonthlyStockMaterial VALUES (2,1,1),(4,1,1)")
        Assert.True(ListMarch(False), Msg)
        Assert.Equal("Salt|Sugar", Text(Table, "MaterialName"))
        Assert.True(Approve(3, 2024), Msg)
        Assert.Equal("5:2|5:4|6:2", Text("select DocumentID,ProductID from DocDetail where DocumentID>=5 order by DocumentID,ProductID"))
    End Sub

    <Fact>
    Public Sub Listing_FailureIsLogged()
        ' Without Seed the listing fails, and its message must match the one row written to
        ' ErrorLog.
        Assert.False(ListMarch(False))
        Assert.StartsWith("Main Module: ", Msg)
        Assert.Equal(Msg, Text("select ErrorMessage from ErrorLog"))
    End Sub

    <Fact>
    Public Sub Approval_PostsCountOpeningAndAdjustmentDocuments()
        Seed()
        Assert.True(Approve(3, 2024, False), Msg)
        ' Document 4 is expected to become status 2. Document 5 is the type 10 opening for April,
        ' dated 2024-04-01. Documents 6 (type 23) and 7 (type 22) are dated the last day of March.
        Assert.Equal("4:7:3:2024:2024-03-31:2|5:10:4:2024:2024-04-01:2|6:23:3:2024:2024-03-31:2|7:22:3:2024:2024-03-31:2", _
            Text("select DocumentID,DocumentTypeID,DocumentMonth,DocumentYear,DATE_FORMAT(DocumentDate,'%Y-%m-%d'),DocumentStatus from Document where DocumentID>=4 order by DocumentID"))
        ' Flour's 3500 counted against 4000 computed gives 500 on document 6, and Sugar's 2500
        ' against 2000 gives 500 on document 7. ProductAmount is in large units: 3500 g at 1000
        ' per kg is 3.5.
        Assert.Equal("4:1:3500.0000:3.5000|4:2:2500.0000:2.5000|5:1:3500.0000:3.5000|5:2:2500.0000:2.5000|5:3:30.0000:30.0000|5:4:100.0000:100.0000|6:1:500.0000:0.5000|7:2:500.0000:0.5000", _
            Text("select DocumentID,ProductID,UnitSmallAmount,ProductAmount from DocDetail where DocumentID>=4 order by DocumentID,ProductID"))
        ' The count's lines in DocDetailTemp are expected to be gone after approval.
        Assert.Equal("0", Text("select count(*) from DocDetailTemp"))
    End Sub

    <Fact>
    Public Sub Approval_KeepsItsWorkTablesWhileAnotherShopIsListed()
        Seed()
        Exec("INSERT INTO ProductLevel VALUES (2,0)")
        Using locker As MySqlConnection = Cnn.Clone(), other As MySqlConnection = Cnn.Clone()
            locker.Open() : locker.ChangeDatabase("inventory_test") : other.Open() : other.ChangeDatabase("inventory_test")
            Dim lockTrx As MySqlTransaction = locker.BeginTransaction()
            ' This uncommitted Property row holds the approval when it reads Property, until
            ' lockTrx ends.
            Call New CDBUtil().sqlExecute("INSERT INTO Property VALUES (1)", locker, lockTrx)
            ' The approval builds its work tables, then waits for the Property row in its transaction.
            Dim approval = Task.Run(Function() Approve(3, 2024))
            ' The loop polls the processlist every 50 ms until the approval's read is waiting or
            ' the approval has already finished.
            Do Until New CDBUtil().List("select count(*) from information_schema.processlist where info='select * from Property'", other).Rows(0)(0) = 1 OrElse approval.IsCompleted
                Threading.Thread.Sleep(50)
            Loop
            ' Shop 2 is listed on another connection while the approval waits. Document 5 checked
            ' afterwards must still hold shop 1's four opening lines.
            Assert.True(New InvClass().MonthlyStock("", Nothing, 0, 2, 3, 2024, True, "1,1,2", 2, 6, "", other))
            ' Rolling back releases the Property row so the approval can resume.
            lockTrx.Rollback()
            Assert.True(approval.Result, Msg)
        End Using
        Assert.Equal("1:3500.0000|2:2500.0000|3:30.0000|4:100.0000", Text("select ProductID,UnitSmallAmount from DocDetail where DocumentID=5 order by ProductID"))
    End Sub

    <Fact>
    Public Sub Approval_NeedsExactlyOnePendingCount()
        Seed()
        ' February has no pending count, so the approval is refused.
        Assert.False(Approve(2, 2024))
        Assert.Equal("Cannot find monthly document for selected shop", Msg)
        ' A second status 1 type 7 document for March means two pending counts. After the refusal,
        ' no new document may exist.
        Exec("INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentStatus,ProductLevelID) VALUES (8,1,7,2024,3,1,1)")
        Assert.False(Approve(3, 2024))
        Assert.Equal("More than one monthly document founded.", Msg)
        Assert.Equal("1|2|3|4|8", Text("select DocumentID from Document order by DocumentID"))
    End Sub

    <Fact>
    Public Sub Approval_FailingStepRollsBackEveryDocument()
        Seed()
        ' Marking every material deleted makes a later step fail. All documents keep their old
        ' status.
        Exec("UPDATE Materials SET Deleted=1")
        Assert.False(Approve(3, 2024))
        Assert.StartsWith("Sub Module 2: ", Msg)
        Assert.Equal("1:2|2:2|3:2|4:1", Text("select DocumentID,DocumentStatus from Document order by DocumentID"))
    End Sub

    <Fact>
    Public Sub December_RollsOverToJanuary()
        Seed()
        ' Document 10 at 23:00 on 31 December and document 11 on 1 January sit on either side of
        ' the month boundary. The count matches the computed 700 g.
        Exec("INSERT INTO Document (DocumentID,ShopID,DocumentTypeID,DocumentYear,DocumentMonth,DocumentNumber,DocumentDate,DocumentStatus,ProductLevelID) VALUES " & _
            "(10,1,1,2024,12,1,'2024-12-31 23:00',2,1),(11,1,1,2025,1,1,'2025-01-01',2,1),(12,1,7,2024,12,1,'2024-12-31',1,1);" & _
            "INSERT INTO DocDetail (DocumentID,ShopID,DocDetailID,ProductID,ProductUnit,UnitSmallAmount,ProductNetPrice) VALUES (10,1,1,1,1,700,70),(11,1,1,1,1,900,180);" & _
            "INSERT INTO DocDetailTemp (DocumentID,ShopID,DocDetailID,ProductID,ProductUnit,UnitID,UnitName,UnitSmallAmount,ProductAmount) VALUES (12,1,1,1,1,1,'kg',700,0.7)")
        Assert.True(Approve(12, 2024), Msg)
        Assert.Equal("13:10:1:2025:1:2025-01-01", _
            Text("select DocumentID,DocumentTypeID,DocumentMonth,DocumentYear,DocumentNumber,DATE_FORMAT(DocumentDate,'%Y-%m-%d') from Document where DocumentID>12"))
        ' Only document 10 falls in December, so the price is 70 / 700 = 0.1. Document 11's 180 /
        ' 900 = 0.2 lies in January.
        Assert.Equal("700.0000:0.1000", Text("select UnitSmallAmount,ProductPricePerUnit from DocDetail where DocumentID=13 and ProductID=1"))
        Assert.True(Inv.MonthlyStockReport(Msg, Table, 1, 1, 2025, "", 0, Cnn), Msg)
        Assert.Equal("Flour", Text(Table, "MaterialName"))
    End Sub

    <Fact>
    Public Sub Report_ShowsOpeningLinesWithLastMonthsAdjustments()
        Seed()
        Assert.True(Approve(3, 2024), Msg)
        Assert.True(Inv.MonthlyStockReport(Msg, Table, 1, 4, 2024, "", 1, Cnn), Msg)
        ' Flour's -0.5 and Sugar's 0.5 carry March's adjustments in large units. Egg and Salt show
        ' ViewType 1 with no difference.
        Assert.Equal("Egg:0.0000:1|Flour:-0.5000:0|Salt:0.0000:1|Sugar:0.5000:0", Text(Table, "MaterialName", "DiffAmount", "ViewType"))
    End Sub

    <Fact>
    Public Sub Report_ViewType0KeepsOnlyCountedMaterials()
        Seed()
        Assert.True(Approve(3, 2024), Msg)
        Assert.True(Inv.MonthlyStockReport(Msg, Table, 1, 4, 2024, "", 0, Cnn), Msg)
        ' ViewType 0 leaves out materials that had no count line.
        Assert.Equal("Flour|Sugar", Text(Table, "MaterialName"))
    End Sub

    <Fact>
    Public Sub Report_NeedsAnApprovedOpeningDocument()
        Seed()
        ' No approval has run, so April has no approved opening document.
        Assert.False(Inv.MonthlyStockReport(Msg, Table, 1, 4, 2024, "", 1, Cnn))
        Assert.Equal("Cannot find approved document from database", Msg)
    End Sub

    <Fact>
    Public Sub NextDocumentIDAndNumber()
        Seed()
        ' The highest DocumentID is 4, so 5 comes next. March already has number 1, so 2 follows,
        ' and April has none, so 1.
        Assert.Equal(5, Inv.GetMaxDocumentID(1, Cnn))
        Assert.Equal(2, Inv.GetMaxDocumentNumber(1, 1, 3, 2024, Cnn))
        Assert.Equal(1, Inv.GetMaxDocumentNumber(1, 1, 4, 2024, Cnn))
        Exec("INSERT INTO Property VALUES (0); INSERT INTO Document (DocumentID,ShopID) VALUES (500007,1)")
        Assert.Equal(500008, Inv.GetMaxDocumentID(1, Cnn))
        ' Once a MaxDocumentID row holds 41, each call is expected to advance it: first 42, then
        ' 43.
        Exec("INSERT INTO MaxDocumentID VALUES (1,0,41)")
        Assert.Equal(42, Inv.GetMaxDocumentID(1, Cnn))
        Assert.Equal(43, Inv.GetMaxDocumentID(1, Cnn))
    End Sub

    <Fact>
    Public Sub MaterialOrdering_GroupsByNameThenID()
        Exec("INSERT INTO MaterialGroup (MaterialGroupID,MaterialGroupName) VALUES (1,'A'),(2,'B'),(3,'A'),(4,'B'),(5,'A'),(6,'A'),(7,'B'),(8,'A'),(9,'A'),(10,'B')")
        Inv.CreateAndInsertDataInMaterialOrderingTempTable(Cnn, 9, 2, 0, 0)
        ' Groups are expected in name order, then by ID: the A groups 1,3,5,6,8,9 come before the
        ' B groups 2,4,7,10.
        Assert.Equal("1|3|5|6|8|9|2|4|7|10", Text("select MaterialGroupID from StockMaterialGroupOrdering9 order by MaterialGroupOrdering"))
    End Sub

    <Fact>
    Public Sub CostedApproval_PricesOpeningFromPurchasesElseOpeningPrice()
        Seed()
        Assert.True(Approve(3, 2024), Msg)
        ' Flour's price is 250 / 5000 = 0.05, so 3500 × 0.05 = 175. Sugar's 100 / 2000 gives 125,
        ' and Egg's 60 / 30 = 2 gives 60. Salt had no purchase, so it takes its opening price of
        ' 3, giving 300.
        Assert.Equal("1:0.0500:175.0000|2:0.0500:125.0000|3:2.0000:60.0000|4:3.0000:300.0000", _
            Text("select ProductID,ProductPricePerUnit,ProductNetPrice from DocDetail where DocumentID=5 order by ProductID"))
    End Sub

    <Fact>
    Public Sub CostedListing_ShowsMonthsNetPriceAndAmount()
        Seed()
        Assert.True(ListMarch(True), Msg)
        ' Only the purchase is costed, so Flour shows 250 and 5000 g, not net of the 1000 g used.
        ' Salt, which appears only in the opening document, shows zero.
        Assert.Equal("Egg:60.0000:30.0000|Flour:250.0000:5000.0000|Salt:0.0000:0.0000|Sugar:100.0000:2000.0000", _
            Text(Table, "MaterialName", "NetPrice", "NetAmount"))
    End Sub

End Class
