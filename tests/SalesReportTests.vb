Imports POSMySQL.GlobalFunctions
Imports QAReports

Public Class SalesReportTests
    Dim Reports As New StReports
    Dim DateTimeUtil As New MyDateTime
    ''' <summary>
    ''' The range is December 2026, so the cancelled bill 3 and the January bill 4 fall out of the
    ''' figures.
    ''' </summary>
    Dim StartDate As String = DateTimeUtil.FormatDate(1, 12, 2026)
    Dim EndDate As String = DateTimeUtil.FormatDate(1, 1, 2027)

    ' Shop 1: two paid bills in December (the first paid 0.70 short, the second by two cards), a cancelled bill, and a bill in January.
    Const Sales As String = "INSERT INTO ProductGroup VALUES (1,'F','Food'),(2,'D','Drink');" &
        "INSERT INTO ProductDept VALUES (1,1,'F1','Noodles'),(2,1,'F2','Rice'),(3,2,'D1','Coffee');" &
        "INSERT INTO Products VALUES (1,'P001','Pad Thai',1),(2,'P002','Fried Rice',2),(3,'P003','Latte',3),(4,'P004','Egg',1);" &
        "INSERT INTO PayType VALUES (1,'Cash',1,1,0),(2,'Credit Card',1,1,0);" &
        "INSERT INTO CreditCardType VALUES (1,'Visa'),(2,'Mastercard');" &
        "INSERT INTO OrderTransaction VALUES (1,1,1,1,1,8,'2026-12-05',2,1,12,2026,1,'2026-12-05 10:00:00',2,10,0.7,0),(2,1,1,1,1,8,'2026-12-06',2,2,12,2026,1,'2026-12-06 11:00:00',1,0,0,5.6)," &
        "(3,1,1,1,1,8,'2026-12-07',99,0,12,2026,1,NULL,1,0,0,0),(4,1,1,1,1,8,'2027-01-02',2,4,1,2027,1,'2027-01-02 09:00:00',1,0,0,0);" &
        "INSERT INTO OrderDetail VALUES (1,1,1,1,NULL,0,1,2),(1,1,2,3,NULL,0,1,1),(2,1,1,2,NULL,0,1,1),(4,1,1,1,NULL,0,1,5);" &
        "INSERT INTO OrderDiscountDetail VALUES (1,1,1,120,110),(1,1,2,60,60),(2,1,1,80,80),(4,1,1,300,300);" &
        "INSERT INTO PayDetail VALUES (1,1,1,NULL,NULL,NULL,NULL,180,0,0),(2,1,2,1,'4111',8,2028,50,0,0),(2,1,2,2,'5500',9,2029,35.6,0,0),(4,1,1,NULL,NULL,NULL,NULL,300,0,0)"

    <Fact>
    Public Sub ByDeptGivesDepartmentsPaymentsAndStatistics()
        Using objCnn = Db.Open(Sales)
            Dim ResultString As String = "", ResultString2 As String = ""
            ' The call fills both strings: departments and sales totals in the first, and
            ' payments, categories and statistics in the second.
            Dim dtResult As DataTable = Reports.QASaleReportByDept(True, ResultString, ResultString2, StartDate, EndDate, 1, 0, 0, "", "#cccccc", objCnn)

            ' Gross 260 = 120 + 60 + 80. Noodles, at 2 of 4 items, is 50%, and 120 of 260 is
            ' 46.15%. Each group's departments come before the group row. Total Sales 266.30 = 260
            ' + 10.70 service + 5.60 VAT − 10.00 discount.
            Assert.Equal({"Coffee|1|25.00%|60.00|23.08%", "Drink|1|25.00%|60.00|23.08%",
                          "Noodles|2|50.00%|120.00|46.15%", "Rice|1|25.00%|80.00|30.77%", "Food|3|75.00%|200.00|76.92%",
                          "Gross Sale|4|100.00%|260.00|100.00%", "Service Charge +|||10.70|", "VAT (Exclude) +|||5.60|",
                          "Discount -|||10.00|", "Total Sales|||266.30|"}, Db.Rows(ResultString))
            ' Received 265.60 = 180 + 50 + 35.60, so the difference is 265.60 − 266.30 = −0.70.
            ' Average sales per bill is 266.30 / 2 used bills = 133.15, and items per bill is 4 /
            ' 2. Total Bill 3 also counts the cancelled bill. Cash shows both as a line and as its
            ' own pay type total.
            Assert.Equal({"Payment Type|Qty|%|Amount|%",
                          "Cash|1|33.33%|180.00|67.77%", "Cash|1|33.33%|180.00|67.77%",
                          "Mastercard|1|33.33%|35.60|13.40%", "Visa|1|33.33%|50.00|18.83%", "Credit Card|2|66.67%|85.60|32.23%",
                          "Total Received|3|100.00%|265.60|100.00%", "Diff Sale & Payment|||-0.70|",
                          "Sales By Category", "Drink|1|25.00%|60.00|23.08%", "Food|3|75.00%|200.00|76.92%",
                          "Sales Statistics", "Total Bill|3|Total Item Sales|4", "Bill Used|2|Avg Sales Per Bill|133.15",
                          "Cancellation Bill|1|Avg Items Per Bill|2.00"}, Db.Rows(ResultString2))
            ' The returned table holds only the category rows.
            Assert.Equal({"Drink|1|25.00%|60.00|23.08%", "Food|3|75.00%|200.00|76.92%"}, Db.Lines(dtResult, "Name", "Qty", "QtyP", "Amount", "AmountP"))
        End Using
    End Sub

    <Fact>
    Public Sub ByDeptWithoutSalesInRangeGivesEmptyStrings()
        Using objCnn = Db.Open(Sales)
            ' The strings are preset to "x" so the asserts prove the call empties them when
            ' November has no sales.
            Dim ResultString As String = "x", ResultString2 As String = "x"
            Reports.QASaleReportByDept(True, ResultString, ResultString2, DateTimeUtil.FormatDate(1, 11, 2026), StartDate, 1, 0, 0, "", "#cccccc", objCnn)

            Assert.Equal("", ResultString)
            Assert.Equal("", ResultString2)
        End Using
    End Sub

    <Fact>
    Public Sub ByDeptOfOneBillReportsThatBillAlone()
        Using objCnn = Db.Open(Sales)
            Dim ResultString As String = "", ResultString2 As String = ""
            ' The figures are those of bill 2 alone: Fried Rice 80 plus 5.60 VAT gives 85.60.
            Reports.QASaleReportByDept(True, ResultString, ResultString2, StartDate, EndDate, 1, 2, 1, "", "#cccccc", objCnn)

            Assert.Equal({"Rice|1|100.00%|80.00|100.00%", "Food|1|100.00%|80.00|100.00%", "Gross Sale|1|100.00%|80.00|100.00%",
                          "Service Charge +|||0.00|", "VAT (Exclude) +|||5.60|", "Discount -|||0.00|", "Total Sales|||85.60|"}, Db.Rows(ResultString))
        End Using
    End Sub

    <Fact>
    Public Sub ByPLUGivesProductsWithPricePerUnitAndDepartmentSubtotals()
        ' An extra Egg line is added to bill 1. In the expected rows it is marked "*" with price
        ' and amount 0.00, yet its quantity counts in Noodles (3) and in the gross (5). Quantity
        ' shares therefore drop to fifths, while amounts stay at 260.
        Using objCnn = Db.Open(Sales, "INSERT INTO OrderDetail VALUES (1,1,3,4,NULL,-2,1,1); INSERT INTO OrderDiscountDetail VALUES (1,1,3,15,15)")
            Dim ResultString As String = "", ResultString2 As String = ""
            Dim dtResult As DataTable = Reports.QASaleReportByPLU(True, ResultString, ResultString2, StartDate, EndDate, 1, 0, 0, "", "#cccccc", objCnn)

            ' Products are grouped under their department, with a subtotal row after each. Price
            ' per unit is amount over quantity, as in Pad Thai: 120 / 2 = 60.
            Assert.Equal({"P003|Latte|60.00|1|20.00%|60.00|23.08%", "|Coffee||1|20.00%|60.00|23.08%",
                          "P001|Pad Thai|60.00|2|40.00%|120.00|46.15%", "P004|Egg*|0.00|1|20.00%|0.00|0.00%", "|Noodles||3|60.00%|120.00|46.15%",
                          "P002|Fried Rice|80.00|1|20.00%|80.00|30.77%", "|Rice||1|20.00%|80.00|30.77%",
                          "|Gross Sale||5|100.00%|260.00|100.00%", "|Service Charge +||||10.70|", "|VAT (Exclude) +||||5.60|",
                          "|Discount -||||10.00|", "|Total Sales||||266.30|"}, Db.Rows(ResultString))
            ' The returned table holds one row per department with its quantity.
            Assert.Equal({"Coffee|1", "Noodles|3", "Rice|1"}, Db.Lines(dtResult, "Name", "Qty"))
        End Using
    End Sub

End Class
