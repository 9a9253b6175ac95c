Imports MySql.Data.MySqlClient
Imports System.Text
Imports BackOfficeClass.Configuration
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports CostingClass.pRoMiSeCosting

''' <summary>
''' Monthly stock-taking: computes stock from posted documents, lists it for counting, and on
''' approval posts the opening and adjustment documents.
''' </summary>
Public Class InvClass

    ''' <summary>
    ''' objDB runs every query and statement in this class. All SQL here is built by concatenation,
    ''' and the string values from callers and from rows go through MySqlHelper.EscapeString first.
    ''' </summary>
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' The strings from CurrentDateTime and FormatDate are concatenated into SQL without
    ''' surrounding quotes, so each returned string stands in the statement as the whole date
    ''' expression.
    ''' </summary>
    Dim DateTimeUtil As New MyDateTime
    ''' <summary>
    ''' getInfo is used only to read the ProductLevel row of the shop being counted.
    ''' </summary>
    Dim getInfo As New CCategory

    ''' <summary>
    ''' ApproveTransfer 1 posts documents. Any other value only fills dtTable with the listing.
    ''' Returns False with ResponseText set on any failure.
    ''' </summary>
    Function MonthlyStock(ByRef ResponseText As String, ByRef dtTable As DataTable, _
    ByVal ApproveTransfer As Integer, ByVal ShopID As Integer, ByVal selMonth As Integer, _
    ByVal selYear As Integer, ByVal CalculateCost As Boolean, ByVal OrderBy As String, ByVal KeyID As Integer, ByVal StaffID As Integer, _
    ByVal Remark As String, ByVal objCnn As MySqlConnection) As Boolean

        ' False sends costing through CostClass.MaterialStdCost. True builds the cost tables from
        ' documents in this method.
        Dim UseNewStdCost As Boolean = False

        ' Exceptions that no inner handler catches end in the catch at the bottom, which logs the
        ' message to ErrorLog and returns False. Temp tables left behind by such a failure are
        ' dropped again when the next run recreates them, because every create is preceded by DROP
        ' TABLE IF EXISTS.
        Try
            'Prepare datetime
            Dim DocumentDateTime As String = DateTimeUtil.CurrentDateTime
            Dim sql As String
            ' OtherField holds the ORDER BY clause that is appended last to the listing query. The
            ' approval path builds no ordered query and never reads it.
            Dim OtherField As String = ""
            ' CheckColumns and CheckTable are SQL fragments spliced only into the listing query.
            ' The approval queries spell out their own cost columns and joins.
            Dim CheckColumns As String
            Dim CheckTable As String
            ' AllField collects a single multi-row INSERT for all detail lines of the type 10
            ' document, so those lines reach the database in one statement.
            Dim AllField As New StringBuilder

            'Get Order By
            Dim SelectOrder() As String = OrderBy.Split(",")
            ' These defaults use the codes of CreateAndInsertDataInMaterialOrderingTempTable.
            ' Groups and departments sort by code and materials by name, with the ID as
            ' tie-breaker at each level.
            Dim selMaterialGroup As Integer = 1
            Dim selMaterialDept As Integer = 1
            Dim selMaterial As Integer = 2

            ' OrderBy is read as comma-separated integers: group order, department order, material
            ' order, and an optional fourth flag. With fewer than three parts the defaults stay.
            ' Example: "0,2,1" ranks groups by ID, departments by name and materials by code. The
            ' parts are converted implicitly, so a non-numeric part throws into the main catch.
            If SelectOrder.Length >= 3 Then
                selMaterialGroup = SelectOrder(0)
                selMaterialDept = SelectOrder(1)
                selMaterial = SelectOrder(2)
            End If

            'Temp Table
            DropMaterialOrderingTempTable(objCnn, StaffID)
            ' The three ranking tables are dropped and rebuilt on every call, for both listing and
            ' approval. The cleanup at the end of this method does not remove them.
            CreateAndInsertDataInMaterialOrderingTempTable(objCnn, StaffID, selMaterialGroup, selMaterialDept, selMaterial)

            ' These names must match the ones built in
            ' CreateAndInsertDataInMaterialOrderingTempTable for the same StaffID.
            Dim TMP_STOCKMTRLGRP As String = "StockMaterialGroupOrdering" & StaffID.ToString
            Dim TMP_STOCKMTRLDEPT As String = "StockMaterialDeptOrdering" & StaffID.ToString
            Dim TMP_STOCKMTRL As String = "StockMaterialOrdering" & StaffID.ToString

            ' The ordering columns come from the per-staff tables joined below. A material missing
            ' from them has NULL, which MySQL sorts first.
            OtherField = " Order By MaterialGroupOrdering,MaterialDeptOrdering,MaterialOrdering"
            ' A fourth part of 1 sorts by material alone and ignores group and department order.
            If SelectOrder.Length >= 4 Then
                If SelectOrder(3) = 1 Then
                    OtherField = " Order By MaterialOrdering"
                End If
            End If

            'Get selected document
            Dim selID As Integer
            ' selID and selShopID are set only when approving, and they identify the pending count
            ' document. selShopID is that document's own ShopID. The lookup matches the ShopID
            ' argument against ProductLevelID, so the two IDs need not be equal.
            Dim selShopID As Integer

            If ApproveTransfer = 1 Then
                ' Approval needs exactly one pending (status 1) type 7 document for this shop and
                ' month. Zero or several such documents stop the run before anything is written.
                Dim dtList As DataTable = objDB.List("select DocumentID,ShopID from Document where DocumentStatus IN (1) AND ProductLevelID=" + ShopID.ToString + " AND DocumentTypeID=7 AND DocumentMonth=" & selMonth.ToString & " AND DocumentYear=" & selYear.ToString, objCnn)

                If dtList.Rows.Count = 0 Then
                    ResponseText = "Cannot find monthly document for selected shop"
                    Return False
                ElseIf dtList.Rows.Count > 1 Then
                    ResponseText = "More than one monthly document founded."
                    Return False
                Else
                    ' The later status update, the detail delete and the detail move all key on
                    ' this DocumentID and ShopID pair.
                    selID = dtList.Rows(0).Item("DocumentID")
                    selShopID = dtList.Rows(0).Item("ShopID")
                End If
            End If

            'Stock
            Dim stockMonth As Integer
            ' stockMonth and stockYear always equal the selected month and year. Only the
            ' next-month pair differs between the two branches.
            Dim stockYear As Integer
            Dim nextStockMonth As Integer
            Dim nextStockYear As Integer
            ' December rolls over to January of the next year. Example: month 12 of year Y gives
            ' next month 1 of Y + 1.
            If selMonth = 12 Then 'If Select December, need to add more 1
                stockMonth = selMonth
                stockYear = selYear
                nextStockMonth = 1
                nextStockYear = selYear + 1
            Else
                ' Example: month 5 of year Y gives next month 6 of the same year, so the window
                ' runs from day 1 of month 5 to day 1 of month 6.
                stockMonth = selMonth
                stockYear = selYear
                nextStockMonth = selMonth + 1
                nextStockYear = selYear
            End If
            ' The stock window is half-open, from the first of the month up to but not including
            ' the first of the next month. Documents timed on the last day are included, and none
            ' from the next month.
            Dim stringMonthlyStock As String = DateTimeUtil.FormatDate(1, stockMonth, stockYear)
            Dim stringNextMonthlyStock As String = DateTimeUtil.FormatDate(1, nextStockMonth, nextStockYear)

            ' Later steps read Rows(0) of this table without checking the count, so the shop needs
            ' a ProductLevel row. Without one the index throws and the main catch returns False.
            Dim dtProductLevel As DataTable = getInfo.GetProductLevel(ShopID, objCnn)

            ' Create Temp Table Monthly Standard Cose with new 30 day cost
            If CalculateCost Or ApproveTransfer = 1 Then
                ' Costs are needed on this path for one of two reasons. Either the listing asked
                ' for them, or this is an approval, where the type 10 detail prices are derived
                ' from the cost table even if CalculateCost is False.
                If UseNewStdCost = True Then '@# Get 30 Cost
                    'Check New Field
                    Dim dtDesc As DataTable = objDB.List("describe ProductLevel", objCnn)
                    Dim foundCT As Boolean = False
                    Dim i As Integer
                    For i = 0 To dtDesc.Rows.Count - 1
                        If dtDesc.Rows(i).Item("Field") = "CalculateCostType" Then
                            foundCT = True
                        End If
                    Next
                    If foundCT = True Then
                        If dtProductLevel.Rows(0).Item("CalculateCostType") > 0 Then
                        End If
                    End If

                    ' An approval of the previous month writes its type 10 document dated the
                    ' first of this month. Its ProductPricePerUnit values are read here as
                    ' beginning prices per material.
                    sql = "select b.ProductID AS MaterialID,b.ProductPricePerUnit " & _
                    "from document a, docdetail b, documenttype c where a.documentid=b.documentid " & _
                    "and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid " & _
                    "and c.langid=1 and c.calculatestandardprofitloss=1 " & _
                    "and a.documenttypeid=10 and a.documentstatus=2 " & _
                    "and  MONTH(a.documentdate) = " & selMonth.ToString & " " & _
                    "AND YEAR(a.documentdate) = " & selYear.ToString & " " & _
                    "and a.productlevelid=" & ShopID.ToString
                    'Create temp Begin Stock
                    objDB.sqlExecute("Drop Table If Exists DummyMaterialCost_Begin", objCnn)
                    ' MaterialID is the primary key, so two type 10 lines for the same material in
                    ' the month would violate the key on the insert that follows.
                    objDB.sqlExecute("create temporary table if not exists DummyMaterialCost_Begin (MaterialID int, BeginningPricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
                    objDB.sqlExecute("insert into DummyMaterialCost_Begin " & sql, objCnn)

                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlyStandardCost_Temp", objCnn)
                    ' NetPrice and NetAmount hold signed totals of net price and small-unit amount
                    ' per material over the stock window.
                    objDB.sqlExecute("create temporary table DummyMonthlyStandardCost_Temp (MaterialID int, NetPrice decimal(18,4), NetAmount decimal(18,4), PRIMARY KEY  (MaterialID) )", objCnn)

                    ' Only document types flagged CalculateStandardProfitLoss feed the cost
                    ' totals.
                    sql = "SELECT b.ProductID As MaterialID,SUM(b.ProductNetPrice*c.MovementInStock) AS NetPrice ,SUM(b.UnitSmallAmount*c.MovementInStock) AS NetAmount " & _
                    " FROM Document a, DocDetail b, DocumentType c " & _
                    "WHERE a.DocumentID=b.DocumentID " & _
                    " AND a.ShopID=b.ShopID " & _
                    " AND a.DocumentTypeID=c.DocumentTypeID " & _
                    " AND a.ShopID=c.ShopID " & _
                    " AND a.DocumentDate>=" & stringMonthlyStock & _
                    " AND a.DocumentDate<" & stringNextMonthlyStock & _
                    " AND c.LangID=1" & _
                    " AND c.CalculateStandardProfitLoss=1" & _
                    " AND a.DocumentStatus=2" & _
                    " AND a.ProductLevelID=" & ShopID.ToString & _
                    " GROUP BY b.ProductID"
                    ' INSERT ... SELECT fills the listed columns by position, so the select list
                    ' must keep MaterialID, NetPrice, NetAmount in this order.
                    objDB.sqlExecute("insert into DummyMonthlyStandardCost_Temp (MaterialID,NetPrice,NetAmount) " & sql, objCnn)

                    ' Then Select
                    CheckColumns = _
                    ", IF(e.NetPrice is NULL,0,e.NetPrice) AS NetPrice, IF(e.NetAmount is NULL,0,e.NetAmount) AS NetAmount"
                    CheckTable = _
                    " left outer join DummyMonthlyStandardCost_Temp e ON a.MaterialID=e.MaterialID"
                Else '@# Get 50 Cost
                    ' MaterialStdCost receives the table name along with the month, year and shop.
                    ' The joins in this method and the cleanup at the end use the same literal
                    ' name, so renaming the table means changing every one of them.
                    Dim stdc As CostClass = New CostClass
                    ' The listing and approval queries read TotalPrice, TotalAmount and
                    ' BeginningPricePerUnit from the table this call fills.
                    stdc.MaterialStdCost("DummyMonthlyStandardCost_Temp", selMonth, selYear, ShopID, objCnn)
                    ' Then Select
                    CheckColumns = _
                    ", IF(e.TotalPrice is NULL,0,e.TotalPrice) AS NetPrice, IF(e.TotalAmount is NULL,0,e.TotalAmount) AS NetAmount"
                    ' The left outer join keeps materials that have no cost row. The IF wrappers
                    ' in CheckColumns turn their missing totals into 0.
                    CheckTable = _
                    " left outer join DummyMonthlyStandardCost_Temp e ON a.MaterialID=e.MaterialID"
                End If
            Else
                ' Without cost calculation the listing shows 0 for NetPrice and NetAmount.
                CheckColumns = _
                ", 0 As NetPrice, 0 As NetAmount"
                ' With CheckTable empty the listing query has no alias e, which is why
                ' CheckColumns uses constants here instead of columns.
                CheckTable = ""
            End If

            'Extra Recheck
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlyStock_Temp", objCnn)
            ' The GROUP BY in the insert below yields one row per ProductID, which matches this
            ' primary key.
            objDB.sqlExecute("create temporary table DummyMonthlyStock_Temp (MaterialID int, Amount decimal(18,4), PRIMARY KEY  (MaterialID) )", objCnn)

            ' This is the computed stock per material. It sums small-unit amounts of status 2
            ' documents in the window, each multiplied by its document type's MovementInStock.
            sql = "SELECT b.ProductID As MaterialID,SUM(b.UnitSmallAmount*c.MovementInStock) AS Amount " & _
            " FROM Document a, DocDetail b, DocumentType c " & _
            "WHERE a.DocumentID=b.DocumentID " & _
            " AND a.ShopID=b.ShopID " & _
            " AND a.DocumentTypeID=c.DocumentTypeID " & _
            " AND a.ShopID=c.ShopID " & _
            " AND a.DocumentDate>=" & stringMonthlyStock & _
            " AND a.DocumentDate<" & stringNextMonthlyStock & _
            " AND c.LangID=1" & _
            " AND a.DocumentStatus=2" & _
            " AND a.ProductLevelID=" & ShopID.ToString & _
            " GROUP BY b.ProductID"

            ' Example: one document type with MovementInStock 1 and a line of 30, and another with
            ' -1 and a line of 12, give Amount 18. A material with no posted line in the window
            ' gets no row and shows Amount 0 later. Columns are filled by position.
            objDB.sqlExecute("insert into DummyMonthlyStock_Temp (MaterialID,Amount) " & sql, objCnn)

            'Create a temp table for Monthly Stock Doc
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocMonthlyStock_Temp", objCnn)
            ' The primary key allows one count line per material, so a count document with two
            ' lines for the same material violates it on insert. UnitRatio receives the
            ' UnitSmallRatio of the line's unit pair.
            objDB.sqlExecute("create temporary table DummyDocMonthlyStock_Temp (MaterialID int, RecordAmount decimal(18,4), ProductAmount decimal(18,4), UnitID int, UnitName varchar(100), ProductUnit int, UnitRatio decimal(18,4), PRIMARY KEY  (MaterialID) )", objCnn)

            ' These are the lines of the pending (status 1) count document, read from
            ' DocDetailTemp. A line drops out when UnitRatio has no row for its ProductUnit and
            ' UnitID pair.
            sql = "select b.ProductID As MaterialID, b.UnitSmallAmount As RecordAmount, b.ProductAmount, b.UnitID, b.UnitName, b.ProductUnit, c.UnitSmallRatio " & _
            "from Document a, DocDetailTemp b, UnitRatio c " & _
            "where a.DocumentID=b.DocumentID " & _
            "AND a.ShopID=b.ShopID " & _
            "AND b.ProductUnit=c.UnitSmallID " & _
            "AND b.UnitID=c.UnitLargeID " & _
            "AND a.DocumentTypeID=7 " & _
            "AND a.DocumentStatus=1 " & _
            "AND a.ProductLevelID=" & ShopID.ToString & _
            " AND a.DocumentMonth=" & selMonth.ToString & _
            " AND a.DocumentYear=" & selYear.ToString

            ' Columns are filled by position, so UnitSmallRatio lands in UnitRatio. The lines come
            ' from DocDetailTemp because the count is still pending; the approval moves them into
            ' DocDetail later.
            objDB.sqlExecute("insert into DummyDocMonthlyStock_Temp (MaterialID,RecordAmount,ProductAmount,UnitID,UnitName,ProductUnit,UnitRatio) " & sql, objCnn)

            If ApproveTransfer = 1 Then
                ' This is the last day of the selected month, such as 29 for February in a leap
                ' year. Adjustment documents and the approved count document get this date.
                Dim selDateFormat As String = DateTimeUtil.FormatDate(Date.DaysInMonth(selYear, selMonth), selMonth, selYear)
                ' calculate result
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlyStockTransfer_Temp", objCnn)
                ' Holds one row per listed material. Each row combines the computed Amount, the
                ' counted RecordAmount with its unit, and the cost figures used for PricePerUnit
                ' and for the adjustment documents.
                objDB.sqlExecute("create temporary table DummyMonthlyStockTransfer_Temp (MaterialID int, UnitSmallID int, UnitSmallName varchar(100), NetPrice decimal(18,4), NetAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), Amount decimal(18,4), RecordAmount decimal(18,4), ProductAmount decimal(18,4), UnitID int, UnitName varchar(100), ProductUnit int, UnitRatio decimal(18,4), PRIMARY KEY  (MaterialID) )", objCnn)
                If UseNewStdCost = True Then '@# 30 Cost
                    ' ListMaterialSetByMonthlyStock is read from the first ProductLevel row
                    ' returned for ShopID.
                    If (dtProductLevel.Rows(0).Item("ListMaterialSetByMonthlyStock") = 1) Then 'Monthly Stock Base
                        sql = "select a.MaterialID,a.UnitSmallID, u.UnitSmallName, bg.BeginningPricePerUnit, " & _
                        "IF(e.NetPrice is NULL,0,e.NetPrice) AS NetPrice, " & _
                        " IF(e.NetAmount is NULL,0,e.NetAmount) AS NetAmount, " & _
                        "IF(c.Amount is NULL,0,c.Amount) As Amount, " & _
                        " IF(d.RecordAmount is NULL, IF(c.Amount < 0,0,IF(c.Amount is NULL,0,c.Amount)), d.RecordAmount) As RecordAmount, " & _
                        " IF(d.ProductAmount is NULL,IF(c.Amount < 0,0,IF(c.Amount is NULL,0,c.Amount)),d.ProductAmount) AS ProductAmount, " & _
                        " IF(d.UnitID is NULL,a.UnitSmallID,d.UnitID) AS UnitID,IF(d.UnitName is NULL,u.UnitSmallName,d.UnitName) AS UnitName, " & _
                        " IF(d.ProductUnit is NULL,a.UnitSmallID,d.ProductUnit) AS ProductUnit,IF(d.UnitRatio is NULL,1,d.UnitRatio) AS UnitRatio " & _
                        " from Materials a inner join MonthlyStockMaterial b ON a.MaterialID=b.MaterialID AND b.ShopID=b.ProductLevelID AND b.ProductLevelID=" & ShopID.ToString & _
                        " left outer join DummyMonthlyStock_Temp c ON a.MaterialID=c.MaterialID" & _
                        " left outer join DummyDocMonthlyStock_Temp d ON a.MaterialID=d.MaterialID " & _
                        " left outer join DummyMonthlyStandardCost_Temp e ON a.MaterialID=e.MaterialID" & _
                        " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID " & _
                        " left outer join DummyMaterialCost_Begin bg ON a.MaterialID=bg.MaterialID" & _
                        " where a.Deleted=0 HAVING u.UnitSmallName is not NULL"
                    Else 'Original Material List Base
                        sql = "select a.MaterialID,a.UnitSmallID, u.UnitSmallName, bg.BeginningPricePerUnit, " & _
                        "IF(e.NetPrice is NULL,0,e.NetPrice) AS NetPrice, " & _
                        " IF(e.NetAmount is NULL,0,e.NetAmount) AS NetAmount, " & _
                        "IF(c.Amount is NULL,0,c.Amount) As Amount, " & _
                        " IF(d.RecordAmount is NULL, IF(c.Amount < 0,0,IF(c.Amount is NULL,0,c.Amount)), d.RecordAmount) As RecordAmount, " & _
                        " IF(d.ProductAmount is NULL,IF(c.Amount < 0,0,IF(c.Amount is NULL,0,c.Amount)),d.ProductAmount) AS ProductAmount, " & _
                        " IF(d.UnitID is NULL,a.UnitSmallID,d.UnitID) AS UnitID,IF(d.UnitName is NULL,u.UnitSmallName,d.UnitName) AS UnitName, " & _
                        " IF(d.ProductUnit is NULL,a.UnitSmallID,d.ProductUnit) AS ProductUnit,IF(d.UnitRatio is NULL,1,d.UnitRatio) AS UnitRatio " & _
                        " from Materials a left outer join DummyMonthlyStock_Temp c ON a.MaterialID=c.MaterialID " & _
                        " left outer join DummyDocMonthlyStock_Temp d ON a.MaterialID=d.MaterialID " & _
                         " left outer join DummyMonthlyStandardCost_Temp e ON a.MaterialID=e.MaterialID " & _
                        " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID" & _
                         " left outer join DummyMaterialCost_Begin bg ON a.MaterialID=bg.MaterialID" & _
                        " where a.Deleted=0 HAVING u.UnitSmallName is not NULL"
                    End If
                Else '@# 50 Cost
                    ' Both cost branches return the same columns and differ only in the material
                    ' set. With the flag at 1, only materials assigned to the shop in
                    ' MonthlyStockMaterial are used, through a row whose ShopID equals its
                    ' ProductLevelID. Otherwise every non-deleted material is used.
                    If (dtProductLevel.Rows(0).Item("ListMaterialSetByMonthlyStock") = 1) Then 'Monthly Stock Base
                        ' In this branch BeginningPricePerUnit is taken from the standard cost
                        ' table, not from DummyMaterialCost_Begin.
                        sql = "select a.MaterialID,a.UnitSmallID, u.UnitSmallName, e.BeginningPricePerUnit, " & _
                        "IF(e.TotalPrice is NULL,0,e.TotalPrice) AS NetPrice, " & _
                        " IF(e.TotalAmount is NULL,0,e.TotalAmount) AS NetAmount, " & _
                        "IF(c.Amount is NULL,0,c.Amount) As Amount, " & _
                        " IF(d.RecordAmount is NULL, IF(c.Amount < 0,0,IF(c.Amount is NULL,0,c.Amount)), d.RecordAmount) As RecordAmount, " & _
                        " IF(d.ProductAmount is NULL,IF(c.Amount < 0,0,IF(c.Amount is NULL,0,c.Amount)),d.ProductAmount) AS ProductAmount, " & _
                        " IF(d.UnitID is NULL,a.UnitSmallID,d.UnitID) AS UnitID,IF(d.UnitName is NULL,u.UnitSmallName,d.UnitName) AS UnitName, " & _
                        " IF(d.ProductUnit is NULL,a.UnitSmallID,d.ProductUnit) AS ProductUnit,IF(d.UnitRatio is NULL,1,d.UnitRatio) AS UnitRatio " & _
                        " from Materials a inner join MonthlyStockMaterial b ON a.MaterialID=b.MaterialID AND b.ShopID=b.ProductLevelID AND b.ProductLevelID=" & ShopID.ToString & _
                        " left outer join DummyMonthlyStock_Temp c ON a.MaterialID=c.MaterialID" & _
                        " left outer join DummyDocMonthlyStock_Temp d ON a.MaterialID=d.MaterialID " & _
                         " left outer join DummyMonthlyStandardCost_Temp e ON a.MaterialID=e.MaterialID" & _
                        " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID" & _
                        " where a.Deleted=0 HAVING u.UnitSmallName is not NULL"
                    Else 'Original Material List Base
                        ' For a material without a count line, RecordAmount and ProductAmount
                        ' default to the computed Amount floored at 0, the unit defaults to the
                        ' small unit and UnitRatio to 1. Example: Amount 8 gives RecordAmount 8,
                        ' and Amount -5 gives 0. HAVING drops materials whose small unit has no
                        ' UnitSmall row, so they get neither opening nor adjustment lines.
                        sql = "select a.MaterialID,a.UnitSmallID, u.UnitSmallName, e.BeginningPricePerUnit, " & _
                        "IF(e.TotalPrice is NULL,0,e.TotalPrice) AS NetPrice, " & _
                        " IF(e.TotalAmount is NULL,0,e.TotalAmount) AS NetAmount, " & _
                        "IF(c.Amount is NULL,0,c.Amount) As Amount, " & _
                        " IF(d.RecordAmount is NULL, IF(c.Amount < 0,0,IF(c.Amount is NULL,0,c.Amount)), d.RecordAmount) As RecordAmount, " & _
                        " IF(d.ProductAmount is NULL,IF(c.Amount < 0,0,IF(c.Amount is NULL,0,c.Amount)),d.ProductAmount) AS ProductAmount, " & _
                        " IF(d.UnitID is NULL,a.UnitSmallID,d.UnitID) AS UnitID,IF(d.UnitName is NULL,u.UnitSmallName,d.UnitName) AS UnitName, " & _
                        " IF(d.ProductUnit is NULL,a.UnitSmallID,d.ProductUnit) AS ProductUnit,IF(d.UnitRatio is NULL,1,d.UnitRatio) AS UnitRatio " & _
                        " from Materials a left outer join DummyMonthlyStock_Temp c ON a.MaterialID=c.MaterialID " & _
                        " left outer join DummyDocMonthlyStock_Temp d ON a.MaterialID=d.MaterialID " & _
                         " left outer join DummyMonthlyStandardCost_Temp e ON a.MaterialID=e.MaterialID " & _
                        " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID" & _
                        " where a.Deleted=0 HAVING u.UnitSmallName is not NULL"
                    End If
                End If
                ' INSERT ... SELECT maps by position, not by alias. All four select lists above
                ' must keep exactly this column order.
                objDB.sqlExecute("insert into DummyMonthlyStockTransfer_Temp (MaterialID,UnitSmallID,UnitSmallName,BeginningPricePerUnit,NetPrice,NetAmount, Amount,RecordAmount,ProductAmount,UnitID,UnitName,ProductUnit,UnitRatio) " & sql, objCnn)
                Dim dtTemp As DataTable
                'Create Doc here

                Dim docTrx As MySqlTransaction
                ' docID and docNumber are reused for up to three new documents. Each is fetched
                ' again inside the transaction just before its own insert.
                Dim docID As Integer
                Dim docNumber As Integer

                Dim i As Integer

                ' Each sub-module catch below rolls back and returns with the failing SQL in
                ' ResponseText. This outer catch therefore sees only steps without their own
                ' handler, such as the ID and number lookups and the detail deletes.
                Try
                    ' Every step from here to Commit runs on docTrx, including ID and number
                    ' lookups. Any failing step rolls back all documents written by this approval.
                    docTrx = objCnn.BeginTransaction(IsolationLevel.Serializable)

                    'Stock Minus-Add Document
                    docID = GetMaxDocumentID(KeyID, objCnn, docTrx)
                    '  DocumentTypeID = 10
                    docNumber = GetMaxDocumentNumber(KeyID, 10, nextStockMonth, nextStockYear, objCnn, docTrx)
                    ' DocumentIDRef points back to the count document being approved. DocumentID
                    ' and DocumentNumber come from KeyID, while ProductLevelID is the shop being
                    ' counted.
                    sql = "INSERT INTO Document (DocumentID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, InputBy, UpdateBy, ApproveBy, DocumentStatus, DocumentIDRef,DocIDRefShopID, ProductLevelID, Remark, ShopID, InsertDate, UpdateDate) VALUES (" & docID.ToString & ", 10, " & nextStockYear.ToString & ", " & nextStockMonth.ToString & ", " & docNumber.ToString & ", " & stringNextMonthlyStock & ", " & StaffID.ToString & ", " & StaffID.ToString & ", " & StaffID.ToString & ", 2, " & selID.ToString & "," & ShopID.ToString & ", " & ShopID.ToString & ", '" & MySqlHelper.EscapeString(Remark) & "', " & KeyID.ToString & ", " & DocumentDateTime & "," & DocumentDateTime & ")"
                    ' The opening document is filed under the next month and numbered in that
                    ' month's type 10 sequence. It is dated the first of that month and written
                    ' directly with status 2. Example: approving month 12 of year Y files it as
                    ' month 1 of year Y + 1, where MonthlyStockReport for that month finds it.
                    Try
                        objDB.sqlExecute(sql, objCnn, docTrx)
                    Catch ex As Exception
                        docTrx.Rollback()
                        ResponseText = "Sub Module 1: " & sql & " " & ex.ToString
                        Return False
                    End Try
                    ' Insert DocDetail 
                    AllField.Append("INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, ProductPricePerUnit, ProductNetPrice, UnitName, UnitSmallAmount, UnitID) VALUES ")

                    ' PricePerUnit is NetPrice/NetAmount when both are nonzero. Otherwise it falls
                    ' back to BeginningPricePerUnit, or 0 when that is NULL. Example: NetPrice 500
                    ' over NetAmount 20 gives 25 per small unit.
                    sql = "select *, IF(NetAmount = 0,IF(BeginningPricePerUnit is NULL,0,BeginningPricePerUnit), IF(NetPrice = 0,IF(BeginningPricePerUnit is NULL,0,BeginningPricePerUnit),NetPrice/NetAmount)) AS PricePerUnit " & _
                    " from DummyMonthlyStockTransfer_Temp"
                    ' The DocDetail insert is built from these rows. With no rows the statement
                    ' has no value list, fails, and the whole approval rolls back.
                    dtTemp = objDB.List(sql, objCnn, docTrx)
                    ' Each row becomes one value tuple. ProductAmount is written in the counted
                    ' unit, and UnitSmallAmount takes RecordAmount in small units. Example:
                    ' PricePerUnit 25 and RecordAmount 18 give ProductNetPrice 450. The detail
                    ' ShopID is KeyID, the same as the document's ShopID.
                    For i = 0 To dtTemp.Rows.Count - 1
                        ' DocDetailID starts at 1 again within each new document.
                        If i > 0 Then
                            AllField.Append(",")
                        End If
                        ' Multiply PricePerUnit with RecordAmount for ProductNetPrice
                        AllField.Append("(" & (i + 1).ToString & "," & docID.ToString & "," & KeyID.ToString & "," & dtTemp.Rows(i).Item("MaterialID").ToString & "," & dtTemp.Rows(i).Item("ProductUnit").ToString & "," & dtTemp.Rows(i).Item("ProductAmount").ToString & "," & dtTemp.Rows(i).Item("PricePerUnit").ToString & "," & (dtTemp.Rows(i).Item("PricePerUnit") * dtTemp.Rows(i).Item("RecordAmount")).ToString & ",'" & MySqlHelper.EscapeString(dtTemp.Rows(i).Item("UnitName")) & "'," & dtTemp.Rows(i).Item("RecordAmount").ToString & "," & dtTemp.Rows(i).Item("UnitID").ToString & ")")
                    Next

                    ' The full statement is kept in sql so that the catch can report exactly what
                    ' failed.
                    sql = AllField.ToString
                    Try
                        objDB.sqlExecute(sql, objCnn, docTrx)
                    Catch ex As Exception
                        docTrx.Rollback()
                        ResponseText = "Sub Module 2: " & sql & " " & ex.ToString
                        Return False
                    End Try

                    'Now Check(for input tr and undeltr)
                    dtTemp = objDB.List("select *,(Amount-RecordAmount) As DiffAmount from DummyMonthlyStockTransfer_Temp where RecordAmount<Amount", objCnn, docTrx)
                    ' These are materials counted below their computed stock, and they go into a
                    ' type 23 document. Example: Amount 30 with RecordAmount 24 gives DiffAmount
                    ' 6. Materials whose amounts match get no adjustment line. MonthlyStockReport
                    ' reads type 23 lines as reductions.
                    If dtTemp.Rows.Count > 0 Then
                        'Create Input Transfer document
                        docID = GetMaxDocumentID(KeyID, objCnn, docTrx)
                        'DocumentTypeID = 23 
                        docNumber = GetMaxDocumentNumber(KeyID, 23, selMonth, selYear, objCnn, docTrx)
                        ' Unlike the opening document, the adjustment is filed under the selected
                        ' month and numbered in its type 23 sequence. It is dated the month's last
                        ' day, so it falls inside the stock window just counted.
                        sql = "INSERT INTO Document (DocumentID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, InputBy, UpdateBy, ApproveBy, DocumentStatus, DocumentIDRef,DocIDRefShopID, ProductLevelID, Remark, ShopID, InsertDate, UpdateDate) VALUES (" & docID.ToString & ", 23, " & selYear.ToString & ", " & selMonth.ToString & ", " & docNumber.ToString & ", " & selDateFormat & ", " & StaffID.ToString & ", " & StaffID.ToString & ", " & StaffID.ToString & ", 2, " & selID.ToString & "," & ShopID.ToString & ", " & ShopID.ToString & ", '" & MySqlHelper.EscapeString(Remark) & "', " & KeyID.ToString & ", " & DocumentDateTime & "," & DocumentDateTime & ")"
                        Try
                            objDB.sqlExecute(sql, objCnn, docTrx)
                        Catch ex As Exception
                            docTrx.Rollback()
                            ResponseText = "Sub Module 3: " & sql & " " & ex.ToString
                            Return False
                        End Try
                        ' Insert DocDetail 
                        Dim AllReduceDetail As New StringBuilder
                        AllReduceDetail.Append("INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, ProductPricePerUnit, ProductNetPrice, UnitName, UnitSmallAmount, UnitID) VALUES ")
                        ' ProductUnit takes the material's small unit, while UnitID and UnitName
                        ' keep the counted unit. Uncounted materials carry UnitRatio 1, so their
                        ' ProductAmount equals DiffAmount.
                        For i = 0 To dtTemp.Rows.Count - 1
                            If i > 0 Then
                                AllReduceDetail.Append(",")
                            End If
                            ' ProductAmount is the difference converted to the counted unit:
                            ' DiffAmount 24 with UnitRatio 12 gives 2. UnitSmallAmount keeps the
                            ' 24 in small units, and both prices are written as 0.
                            AllReduceDetail.Append("(" & (i + 1).ToString & "," & docID.ToString & "," & KeyID.ToString & "," & dtTemp.Rows(i).Item("MaterialID").ToString & "," & dtTemp.Rows(i).Item("UnitSmallID").ToString & "," & (dtTemp.Rows(i).Item("DiffAmount") / dtTemp.Rows(i).Item("UnitRatio")).ToString & ",0,0,'" & MySqlHelper.EscapeString(dtTemp.Rows(i).Item("UnitName")) & "'," & dtTemp.Rows(i).Item("DiffAmount").ToString & "," & dtTemp.Rows(i).Item("UnitID").ToString & ")")
                        Next
                        sql = AllReduceDetail.ToString
                        Try
                            objDB.sqlExecute(sql, objCnn, docTrx)
                        Catch ex As Exception
                            docTrx.Rollback()
                            ResponseText = "Sub Module 4: " & sql & " " & ex.ToString
                            Return False
                        End Try
                    End If

                    'Now Check(for input ut and undelut)
                    dtTemp = objDB.List("select *,(RecordAmount-Amount) As DiffAmount from DummyMonthlyStockTransfer_Temp where RecordAmount>Amount", objCnn, docTrx)
                    ' These are materials counted above their computed stock, and they go into a
                    ' type 22 document. Example: an uncounted material with Amount -5 gets
                    ' RecordAmount 0, so DiffAmount is 5 and the adjustment brings it back to
                    ' zero.
                    If dtTemp.Rows.Count > 0 Then
                        'Create Input Transfer document
                        docID = GetMaxDocumentID(KeyID, objCnn, docTrx)
                        'DocumentTypeID = 22
                        docNumber = GetMaxDocumentNumber(KeyID, 22, selMonth, selYear, objCnn, docTrx)
                        ' The same date, month and status rules as the reduction document apply,
                        ' but with type 22 and its own number sequence.
                        sql = "INSERT INTO Document (DocumentID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, InputBy, UpdateBy, ApproveBy, DocumentStatus, DocumentIDRef,DocIDRefShopID, ProductLevelID, Remark, ShopID, InsertDate, UpdateDate) VALUES (" & docID.ToString & ", 22, " & selYear.ToString & ", " & selMonth.ToString & ", " & docNumber.ToString & ", " & selDateFormat & ", " & StaffID.ToString & ", " & StaffID.ToString & ", " & StaffID.ToString & ", 2, " & selID.ToString & "," & ShopID.ToString & ", " & ShopID.ToString & ", '" & MySqlHelper.EscapeString(Remark) & "', " & KeyID.ToString & ", " & DocumentDateTime & "," & DocumentDateTime & ")"
                        Try
                            objDB.sqlExecute(sql, objCnn, docTrx)
                        Catch ex As Exception
                            docTrx.Rollback()
                            ResponseText = "Sub Module 5: " & sql & " " & ex.ToString
                            Return False
                        End Try
                        ' Insert DocDetail 
                        Dim AllAddDetail As New StringBuilder
                        AllAddDetail.Append("INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, ProductAmount, ProductPricePerUnit, ProductNetPrice, UnitName, UnitSmallAmount, UnitID) VALUES ")
                        ' The tuple layout matches the reduction loop. DiffAmount is positive here
                        ' too, and the direction comes from the document type, which
                        ' MonthlyStockReport reads as additions.
                        For i = 0 To dtTemp.Rows.Count - 1
                            If i > 0 Then
                                AllAddDetail.Append(",")
                            End If
                            AllAddDetail.Append("(" & (i + 1).ToString & "," & docID.ToString & "," & KeyID.ToString & "," & dtTemp.Rows(i).Item("MaterialID").ToString & "," & dtTemp.Rows(i).Item("UnitSmallID").ToString & "," & (dtTemp.Rows(i).Item("DiffAmount") / dtTemp.Rows(i).Item("UnitRatio")).ToString & ",0,0,'" & MySqlHelper.EscapeString(dtTemp.Rows(i).Item("UnitName")) & "'," & dtTemp.Rows(i).Item("DiffAmount").ToString & "," & dtTemp.Rows(i).Item("UnitID").ToString & ")")
                        Next
                        sql = AllAddDetail.ToString
                        Try
                            objDB.sqlExecute(sql, objCnn, docTrx)
                        Catch ex As Exception
                            docTrx.Rollback()
                            ResponseText = "Sub Module 6: " & sql & " " & ex.ToString
                            Return False
                        End Try
                    End If

                    'Update MaterialDocument status
                    sql = "UPDATE Document SET " & _
                    "DocumentStatus=2 , " & _
                    "UpdateBy=" & StaffID.ToString & ", " & _
                    "UpdateDate = " & DocumentDateTime & ", " & _
                    "Remark='" & MySqlHelper.EscapeString(Remark) & "', " & _
                    "DocumentDate= " & selDateFormat & _
                    " WHERE DocumentID = " & selID.ToString & _
                    " AND ShopID = " & selShopID.ToString
                    ' The count document moves from pending 1 to approved 2 and is redated to the
                    ' month's last day. Because it is no longer pending, a second approval of the
                    ' same month finds no document and stops early.
                    Try
                        objDB.sqlExecute(sql, objCnn, docTrx)
                    Catch ex As Exception
                        docTrx.Rollback()
                        ResponseText = "Sub Module 7: " & sql & " " & ex.ToString
                        Return False
                    End Try

                    'Delete MaterialDocumentDetail
                    objDB.sqlExecute("delete from DocDetail where DocumentID=" & selID.ToString & " AND ShopID=" & selShopID.ToString, objCnn, docTrx)
                    'Move From MaterialDocumentDetailTemp to  MaterialDocumentDetail
                    sql = "insert into DocDetail (DocDetailID,DocumentID,ShopID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,ProductDiscountAmount,UnitName,UnitSmallAmount,UnitID,ProductNetPrice) SELECT DocDetailID,DocumentID,ShopID,ProductID,ProductUnit,ProductAmount,ProductDiscount,ProductTax,ProductPricePerUnit,ProductTaxType,ProductTaxIn,ProductDiscountAmount,UnitName,UnitSmallAmount,UnitID,ProductNetPrice FROM DocDetailTemp where DocumentID=" & selID.ToString & " AND ShopID=" & selShopID.ToString
                    ' The count document's existing DocDetail lines are deleted first, so the copy
                    ' from DocDetailTemp cannot collide on DocDetailID. The copied lines keep
                    ' their own IDs, and the temp lines are deleted afterwards. MonthlyStockReport
                    ' reads the approved count from DocDetail.
                    Try
                        objDB.sqlExecute(sql, objCnn, docTrx)
                    Catch ex As Exception
                        docTrx.Rollback()
                        ResponseText = "Sub Module 8: " & sql & " " & ex.ToString
                        Return False
                    End Try

                    'Delete MaterialDocumentDetailTemp
                    objDB.sqlExecute("delete from DocDetailTemp where DocumentID=" & selID.ToString & " AND ShopID=" & selShopID.ToString, objCnn, docTrx)

                    ' Only at this point do the new documents, the moved count lines and the
                    ' MaxDocumentID counter updates become visible together.
                    docTrx.Commit()
                Catch ex As Exception
                    ' Failures here include exceptions from the lookups and deletes that have no
                    ' handler of their own. Everything written since BeginTransaction is undone.
                    docTrx.Rollback()
                    ResponseText = "Sub Module: " & ex.ToString
                    Return False
                End Try
            Else
                'Format Stock
                sql = "select a.MaterialID,b.UnitLargeID,a.UnitSmallID,b.UnitSmallRatio,c.UnitLargeName " & _
                "from materialdocumenttypeunitsetting a, unitratio b, unitlarge c where a.UnitSmallID=b.UnitSmallID" & _
                " AND a.SelectUnitLargeID=b.UnitLargeID AND b.UnitLargeID=c.UnitLargeID" & _
                " AND a.DocumentTypeID=7 AND a.IsDefault=1"
                ' For each material, this table gives the default large unit configured for type 7
                ' documents, along with its ratio to the small unit. The listing returns these as
                ' the suggested counting unit.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyUnitSetting_Temp", objCnn)
                objDB.sqlExecute("create temporary table DummyUnitSetting_Temp (MaterialID int, UnitLargeID int, UnitSmallID int, UnitRatio decimal(18,4),UnitLargeName varchar(100), PRIMARY KEY  (MaterialID) )", objCnn)
                ' MaterialID is the key, so two default settings for one material violate it.
                ' Columns map by position, which puts UnitSmallRatio into UnitRatio.
                objDB.sqlExecute("insert into DummyUnitSetting_Temp (MaterialID,UnitLargeID,UnitSmallID,UnitRatio,UnitLargeName) " & sql, objCnn)

                ' Monthly stock base lists only materials assigned to this shop in
                ' MonthlyStockMaterial. Otherwise every non-deleted material is listed.
                If dtProductLevel.Rows(0).Item("ListMaterialSetByMonthlyStock") = 1 Then 'Monthly Stock Base

                    ' CostMaterialID and RecordMaterialID are NULL when a material had no movement
                    ' or no count line, which lets callers tell a real 0 from a missing row.
                    ' SelUnitID and SelUnitName are NULL without a default unit setting, and
                    ' UnitRatio then shows 1.
                    sql = "select mg.MaterialGroupID,mg.MaterialGroupCode,mg.MaterialGroupName,md.MaterialDeptID,md.MaterialDeptCode,md.MaterialDeptName, a.MaterialID,a.MaterialCode,a.MaterialName,a.MaterialID,a.MaterialName,a.UnitSmallID,u.UnitSmallName,b.MaterialID AS MonthlyMaterialID, c.MaterialID AS CostMaterialID, d.MaterialID AS RecordMaterialID, IF(c.Amount is NULL,0,c.Amount) As Amount, IF(d.RecordAmount is NULL, c.Amount, d.RecordAmount) As RecordAmount,x.UnitLargeID AS SelUnitID,x.UnitLargeName AS SelUnitName, IF(x.UnitRatio is NULL, 1, x.UnitRatio) AS UnitRatio,d.ProductAmount,d.UnitID,d.UnitName" & _
                    CheckColumns & _
                    " from Materials a inner join MonthlyStockMaterial b ON a.MaterialID=b.MaterialID" & _
                    " left outer join  DummyMonthlyStock_Temp c ON a.MaterialID=c.MaterialID" & _
                    " left outer join DummyDocMonthlyStock_Temp d ON a.MaterialID=d.MaterialID " & _
                    CheckTable & _
                    " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID " & _
                    " left outer join MaterialDept md ON a.MaterialDeptID = md.MaterialDeptID " & _
                    " left outer join MaterialGroup mg ON md.MaterialGroupID = mg.MaterialGroupID " & _
                    " left outer join " & TMP_STOCKMTRLGRP & " aa ON mg.MaterialGroupID=aa.MaterialGroupID " & _
                    " left outer join " & TMP_STOCKMTRLDEPT & " bb ON md.MaterialDeptID=bb.MaterialDeptID " & _
                    " left outer join " & TMP_STOCKMTRL & " cc ON a.MaterialID=cc.MaterialID " & _
                    " left outer join DummyUnitSetting_Temp x ON a.MaterialID=x.MaterialID" & _
                    " where b.ShopID=" & ShopID.ToString & _
                    " AND b.ProductLevelID=" & ShopID.ToString & _
                    " AND a.Deleted=0 " & OtherField
                Else
                    ' Here RecordAmount falls back to the computed Amount without a floor, and
                    ' stays NULL when neither exists.
                    sql = "select mg.MaterialGroupID,mg.MaterialGroupCode,mg.MaterialGroupName,md.MaterialDeptID,md.MaterialDeptCode,md.MaterialDeptName, a.MaterialID,a.MaterialCode,a.MaterialName,a.MaterialID,a.MaterialName,a.UnitSmallID,u.UnitSmallName,a.MaterialID AS MonthlyMaterialID, c.MaterialID AS CostMaterialID, d.MaterialID AS RecordMaterialID, IF(c.Amount is NULL,0,c.Amount) As Amount, " & _
                    " IF(d.RecordAmount is NULL, c.Amount, d.RecordAmount) As RecordAmount,x.UnitLargeID AS SelUnitID,x.UnitLargeName AS SelUnitName, " & _
                    " IF(x.UnitRatio is NULL, 1, x.UnitRatio) AS UnitRatio,d.ProductAmount,d.UnitID,d.UnitName" & _
                    CheckColumns & _
                    " from Materials a left outer join DummyMonthlyStock_Temp c ON a.MaterialID=c.MaterialID " & _
                    " left outer join DummyDocMonthlyStock_Temp d ON a.MaterialID=d.MaterialID " & CheckTable & _
                    " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID" & _
                    " left outer join MaterialDept md ON a.MaterialDeptID = md.MaterialDeptID " & _
                    " left outer join MaterialGroup mg ON md.MaterialGroupID = mg.MaterialGroupID " & _
                    " left outer join " & TMP_STOCKMTRLGRP & " aa ON mg.MaterialGroupID=aa.MaterialGroupID " & _
                    " left outer join " & TMP_STOCKMTRLDEPT & " bb ON md.MaterialDeptID=bb.MaterialDeptID " & _
                    " left outer join " & TMP_STOCKMTRL & " cc ON a.MaterialID=cc.MaterialID" & _
                    " left outer join DummyUnitSetting_Temp x ON a.MaterialID=x.MaterialID " & _
                    " where a.Deleted=0 " & OtherField
                End If
                ' dtTable is assigned only on this listing path. An approval run leaves the
                ' caller's table as it was passed in.
                dtTable = objDB.List(sql, objCnn)
            End If

            'Remove temp table
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlyStandardCost_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlyStock_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocMonthlyStock_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlyStockTransfer_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyUnitSetting_Temp", objCnn)
            objDB.sqlExecute("Drop Table If Exists DummyMaterialCost_Begin", objCnn)

            ' True means the listing was filled, or the approval committed, or no adjustment was
            ' needed.
            Return True

        Catch ex As Exception
            ' Only ex.Message is kept here. The sub-module messages above carry the full SQL and
            ' exception text instead.
            ResponseText = "Main Module: " & ex.Message
            ' The message is escaped before it is stored. ErrorTime is the unquoted
            ' CurrentDateTime string, as elsewhere in this class.
            objDB.sqlExecute("Insert INTO ErrorLog(ErrorTime, ErrorMessage) VALUES(" & DateTimeUtil.CurrentDateTime & ", '" & MySqlHelper.EscapeString(ResponseText) & "')", objCnn)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Next DocumentID for KeyID. A MaxDocumentID row for the shop is bumped and its new value
    ''' returned. Without such a row, the value is max DocumentID + 1 within the Property range, and
    ''' the update changes nothing. If both sources are empty, MaxID is NULL and the Integer
    ''' conversion on return throws.
    ''' </summary>
    Public Function GetMaxDocumentID(ByVal KeyID As Integer, ByVal objCnn As MySqlConnection) As Integer
        Dim dt As DataTable
        ' Only the first Property row is consulted.
        Dim dtP As DataTable = objDB.List("select * from Property", objCnn)
        ' With no Property row, IDs come from below 500000. HeadOrBranch 0 switches to 500000 and
        ' above.
        Dim docIDMargin As String = " AND DocumentID<500000"
        ' No Property row, or any HeadOrBranch other than 0, keeps the fallback range below
        ' 500000.
        If dtP.Rows.Count > 0 Then
            If dtP.Rows(0).Item("HeadOrBranch") = 0 Then
                docIDMargin = " AND DocumentID>=500000"
            End If
        End If
        ' Example: a MaxDocumentID row holding 1200 gives 1201, and the update stores 1201.
        ' Without such a row, a highest in-range DocumentID of 480 gives 481, and the update
        ' matches no row, so every call falls back to scanning Document.
        dt = objDB.List("select IF(MAX(MaxDocumentID) is NULL, (SELECT MAX(DocumentID)+1 FROM Document WHERE ShopID=" & KeyID.ToString & docIDMargin & "), MAX(MaxDocumentID)+1) AS MaxID From MaxDocumentID WHERE IsDocumentOrBatch=0 AND ShopID=" & KeyID.ToString, objCnn)
        objDB.sqlExecute("update MaxDocumentID SET MaxDocumentID=" & dt.Rows(0).Item("MaxID").ToString & " where IsDocumentOrBatch=0 AND ShopID=" & KeyID.ToString, objCnn)

        ' The value is converted to Integer on return, which throws when MaxID is NULL.
        Return dt.Rows(0).Item("MaxID")
    End Function

    ''' <summary>
    ''' Next DocumentNumber per shop, type, month and year, starting at 1 when there is none yet.
    ''' </summary>
    Public Function GetMaxDocumentNumber(ByVal KeyID As Integer, ByVal DocumentTypeID As Integer, ByVal DocumentMonth As Integer, ByVal DocumentYear As Integer, ByVal objCnn As MySqlConnection) As Integer
        Dim dt As DataTable
        ' Example: type 23 documents numbered 1 to 4 for that shop, month and year give 5. Numbers
        ' restart at 1 in every new month.
        dt = objDB.List("select IF(MAX(DocumentNumber) is NULL, 1, MAX(DocumentNumber)+1) AS MaxID From Document WHERE ShopID=" & KeyID.ToString & " AND DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentMonth=" & DocumentMonth.ToString & " AND DocumentYear=" & DocumentYear.ToString, objCnn)

        Return dt.Rows(0).Item("MaxID")
    End Function

    ''' <summary>
    ''' Same rules as the overload above, but run on objTrx. The counter update then commits or
    ''' rolls back with the documents.
    ''' </summary>
    Public Function GetMaxDocumentID(ByVal KeyID As Integer, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As Integer
        Dim dt As DataTable
        ' Both the range check and the counter update run inside objTrx.
        Dim dtP As DataTable = objDB.List("select * from Property", objCnn, objTrx)
        Dim docIDMargin As String = " AND DocumentID<500000"
        If dtP.Rows.Count > 0 Then
            If dtP.Rows(0).Item("HeadOrBranch") = 0 Then
                docIDMargin = " AND DocumentID>=500000"
            End If
        End If
        ' Inside the transaction, the counter update becomes visible to other sessions only on
        ' commit, and a rollback restores the previous value. An approval that fails therefore
        ' does not consume IDs.
        dt = objDB.List("select IF(MAX(MaxDocumentID) is NULL, (SELECT MAX(DocumentID)+1 FROM Document WHERE ShopID=" & KeyID.ToString & docIDMargin & "), MAX(MaxDocumentID)+1) AS MaxID From MaxDocumentID WHERE IsDocumentOrBatch=0 AND ShopID=" & KeyID.ToString, objCnn, objTrx)
        objDB.sqlExecute("update MaxDocumentID SET MaxDocumentID=" & dt.Rows(0).Item("MaxID").ToString & " where IsDocumentOrBatch=0 AND ShopID=" & KeyID.ToString, objCnn, objTrx)

        Return dt.Rows(0).Item("MaxID")
    End Function

    ''' <summary>
    ''' Transactional form of the overload above. Numbers taken inside objTrx see documents already
    ''' inserted in it.
    ''' </summary>
    Public Function GetMaxDocumentNumber(ByVal KeyID As Integer, ByVal DocumentTypeID As Integer, ByVal DocumentMonth As Integer, ByVal DocumentYear As Integer, ByVal objCnn As MySqlConnection, ByVal objTrx As MySqlTransaction) As Integer
        Dim dt As DataTable
        ' During one approval, each document type has its own sequence. The opening document is
        ' numbered in the next month's sequence, the adjustments in the selected month's.
        dt = objDB.List("select IF(MAX(DocumentNumber) is NULL, 1, MAX(DocumentNumber)+1) AS MaxID From Document WHERE ShopID=" & KeyID.ToString & " AND DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentMonth=" & DocumentMonth.ToString & " AND DocumentYear=" & DocumentYear.ToString, objCnn, objTrx)

        Return dt.Rows(0).Item("MaxID")
    End Function

    ''' <summary>
    ''' Lists every line of the approved type 10 document for the selected month. Each line is
    ''' joined with the previous month's addition and reduction amounts, a flag for whether the
    ''' material was counted, and fixed group, department and material ranks. It returns False with
    ''' ResponseText when no such document exists or a step throws.
    ''' </summary>
    Function MonthlyStockReport(ByRef ResponseText As String, ByRef dtTable As DataTable, _
    ByVal ShopID As Integer, ByVal selMonth As Integer, ByVal selYear As Integer, _
    ByVal OrderBy As String, ByVal ViewType As Integer, ByVal objCnn As MySqlConnection) As Boolean

        Try
            Dim sql As String
            Dim OtherField As String = ""

            ' Approving month M writes its count and adjustments under M and the opening document
            ' under M+1. The report for month M therefore reads counts and adjustments from the
            ' previous month. Example: January reads December of selYear - 1.
            Dim prevMonth As Integer
            Dim prevYear As Integer
            ' Example: month 1 of year Y reads counts and adjustments from month 12 of year Y - 1.
            ' Any other month reads the month before it in the same year.
            If selMonth = 1 Then
                prevMonth = 12
                prevYear = selYear - 1
            Else
                prevMonth = selMonth - 1
                prevYear = selYear
            End If

            Dim stringMonthlyStock As String = DateTimeUtil.FormatDate(1, selMonth, selYear)

            Dim dtTemp As DataTable
            sql = "select * from Document where DocumentTypeID=10 " & _
            "AND DocumentStatus=2 AND ProductLevelID=" & ShopID.ToString & _
            " and documentmonth=" & selMonth.ToString & " and documentyear=" & selYear.ToString
            ' The document query has no filter beyond type, status, shop, month and year. If more
            ' than one approved type 10 document matches, the lines of every one of them are
            ' listed.
            dtTemp = objDB.List(sql, objCnn)
            ' The report needs an approved type 10 document for the selected month. Without one
            ' nothing is built.
            If dtTemp.Rows.Count > 0 Then
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlyAdding_Temp", objCnn)
                ' MaterialID is the primary key of these tables, so each material may appear only
                ' once per source.
                objDB.sqlExecute("create temporary table DummyMonthlyAdding_Temp (MaterialID int, AddAmount decimal(18,4), PRIMARY KEY  (MaterialID) )", objCnn)
                sql = "select b.ProductID,b.ProductAmount from document a, docdetail b where a.DocumentID=b.DocumentID and a.ShopID=b.ShopID AND documenttypeid=22 and documentstatus=2 and ProductLevelID=" & ShopID.ToString & " and documentmonth=" & prevMonth.ToString & " and documentyear=" & prevYear.ToString
                ' ProductAmount of a type 22 or 23 line is the difference already divided by
                ' UnitRatio, so AddAmount and ReduceAmount are in the counted unit, not in small
                ' units. Columns map by position.
                objDB.sqlExecute("insert into DummyMonthlyAdding_Temp (MaterialID,AddAmount) " & sql, objCnn)

                objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlyReduce_Temp", objCnn)
                objDB.sqlExecute("create temporary table DummyMonthlyReduce_Temp (MaterialID int, ReduceAmount decimal(18,4), PRIMARY KEY  (MaterialID) ) ", objCnn)
                sql = "select b.ProductID,b.ProductAmount from document a, docdetail b where a.DocumentID=b.DocumentID and a.ShopID=b.ShopID AND documenttypeid=23 and documentstatus=2 and ProductLevelID=" & ShopID.ToString & " and documentmonth=" & prevMonth.ToString & " and documentyear=" & prevYear.ToString
                ' A material appearing on two type 23 lines in the previous month violates the
                ' primary key here.
                objDB.sqlExecute("insert into DummyMonthlyReduce_Temp (MaterialID,ReduceAmount) " & sql, objCnn)

                objDB.sqlExecute("DROP TABLE IF EXISTS DummyCountStock_Temp", objCnn)
                objDB.sqlExecute("create temporary table DummyCountStock_Temp (MaterialID int, CountAmount decimal(18,4), PRIMARY KEY  (MaterialID) ) ", objCnn)
                sql = "select b.ProductID,b.ProductAmount from document a, docdetail b where a.DocumentID=b.DocumentID and a.ShopID=b.ShopID AND documenttypeid=7 and documentstatus=2 and ProductLevelID=" & ShopID.ToString & " and documentmonth=" & prevMonth.ToString & " and documentyear=" & prevYear.ToString
                ' Only the presence of a material in this table is used, to set ViewType.
                ' CountAmount is stored but never selected.
                objDB.sqlExecute("insert into DummyCountStock_Temp (MaterialID,CountAmount) " & sql, objCnn)

                'Temp Table
                DropMaterialOrderingTempTable(objCnn, 0)
                ' StaffID 0 is used, with fixed order: group code, department code, material name.
                CreateAndInsertDataInMaterialOrderingTempTable(objCnn, 0, 1, 1, 2)

                ' A material with no rank row, such as one whose group is deleted, has NULL
                ' ordering columns and sorts first.
                OtherField = " Order By MaterialGroupOrdering,MaterialDeptOrdering,MaterialOrdering"

                'Begin:Select (AllProduct) OR (Product in transfer doc) OR (Product not in transfer doc and has count stock)
                sql = "select b.*,b.ProductID AS MaterialID,a.MaterialCode,a.MaterialName," & _
                "md.MaterialDeptID,md.MaterialDeptName,mg.MaterialGroupID,mg.MaterialGroupName "
                ' DiffAmount is positive for a type 22 line and negative for a type 23 line, and 0
                ' when the material has neither. ViewType is 1 when the material has no counted
                ' line in the previous month.
                sql = sql & ",x.AddAmount,y.ReduceAmount,IF(x.AddAmount is not NULL,x.AddAmount,IF(y.ReduceAmount is not NULL,0-y.ReduceAmount,0)) AS DiffAmount" & _
                    ", IF(z.MaterialID is NULL, 1, 0) AS ViewType" & _
                    " from document d inner join docdetail b ON d.DocumentID=b.DocumentID AND d.ShopID=b.ShopID" & _
                    " left outer join DummyMonthlyAdding_Temp x ON b.ProductID=x.MaterialID" & _
                    " left outer join DummyMonthlyReduce_Temp y ON b.ProductID=y.MaterialID" & _
                    " left outer join DummyCountStock_Temp z ON b.ProductID=z.MaterialID" & _
                    " left outer join Materials a ON b.ProductID=a.MaterialID" & _
                    " left outer join MaterialDept md ON a.MaterialDeptID=md.MaterialDeptID" & _
                    " left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID" & _
                    " left outer join StockMaterialGroupOrdering0 aa ON mg.MaterialGroupID=aa.MaterialGroupID" & _
                    " left outer join StockMaterialDeptOrdering0 bb ON md.MaterialDeptID=bb.MaterialDeptID" & _
                    " left outer join StockMaterialOrdering0 cc ON a.MaterialID=cc.MaterialID" & _
                    " where d.documenttypeid=10 and d.documentstatus=2 and d.ProductLevelID=" & ShopID.ToString & _
                    " AND d.DocumentMonth=" & selMonth.ToString & _
                    " AND d.DocumentYear=" & selYear.ToString
                ' ViewType 0 keeps only materials that were counted in the previous month. Any
                ' other value keeps every line of the type 10 document.
                If ViewType = 0 Then
                    sql &= " HAVING ViewType=0"
                End If
                ' OtherField is appended after the optional HAVING, which keeps the clause order
                ' valid.
                sql &= OtherField
                'End:Select (AllProduct) OR (Product in transfer doc) OR (Product not in transfer doc and has count stock)

                dtTable = objDB.List(sql, objCnn)
            Else
                ' dtTable is left untouched on this path.
                ResponseText = "Cannot find approved document from database"
                Return False
            End If

            'Remove temp table
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlyAdding_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlyReduce_Temp", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyCountStock_Temp", objCnn)
            Return True
        Catch ex As Exception
            ' Only the message is returned, and nothing is logged on this path.
            ResponseText = ex.Message
            Return False
        End Try
    End Function

#Region "TEMPTABLEORDERING"

    ''' <summary>
    ''' Builds three ranking tables for groups, departments and materials. The AUTO_INCREMENT column
    ''' records insertion order, starting at 1. For each level, 0 sorts by ID, 1 by code then ID,
    ''' and 2 by name then ID.
    ''' </summary>
    Function CreateAndInsertDataInMaterialOrderingTempTable(ByVal objCnn As MySqlConnection, _
    ByVal staffID As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, _
    ByVal orderMaterial As Integer)
        Dim sql As String
        Dim sqlField As String

        ' Only the values 0, 1 and 2 are handled at each level, so callers must pass one of them.
        Select Case orderGroup
            Case 0
                sqlField = " MaterialGroupID "
            Case 1
                sqlField = " MaterialGroupCode, MaterialGroupID "
            Case 2
                sqlField = " MaterialGroupName, MaterialGroupID "
        End Select

        ' The table is dropped again so the ranks restart at 1 even if
        ' DropMaterialOrderingTempTable was not called first.
        sql = "Drop Table If Exists StockMaterialGroupOrdering" & staffID & ";"
        objDB.sqlExecute(sql, objCnn)
        ' This is CREATE TABLE without TEMPORARY, so the tables outlive the session and other
        ' connections can see them. The staffID suffix keeps each staff member's rankings
        ' separate.
        sql = "Create Table If Not Exists StockMaterialGroupOrdering" & staffID & " (MaterialGroupOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialGroupID int NOT NULL); "
        objDB.sqlExecute(sql, objCnn)
        ' The index on MaterialGroupID serves the left joins that the listing and report queries
        ' make on this table.
        sql = "ALTER TABLE StockMaterialGroupOrdering" & staffID & " ADD INDEX  StockMaterialGroupOrdering" & staffID & "Index (MaterialGroupID);"
        objDB.sqlExecute(sql, objCnn)
        ' INSERT ... SELECT ... ORDER BY assigns the AUTO_INCREMENT values in select order.
        ' Example: orderGroup 1 with codes B, A, C on IDs 5, 7, 9 ranks ID 7 first, 5 second and 9
        ' third. Deleted groups get no rank.
        sql = "Insert INTO StockMaterialGroupOrdering" & staffID & "(MaterialGroupID) Select MaterialGroupID From MaterialGroup Where Deleted = 0 Order by " & sqlField
        objDB.sqlExecute(sql, objCnn)

        Select Case orderDept
            Case 0
                sqlField = " MaterialDeptID "
            Case 1
                sqlField = " MaterialDeptCode, MaterialDeptID "
            Case 2
                sqlField = " MaterialDeptName, MaterialDeptID "
        End Select

        sql = "Drop Table If Exists StockMaterialDeptOrdering" & staffID & ";"
        objDB.sqlExecute(sql, objCnn)
        sql = "Create Table If Not Exists StockMaterialDeptOrdering" & staffID & " (MaterialDeptOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialDeptID int NOT NULL); "
        objDB.sqlExecute(sql, objCnn)
        sql = "ALTER TABLE StockMaterialDeptOrdering" & staffID & " ADD INDEX  StockMaterialDeptOrdering" & staffID & "Index (MaterialDeptID);"
        objDB.sqlExecute(sql, objCnn)
        ' Departments are ranked the same way, and deleted departments get no rank row.
        sql = "Insert INTO StockMaterialDeptOrdering" & staffID & "(MaterialDeptID) Select MaterialDeptID From MaterialDept Where Deleted = 0 Order by " & sqlField
        objDB.sqlExecute(sql, objCnn)

        ' As with groups and departments, only the values 0, 1 and 2 are handled here.
        Select Case orderMaterial
            Case 0
                sqlField = " MaterialID "
            Case 1
                sqlField = " MaterialCode, MaterialID "
            Case 2
                sqlField = " MaterialName, MaterialID "
        End Select

        sql = "Drop Table If Exists StockMaterialOrdering" & staffID & ";"
        objDB.sqlExecute(sql, objCnn)
        sql = "Create Table If Not Exists StockMaterialOrdering" & staffID & " (MaterialOrdering int NOT NULL Primary Key AUTO_INCREMENT, MaterialID int NOT NULL); "
        objDB.sqlExecute(sql, objCnn)
        sql = "ALTER TABLE StockMaterialOrdering" & staffID & " ADD INDEX  StockMaterialOrdering" & staffID & "Index (MaterialID);"
        objDB.sqlExecute(sql, objCnn)
        ' Materials are ranked the same way. A deleted material has no rank, but the listing
        ' queries exclude deleted materials anyway.
        sql = "Insert INTO StockMaterialOrdering" & staffID & "(MaterialID) Select MaterialID From Materials Where Deleted = 0 Order by " & sqlField
        objDB.sqlExecute(sql, objCnn)

    End Function

    ''' <summary>
    ''' Removes the three ranking tables for one StaffID. A missing table is not an error.
    ''' </summary>
    Function DropMaterialOrderingTempTable(ByVal objCnn As MySqlConnection, _
    ByVal staffID As Integer)
        Dim sql As String

        ' All three tables are dropped, with IF EXISTS so the first call for a new staffID does
        ' not fail.
        sql = "Drop Table If Exists StockMaterialGroupOrdering" & staffID & ";"
        objDB.sqlExecute(sql, objCnn)
        sql = "Drop Table If Exists StockMaterialDeptOrdering" & staffID & ";"
        objDB.sqlExecute(sql, objCnn)
        sql = "Drop Table If Exists StockMaterialOrdering" & staffID & ";"
        objDB.sqlExecute(sql, objCnn)
    End Function

#End Region

End Class
