Imports POSMySQL.GlobalFunctions
Imports QAReports

''' <summary>
''' Each test starts from tables emptied and reloaded by Db.Open, then checks the payment table and
''' its HTML as text.
''' </summary>
Public Class PaymentTypeReportTests
    Dim Reports As New StReports
    Dim DateTimeUtil As New MyDateTime
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' These are December 2026 as quoted literals; the end is the first day after the range.
    ''' </summary>
    Dim StartDate As String = DateTimeUtil.FormatDate(1, 12, 2026)
    Dim EndDate As String = DateTimeUtil.FormatDate(1, 1, 2027)

    ''' <summary>
    ''' The two shops get different document headers, RC and RB, which come back as receipt prefixes
    ''' in the tests below.
    ''' </summary>
    Const Setup As String = "INSERT INTO ProductLevel VALUES (1,1),(2,1);" &
        "INSERT INTO DocumentType (DocumentTypeID,ShopID,ComputerID,LangID,DocumentTypeHeader) VALUES (8,1,0,1,'RC'),(8,2,0,1,'RB');" &
        "INSERT INTO Staffs VALUES (1,'S01','Anna','Lee'),(2,'S02','Ben','Chan');" &
        "INSERT INTO PayType VALUES (1,'Cash',1,1,0),(2,'Credit Card',1,1,0);" &
        "INSERT INTO CreditCardType VALUES (1,'Visa')"

    ' Shop 1: Anna's bills paid in cash (with a card number that cash doesn't show) and by Visa, Ben's in cash, and an unpaid bill.
    Const Sales As String = "INSERT INTO OrderTransaction VALUES (1,1,1,1,1,8,'2026-12-05',2,1,12,2026,1,'2026-12-05 10:00:00',2,10,0.7,0)," &
        "(2,1,1,1,1,8,'2026-12-05',2,2,12,2026,1,'2026-12-05 11:00:00',1,0,0,0),(3,1,1,1,1,8,'2026-12-06',2,3,12,2026,2,'2026-12-06 12:00:00',3,0,0,0)," &
        "(4,1,1,1,1,8,'2026-12-06',1,0,12,2026,2,NULL,1,0,0,0);" &
        "INSERT INTO OrderDetail VALUES (1,1,1,1,NULL,0,1,2),(2,1,1,1,NULL,0,1,1),(3,1,1,1,NULL,0,1,1),(4,1,1,1,NULL,0,1,1);" &
        "INSERT INTO OrderDiscountDetail VALUES (1,1,1,120,110),(2,1,1,80,80),(3,1,1,60,60),(4,1,1,60,60);" &
        "INSERT INTO PayDetail VALUES (1,1,1,NULL,'9999',1,2027,120.7,0,0),(2,1,2,1,'4111',8,2028,80,0,0),(3,1,1,NULL,NULL,NULL,NULL,60,0,0)"

    <Fact>
    Public Sub PaymentTypeReportGivesEachPaymentAndGenPaymentTypeReportTotalsThem()
        Using objCnn = Db.Open(Setup, Sales, "INSERT INTO Property VALUES (1,1)")
            Dim dtTable As DataTable = Reports.PaymentTypeReport(Nothing, Nothing, Nothing, 2, StartDate, EndDate, 1, 0, 0, 1, objCnn)

            ' The unpaid bill 4 is not among the expected rows. Bill 1 works out as retail 120,
            ' less discount 10, plus service charge 10.70, paid 120.70. For cash, the
            ' CreditCardType column holds the pay type name.
            Assert.Equal({"1|1|1|Cash|120.0000|10.0000|10.7000|120.7000", "2|1|2|Visa|80.0000|0.0000|0.0000|80.0000", "3|2|1|Cash|60.0000|0.0000|0.0000|60.0000"},
                         Db.Lines(dtTable, "TransactionID", "StaffID", "PayTypeID", "CreditCardType", "TotalRetailPrice", "TotalDiscount", "ServiceCharge", "TotalPay"))

            ' Rows come per staff and pay type. Each type closes with a type total and each staff
            ' with a staff total, followed by a blank row and the grand total. The grand total
            ' 260.70 is 200.70 for Anna plus 60.00 for Ben. Only the Visa line shows the card
            ' number, month and year, as 4111-8/2028; the cash bill's stored card number stays
            ' hidden.
            Dim Html As String = Reports.GenPaymentTypeReport("#eeeeee", "#cccccc", 1, 2, StartDate, EndDate, dtTable, objCnn)
            Assert.Equal({"S01:Anna Lee|Cash|RC2612000001|10:00:00|2|120.00|10.00|110.00|10.70|120.70|120.70|",
                          "|Total Cash|||2|120.00|10.00|110.00|10.70|120.70|120.70|",
                          "|Visa|RC2612000002|11:00:00|1|80.00|0.00|80.00|0.00|80.00|80.00|4111-8/2028",
                          "|Total Visa|||1|80.00|0.00|80.00|0.00|80.00|80.00|",
                          "Total Anna Lee||||3|200.00|10.00|190.00|10.70|200.70|200.70|",
                          "S02:Ben Chan|Cash|RC2612000003|12:00:00|3|60.00|0.00|60.00|0.00|60.00|60.00|",
                          "|Total Cash|||3|60.00|0.00|60.00|0.00|60.00|60.00|",
                          "Total Ben Chan||||3|60.00|0.00|60.00|0.00|60.00|60.00|",
                          "",
                          "Grand Total||||6|260.00|10.00|250.00|10.70|260.70|260.70|"}, Db.Rows(Html))
            ' Each receipt links to the bill page with computer, shop and transaction. The
            ' trailing quote checks that the ID 2 is not the start of a longer number.
            Assert.Contains("BillDetails.aspx?ComputerID=1&ShopID=1&TransactionID=2'", Html)
        End Using
    End Sub

    <Fact>
    Public Sub CardTypeTotalClosesAtStaffChangeWhenNextStaffStartsWithSameCardType()
        ' Bill 3 is moved to Visa, so Ben's first type is the same as Anna's last. The asserts
        ' show that Anna's Visa total and staff total still close before Ben's first row.
        Using objCnn = Db.Open(Setup, Sales, "INSERT INTO Property VALUES (1,1); UPDATE PayDetail SET PayTypeID=2,CreditCardType=1 WHERE TransactionID=3")
            Dim Html As String = Reports.GenPaymentTypeReport("#eeeeee", "#cccccc", 1, 2, StartDate, EndDate, Reports.PaymentTypeReport(Nothing, Nothing, Nothing, 2, StartDate, EndDate, 1, 0, 0, 1, objCnn), objCnn)

            ' Skip(2).Take(5) keeps the rows from Anna's Visa line through Ben's Visa total.
            Assert.Equal({"|Visa|RC2612000002|11:00:00|1|80.00|0.00|80.00|0.00|80.00|80.00|4111-8/2028",
                          "|Total Visa|||1|80.00|0.00|80.00|0.00|80.00|80.00|",
                          "Total Anna Lee||||3|200.00|10.00|190.00|10.70|200.70|200.70|",
                          "S02:Ben Chan|Visa|RC2612000003|12:00:00|3|60.00|0.00|60.00|0.00|60.00|60.00|",
                          "|Total Visa|||3|60.00|0.00|60.00|0.00|60.00|60.00|"}, Db.Rows(Html).Skip(2).Take(5))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiptNumberFollowsFrontSystemTypeAndRunningLength()
        Using objCnn = Db.Open(Setup, "INSERT INTO Property VALUES (1,1);" &
                "INSERT INTO OrderTransaction VALUES (1,1,5,1,2,8,'2026-12-05',2,45,12,2026,1,'2026-12-05 10:00:00',1,0,0,0);" &
                "INSERT INTO OrderDetail VALUES (1,1,1,1,NULL,0,1,1); INSERT INTO OrderDiscountDetail VALUES (1,1,1,50,50);" &
                "INSERT INTO PayDetail VALUES (1,1,1,NULL,NULL,NULL,NULL,50,0,0)")
            ' Shop 2 is asked for, the shop whose header is RB.
            Dim dtTable As DataTable = Reports.PaymentTypeReport(Nothing, Nothing, Nothing, 2, StartDate, EndDate, 2, 0, 0, 1, objCnn)
            ' The lambda reruns GenPaymentTypeReport each time, so each assert sees the database
            ' change made just before it, while dtTable stays the same. The third cell of the
            ' first row is the receipt.
            Dim Receipt = Function() Db.Rows(Reports.GenPaymentTypeReport("#eeeeee", "#cccccc", 2, 2, StartDate, EndDate, dtTable, objCnn))(0).Split("|")(2)

            ' This is RB, then year 26, month 12, and ID 45 padded to six digits.
            Assert.Equal("RB2612000045", Receipt())
            objDB.sqlExecute("UPDATE Property SET FrontSystemType=2", objCnn)
            Assert.Equal("RC2612000045", Receipt())
            objDB.sqlExecute("INSERT INTO ProgramPropertyValue VALUES (1,29,1,5)", objCnn)
            Assert.Equal("RC2612000045", Receipt())
            objDB.sqlExecute("UPDATE ProgramPropertyValue SET PropertyValue=7", objCnn)
            ' This is the same text that FormatText.GetReceiptHeader gives for "Running,7" and 45.
            Assert.Equal("0000045", Receipt())

            ' With no ReceiptID, the receipt cell shows "-" and no link is drawn.
            dtTable.Rows(0)("ReceiptID") = DBNull.Value
            Dim Html As String = Reports.GenPaymentTypeReport("#eeeeee", "#cccccc", 2, 2, StartDate, EndDate, dtTable, objCnn)
            Assert.Equal("-", Db.Rows(Html)(0).Split("|")(2))
            Assert.DoesNotContain("<a ", Html)
        End Using
    End Sub

End Class
