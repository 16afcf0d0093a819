Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions
Imports QAReports

Public Class StockReportTests
    Dim Reports As New StReports
    Dim DateTimeUtil As New MyDateTime
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' Every stock card call fills these, and the asserts after it read them.
    ''' </summary>
    Dim GetData, groupData, GroupDataL As DataTable

    ' Shop 1 in November 2026: a beginning (Rice, Pork), a receipt (Rice), a usage (Rice, Pork), an unapproved receipt,
    ' a memo that moves no stock and a receipt of Sugar; then December's beginning, a receipt on 31 December and one on 1 January.
    ' Salt has no document.
    Const Stock As String = "INSERT INTO DocumentType VALUES (10,1,0,1,'Beginning','BG',1,1),(1,1,0,1,'Receive','RO',1,1),(3,1,0,1,'Usage','US',-1,0),(5,1,0,1,'Memo','ME',0,0);" &
        "INSERT INTO DocumentTypeGroup VALUES (1,'Receive',1,1,0),(2,'Usage',-1,0,1); INSERT INTO DocumentTypeGroupValue VALUES (1,1),(2,3);" &
        "INSERT INTO MaterialGroup VALUES (1,'DRY','Dry Goods'),(2,'FRZ','Frozen'); INSERT INTO MaterialDept VALUES (1,1,'RICE'),(2,2,'MEAT');" &
        "INSERT INTO UnitSmall VALUES (1,'kg'); INSERT INTO Materials VALUES (1,'M001','Rice',1,1),(2,'M002','Pork',2,1),(3,'M003','Salt',1,1),(4,'M004','Sugar',1,1);" &
        "INSERT INTO Staffs VALUES (1,'S01','Anna','Lee'),(2,'S02','Ben','Chan'); INSERT INTO Vendors VALUES (1,1,1,'Siam Foods');" &
        "INSERT INTO Document VALUES (1,1,1,10,2,'2026-11-01',11,2026,1,NULL,NULL,NULL,NULL,1,2,'2026-11-01 08:00','2026-11-01 08:10',NULL,NULL)," &
        "(2,1,1,1,2,'2026-11-03',11,2026,2,'INV-7',1,1,1,1,2,'2026-11-03 09:00','2026-11-03 09:30',NULL,NULL),(3,1,1,3,2,'2026-11-10',11,2026,3,NULL,NULL,NULL,NULL,1,2,'2026-11-10 17:00','2026-11-10 17:05',NULL,NULL)," &
        "(4,1,1,1,1,'2026-11-12',11,2026,4,NULL,NULL,NULL,NULL,1,NULL,'2026-11-12 09:00',NULL,NULL,NULL),(5,1,1,5,2,'2026-11-15',11,2026,5,NULL,NULL,NULL,NULL,1,2,'2026-11-15 09:00','2026-11-15 09:05',NULL,NULL)," &
        "(6,1,1,1,2,'2026-11-20',11,2026,6,NULL,NULL,NULL,NULL,1,2,'2026-11-20 09:00','2026-11-20 09:05',NULL,NULL),(7,1,1,10,2,'2026-12-01',12,2026,7,NULL,NULL,NULL,NULL,1,2,'2026-12-01 08:00','2026-12-01 08:10',NULL,NULL)," &
        "(8,1,1,1,2,'2026-12-31',12,2026,8,NULL,NULL,NULL,NULL,1,2,'2026-12-31 09:00','2026-12-31 09:05',NULL,NULL),(9,1,1,1,2,'2027-01-01',1,2027,9,NULL,NULL,NULL,NULL,1,2,'2027-01-01 09:00','2027-01-01 09:05',NULL,NULL);" &
        "INSERT INTO DocDetail VALUES (1,1,1,1,10,400),(1,1,2,1,5,500),(2,1,1,1,20,1000),(3,1,1,1,6,0),(3,1,2,1,2,0),(4,1,1,1,100,9999),(5,1,1,1,3,77),(6,1,4,1,4,100),(7,1,1,1,24,960),(8,1,1,1,7,280),(9,1,1,1,9,360)"

    ''' <summary>
    ''' The helper uses shop 1 in 2026 with empty date strings and passes the month twice. The group
    ''' tables stay in the fields for later asserts.
    ''' </summary>
    Function StockCard(ByVal GroupCode As String, ByVal DeptCode As String, ByVal SelMonth As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Reports.StockCardReport(GroupCode, DeptCode, GetData, groupData, GroupDataL, 1, SelMonth, 2026, "a.MaterialCode", "", "", 1, 1, SelMonth, 2026, objCnn)
        Return GetData
    End Function

    <Fact>
    Public Sub StockCardReportGivesBeginningGroupsAndStandardCostOfTheMonth()
        Using objCnn = Db.Open(Stock)
            StockCard("", "", 11, objCnn)

            Assert.Equal({"Receive"}, Db.Lines(groupData, "GroupHeader"))
            Assert.Equal({"Usage"}, Db.Lines(GroupDataL, "GroupHeader"))
            ' Suffix 0 holds the beginning, 1 the Receive group and 2 the Usage group. Rice has a
            ' beginning of 10 for 400, received 20 for 1000 (the unapproved 100 and the memo's 3
            ' are left out), and used 6, shown as −6 net. Salt has no row, and Sugar has only its
            ' receipt.
            Assert.Equal({"M001|kg|DRY|10.0000|400.0000|20.0000|1000.0000|1|-6.0000|6.0000|0", "M002|kg|FRZ|5.0000|500.0000||||-2.0000|2.0000|0", "M004|kg|DRY|||4.0000|100.0000|1|||"},
                         Db.Lines(GetData, "MaterialCode", "UnitSmallName", "MaterialGroupCode", "NetSmallAmount0", "ProductNetPrice0", "NetSmallAmount1", "ProductNetPrice1", "CalculateStandardProfitLoss1", "NetSmallAmount2", "TotalAmount2", "CalculateStandardProfitLoss2"))
            ' Rice costs 400 / 10 = 40 per unit, with 10 + 20 = 30 units for 400 + 1000 = 1400.
            ' Pork costs 500 / 5 = 100 with no receipt. Sugar has no beginning, so it costs 0 per
            ' unit.
            Assert.Equal({"M001|40.0000|20.0000|1000.0000|30.0000|1400.0000", "M002|100.0000|0.0000|0.0000|5.0000|500.0000", "M004|0.0000|4.0000|100.0000|4.0000|100.0000"},
                         Db.Lines(GetData, "MaterialCode", "BeginningPricePerUnit", "RecTotalAmount", "RecTotalPrice", "TotalAmount", "TotalPrice"))
        End Using
    End Sub

    <Fact>
    Public Sub StockCardReportKeepsTheGroupAndDepartmentAsked()
        Using objCnn = Db.Open(Stock)
            ' The codes go in as quoted SQL literals. FRZ keeps only Pork, and the RICE department
            ' keeps Rice and Sugar.
            Assert.Equal({"M002"}, Db.Lines(StockCard("'FRZ'", "", 11, objCnn), "MaterialCode"))
            Assert.Equal({"M001", "M004"}, Db.Lines(StockCard("", "'RICE'", 11, objCnn), "MaterialCode"))
        End Using
    End Sub

    <Fact>
    Public Sub StockCardReportOfDecemberRunsToTheFirstOfJanuary()
        Using objCnn = Db.Open(Stock)
            ' December's beginning is 24, and only the 31 December receipt of 7 counts; the 1
            ' January receipt of 9 falls outside.
            Assert.Equal({"M001|24.0000|7.0000"}, Db.Lines(StockCard("", "", 12, objCnn), "MaterialCode", "NetSmallAmount0", "NetSmallAmount1"))
        End Using
    End Sub

    <Fact>
    Public Sub StockCardReportFromADayAddsTheBeginningUpFromTheBeginningMonth()
        Using objCnn = Db.Open(Stock)
            ' From 11 November, Rice's beginning is the month beginning plus the moves before that
            ' day. That gives net 10 + 20 − 6 = 24, amounts 10 + 20 + 6 = 36 and price 400 + 1000
            ' = 1400. Sugar's receipt of 4 on 20 November lands in the range.
            Reports.StockCardReport("", "", GetData, groupData, GroupDataL, 1, 11, 2026, "a.MaterialCode", DateTimeUtil.FormatDate(11, 11, 2026), DateTimeUtil.FormatDate(1, 12, 2026), 2, 11, 11, 2026, objCnn)

            Assert.Equal({"M001|24.0000|36.0000|1400.0000|", "M004||||4.0000"}, Db.Lines(GetData, "MaterialCode", "NetSmallAmount0", "TotalAmount0", "ProductNetPrice0", "NetSmallAmount1"))
        End Using
    End Sub

    <Fact>
    Public Sub StockCardReport2MarksGroupsWithoutRowsAndDropsItsWorkTables()
        Using objCnn = Db.Open(Stock)
            Reports.StockCardReport2("", "", GetData, groupData, GroupDataL, 1, 11, 2026, "a.MaterialCode", "", "", 1, 1, 11, 2026, objCnn)

            ' UseAvgCost is −1 where the material has no row in that column: Pork has no receipt,
            ' and Sugar has no beginning and no usage.
            Assert.Equal({"M001|0|0|1|-6.0000", "M002|0|-1|1|-2.0000", "M004|-1|0|-1|"}, Db.Lines(GetData, "MaterialCode", "UseAvgCost0", "UseAvgCost1", "UseAvgCost2", "NetSmallAmount2"))
            ' No work table named like dummy is left behind.
            Assert.Empty(objDB.List("show tables like 'dummy%'", objCnn).Rows)
        End Using
    End Sub

    <Fact>
    Public Sub StockCardReportOldListsEveryMaterial()
        Using objCnn = Db.Open(Stock)
            Reports.StockCardReportOld("", "", GetData, groupData, GroupDataL, 1, 11, 2026, "a.MaterialCode", "", "", 1, 1, 11, 2026, objCnn)

            ' Salt has no document but still gets a row, with empty amounts.
            Assert.Equal({"M001|10.0000|20.0000", "M002|5.0000|", "M003||", "M004||4.0000"}, Db.Lines(GetData, "MaterialCode", "NetSmallAmount0", "NetSmallAmount1"))
        End Using
    End Sub

    <Fact>
    Public Sub MaterialDocumentGivesApprovedDocumentsOfTheMaterialInRange()
        Using objCnn = Db.Open(Stock)
            ' The DataView sorts by DocumentID, so the row order is fixed before the columns are
            ' compared.
            Dim Documents = Function(DocumentTypeGroupID As Integer) Db.Lines(New DataView(Reports.MaterialDocument(1, DocumentTypeGroupID, 1, DateTimeUtil.FormatDate(1, 11, 2026), DateTimeUtil.FormatDate(1, 12, 2026), 1, objCnn), "", "DocumentID", DataViewRowState.CurrentRows).ToTable(),
                                                                    "DocumentID", "DocumentTypeName", "InputStaff", "ApproveStaff", "VendorName", "MaterialName", "UnitSmallAmount", "UnitSmallName")

            ' Group 0 gives the status 2 Rice documents in November of any type. The unapproved
            ' receipt 4 and Sugar's receipt 6 are absent, and a vendor appears only on the receipt
            ' that has one.
            Assert.Equal({"1|Beginning|Anna Lee|Ben Chan||Rice|10.0000|kg", "2|Receive|Anna Lee|Ben Chan|Siam Foods|Rice|20.0000|kg",
                          "3|Usage|Anna Lee|Ben Chan||Rice|6.0000|kg", "5|Memo|Anna Lee|Ben Chan||Rice|3.0000|kg"}, Documents(0))
            ' Group 2 keeps only the Usage type.
            Assert.Equal({"3|Usage|Anna Lee|Ben Chan||Rice|6.0000|kg"}, Documents(2))
        End Using
    End Sub

    <Fact>
    Public Sub MaterialMovementGivesTheMonthsBeginningAndTheStockMovesOfTheRange()
        Using objCnn = Db.Open(Stock)
            Dim dtTable As DataTable = Reports.MaterialMovement(1, 1, DateTimeUtil.FormatDate(5, 11, 2026), DateTimeUtil.FormatDate(1, 12, 2026), 11, 2026, 1, objCnn)

            ' From 5 November, the beginning of 1 November still comes back, but the receipt of 3
            ' November does not. The memo, which moves no stock, is left out.
            Assert.Equal({"1|Beginning|1|10.0000", "3|Usage|-1|6.0000"}, Db.Lines(dtTable, "DocumentID", "DocumentTypeName", "MovementInStock", "UnitSmallAmount"))
        End Using
    End Sub

End Class
