Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
Imports CostingClass.pRoMiSeCosting

''' <summary>
''' Groups the back-office report builders. Every method assembles SQL text from its arguments and
''' runs it through objDB on the caller's open MySqlConnection. Each then either renders HTML table
''' rows into strings or hands DataTables back through its return value and ByRef parameters. The
''' methods do not call one another and share only the four helper objects below.
''' GenPaymentTypeReport reads the columns, and relies on the row order, that PaymentTypeReport
''' produces.
''' </summary>
Public Class StReports

#Region "Declaration"

''' <summary>
''' Query helper behind every database access in this class. List is used where rows are needed and
''' yields a DataTable that the code reads by column name. sqlExecute is used for statements whose
''' result is ignored, such as creating, filling, indexing and dropping the work tables.
''' </summary>
Dim objDB As New CDBUtil
''' <summary>
''' Supplies FormatDate(1, month, year), whose result the stock-card methods splice straight into
''' SQL as first-of-month window bounds. It also supplies CurrentDateTime for the timestamp strings
''' those methods build.
''' </summary>
Dim DateTimeUtil As New MyDateTime
''' <summary>
''' Only GetReceiptHeader is used, in GenPaymentTypeReport. It turns a prefix text plus receipt
''' year, month and ID into the receipt number that each row shows and links.
''' </summary>
Dim FormatDocNumber As New FormatText
''' <summary>
''' The stock-card methods call MaterialStdCost with the table name
''' DummyMaterialStandardCost_For_Stock, then left-join that table as std and drop it at the end.
''' The call must therefore stay before the pivot select runs.
''' </summary>
Dim CostInfo As New CostClass
#End Region

''' <summary>
''' Produces the department sales report. ResultString receives a row per department, a bold
''' subtotal row per product group and a block of sale totals. ResultString2 receives a header row,
''' payment rows with pay-type subtotals, the received total, the sale-versus-payment difference, a
''' Sales By Category section and bill statistics. The returned table holds one preformatted row per
''' group subtotal. With no qualifying sales rows, both strings are set empty, the table comes back
''' with its five columns and no rows, and no payment or statistics query runs.
''' </summary>
Public Function QASaleReportByDept(ByVal ShowGroup As Boolean, ByRef ResultString As String, ByRef ResultString2 As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal OrderBy As String, ByVal AdminBGColor As String, ByVal objCnn As MySqlConnection) As DataTable
    Dim ParamSearch As String = ""
    Dim ObjPre As New BackOfficeClass.Configuration.CPreferences
    Dim dtRest As DataTable = ObjPre.PropertyInfo(1, objCnn)
    Dim ParamSearchPay As String = ""

    ' Both IDs must be positive to narrow the report to one transaction. In that case the DocType
    ' 8 filter is not added, so a single transaction is reported whatever its DocType.
    If TransactionID > 0 And ComputerID > 0 Then
        ParamSearch = ParamSearch & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
    Else
        ParamSearch = ParamSearch & " AND a.DocType=8"
    End If

    ' ParamSearch is applied to queries that alias OrderTransaction as a, hence the a. prefix.
    ' ParamSearchPay goes to the paybycreditmoney query, where the same columns are written
    ' unqualified.
    If ShopID > 0 Then
        ParamSearch = ParamSearch & " AND a.ShopID IN (" & ShopID.ToString & ")"
        ParamSearchPay = ParamSearchPay & " AND ShopID IN (" & ShopID.ToString & ")"
    End If

    ' The dates are concatenated without quotes, so the caller must pass strings that are already
    ' complete SQL date literals. The range is half-open: a sale on StartDate is included and one
    ' on EndDate is not, so one day is reported by passing that day and the next. If either string
    ' is empty, no date filter is applied at all.
    If StartDate <> "" And EndDate <> "" Then
        ParamSearch = ParamSearch & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        ParamSearchPay = ParamSearchPay & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
    End If

    ' With neither shop nor dates set, the credit-money query would carry no filter. Forcing an
    ' always-false condition makes it return no rows instead of every row in the table.
    If Trim(ParamSearchPay) = "" Then
        ParamSearchPay = " AND 0=1"
    End If

    ' The default sort keeps all departments of a group next to each other. The subtotal logic
    ' below depends on that: it closes a group whenever ProductGroupCode changes between
    ' neighbouring rows. An OrderBy that interleaves groups therefore yields several subtotal rows
    ' for one group, each covering only its own run of rows.
    If Trim(OrderBy) = "" Then
        OrderBy = " pg.ProductGroupCode,pd.ProductDeptCode"
    End If

    ' Totals payamount and PaymentVAT per pay type over credit-money rows with CreditMoneyStatusID
    ' 2. It is restricted by ParamSearchPay rather than ParamSearch because that table carries
    ' ShopID and PayDate itself instead of OrderTransaction columns.
    Dim PaymentSQLN As String = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & ParamSearchPay & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
    Dim dtDue As DataTable = objDB.List(PaymentSQLN, objCnn)

    ' One row per department within product group. Products without a department or group fall
    ' back to code '-' and name 'Other Category', so they collapse into a single '-' bucket.
    ' Quantity counts every line, but retail price and discount only add up for lines with
    ' ProductSetType 0 or above, so negative set types contribute quantity with zero value.
    ' OrderDetail is left-joined, but the filter on b.ProductSetType rejects rows where b is NULL,
    ' so transactions without detail lines never appear. Lines with OrderStatusID 3 or 4 and set
    ' types -1 and -3 are left out.
    Dim SQLStatement1 As String = "select IF(pd.ProductDeptCode is NULL,'-',pd.ProductDeptCode) As ProductDeptCode,IF(pd.ProductDeptName is NULL,'Other Category',pd.ProductDeptName) As ProductDeptName,IF(pg.ProductGroupCode is NULL,'-',pg.ProductGroupCode) As ProductGroupCode,IF(pg.ProductGroupName is NULL,'Other Category',pg.ProductGroupName) As ProductGroupName, SUM(b.Amount) As TotalQty, SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,0)) AS TotalRetailPrice, SUM(c.SalePrice) As TotalSalePrice, SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice-c.SalePrice,0)) As TotalDiscount from OrderTransaction a left outer join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID=2 AND b.OrderStatusID NOT IN (3,4) " & ParamSearch & " group by pd.ProductDeptCode,pd.ProductDeptName,pg.ProductGroupCode,pg.ProductGroupName order by " & OrderBy
    ' One row per combination of pay type, card type, IsSale and IsVAT. CreditCardType falls back
    ' to the pay type name when no card type matches, so it is always a printable label. TotalQty
    ' counts payment lines, not items. HAVING SUM > 0 drops groups whose amount is zero, negative
    ' or NULL, which also excludes transactions without a PayDetail row. Sorting by PayTypeID
    ' keeps the lines of one pay type together for the subtotal logic.
    Dim PaymentSQL As String = "select b.PayTypeID,c.PayType AS PayTypeName,IF(d.CreditCardType is NULL,c.PayType,d.CreditCardType) As CreditCardType,count(PayTypeID) As TotalQty,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction a left outer join paydetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid left outer join  paytype c ON b.PayTypeID=c.TypeID left outer join creditcardtype d ON b.CreditCardType=d.CCTypeID where a.TransactionStatusID=2 AND a.ReceiptID > 0 " & ParamSearch & " group by b.PayTypeID,c.PayType,IsSale, IsVAT,d.CreditCardType having SUM(b.Amount) > 0  order by b.PayTypeID,CreditCardType"
    Dim ErrMsg As String = SQLStatement1
    ErrMsg = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(ErrMsg, "'", "''") & "', {ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'})"
    ErrMsg = PaymentSQL
    ErrMsg = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(ErrMsg, "'", "''") & "', {ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'})"
    ' Despite its name, this first table holds the department sales rows from SQLStatement1. The
    ' variable is reused for payment rows once the sales section is finished.
    Dim dtPayment As DataTable = objDB.List(SQLStatement1, objCnn)

    ' Detail rows use a white background and the smallText class. Subtotal and total rows below
    ' use the fixed grey #ebebeb and smallboldtext instead.
    Dim BgColor As String = "white"
    Dim smallText As String = "smallText"

    Dim MyStr As New StringBuilder
    ' These accumulators change meaning between the two sections. In the sales section,
    ' SumTotalAmount and SumVATTotalAmount are the grand quantity and grand retail price, used as
    ' percentage denominators. SumVATPayAmount and SumPayAmount are the running quantity and price
    ' of the current group, reset at every group boundary. In the payment section all four are
    ' reset and reused for payment counts and paid amounts.
    Dim SumVATTotalAmount As Double = 0
    Dim SumVATPayAmount As Double = 0

    Dim SumTotalAmount As Double = 0
    Dim SumPayAmount As Double = 0

    ' Grand total of item-level discount, meaning retail minus sale price over lines with set type
    ' 0 or above. It is printed as its own line and subtracted in TTSum.
    Dim SumDisAmount As Double = 0

    ' Filled with one row per product group subtotal. Every value is already formatted as text,
    ' with thousands separators and a trailing % on the share columns. The table is returned to
    ' the caller and also replayed as the Sales By Category block in ResultString2.
    Dim dtResult As New DataTable
    dtResult.Columns.Add("Name", Type.GetType("System.String"))
    dtResult.Columns.Add("Qty", Type.GetType("System.String"))
    dtResult.Columns.Add("QtyP", Type.GetType("System.String"))
    dtResult.Columns.Add("Amount", Type.GetType("System.String"))
    dtResult.Columns.Add("AmountP", Type.GetType("System.String"))

    ' An empty sales result skips everything else: no totals, no payment section and no statistics
    ' are produced.
    If dtPayment.Rows.Count = 0 Then
        ResultString = ""
        ResultString2 = ""
    Else
        Dim cntPayment As Integer

        ' The first pass only totals the whole result, so the second pass can compute each row's
        ' share. Example: departments with quantities 30 and 70 give SumTotalAmount 100, so they
        ' show 30.00% and 70.00%. Retail prices 250 and 750 likewise give 25.00% and 75.00% in the
        ' amount column.
        For cntPayment = 0 To dtPayment.Rows.Count - 1
            SumTotalAmount = SumTotalAmount + dtPayment.Rows(cntPayment).Item("TotalQty")
            SumVATTotalAmount = SumVATTotalAmount + dtPayment.Rows(cntPayment).Item("TotalRetailPrice")
            SumDisAmount = SumDisAmount + dtPayment.Rows(cntPayment).Item("TotalDiscount")
        Next
        ' The second pass writes one detail row per department. It adds that row's quantity and
        ' price to the current group's running totals before the boundary test, so the subtotal
        ' written for a row already includes it.
        For cntPayment = 0 To dtPayment.Rows.Count - 1
            SumVATPayAmount = SumVATPayAmount + dtPayment.Rows(cntPayment).Item("TotalQty")
            SumPayAmount = SumPayAmount + dtPayment.Rows(cntPayment).Item("TotalRetailPrice")
            MyStr = MyStr.Append("<tr bgColor=""" & BgColor & """>")
            MyStr = MyStr.Append("<td align=""left"" class=""" & smallText & """>" & dtPayment.Rows(cntPayment).Item("ProductDeptName") & "</td>")
            MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalQty"), "##,##0") & "</td>")
            MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalQty") * 100 / SumTotalAmount, "##,##0.00") & "%</td>")

            ' The amount column is the retail total before discount. Discount is not spread over
            ' departments; it appears once as the Discount line in the totals block.
            MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalRetailPrice"), "##,##0.00") & "</td>")
            MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalRetailPrice") * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
            MyStr = MyStr.Append("</tr>")

            If cntPayment <= dtPayment.Rows.Count - 1 Then
                ' The last row always closes the final group. Any other row writes a subtotal only
                ' when the next row has a different ProductGroupCode. Example with groups A, A, B:
                ' row 1 writes nothing, row 2 writes A's subtotal and resets, and row 3 writes B's
                ' subtotal through this last-row branch. No reset is needed here because the loop
                ' ends.
                If cntPayment = dtPayment.Rows.Count - 1 Then
                    MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & dtPayment.Rows(cntPayment).Item("ProductGroupName") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount, "##,##0") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount * 100 / SumTotalAmount, "##,##0.00") & "%</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
                    MyStr = MyStr.Append("</tr>")

                    ' Captures the same figures as the HTML subtotal just written, as strings. The
                    ' Sales By Category block therefore shows exactly what the group subtotal
                    ' showed.
                    Dim drow As DataRow = dtResult.NewRow
                    drow("Name") = dtPayment.Rows(cntPayment).Item("ProductGroupName")
                    drow("Qty") = Format(SumVATPayAmount, "##,##0")
                    drow("QtyP") = Format(SumVATPayAmount * 100 / SumTotalAmount, "##,##0.00") & "%"
                    drow("Amount") = Format(SumPayAmount, "##,##0.00")
                    drow("AmountP") = Format(SumPayAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%"
                    dtResult.Rows.Add(drow)
                Else
                    ' The comparison is late-bound on Object values. It never meets a NULL,
                    ' because the SQL replaces a missing group code with '-'.
                    If dtPayment.Rows(cntPayment).Item("ProductGroupCode") <> dtPayment.Rows(cntPayment + 1).Item("ProductGroupCode") Then
                        MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
                        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & dtPayment.Rows(cntPayment).Item("ProductGroupName") & "</td>")
                        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount, "##,##0") & "</td>")
                        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount * 100 / SumTotalAmount, "##,##0.00") & "%</td>")
                        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount, "##,##0.00") & "</td>")
                        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
                        MyStr = MyStr.Append("</tr>")

                        Dim drow As DataRow = dtResult.NewRow
                        drow("Name") = dtPayment.Rows(cntPayment).Item("ProductGroupName")
                        drow("Qty") = Format(SumVATPayAmount, "##,##0")
                        drow("QtyP") = Format(SumVATPayAmount * 100 / SumTotalAmount, "##,##0.00") & "%"
                        drow("Amount") = Format(SumPayAmount, "##,##0.00")
                        drow("AmountP") = Format(SumPayAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%"
                        dtResult.Rows.Add(drow)
                        ' Resetting after the subtotal makes the next group start from zero. The
                        ' grand totals from the first pass are untouched, so later rows still use
                        ' the full denominators.
                        SumPayAmount = 0
                        SumVATPayAmount = 0
                    End If
                End If
            End If
        Next

        Dim dtn3 As DataTable
        ' Service charge (including its VAT) and excluded VAT for the same receipts, read from the
        ' transaction header only. An aggregate without GROUP BY returns exactly one row, so
        ' Rows(0) exists even when nothing matches.
        dtn3 = objDB.List("select SUM(ServiceCharge+ServiceChargeVAT) As ServiceCharge,SUM(TransactionExcludeVAT) As ExcludeVAT from OrderTransaction a where a.TransactionStatusID=2 AND a.ReceiptID > 0 " & ParamSearch, objCnn)

        ' Gross Sale repeats the grand quantity and retail total. Its share columns divide each
        ' total by itself, giving 100.00% whenever the total is nonzero.
        MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "Gross Sale" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalAmount, "##,##0") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalAmount * 100 / SumTotalAmount, "##,##0.00") & "%</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATTotalAmount, "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATTotalAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
        MyStr = MyStr.Append("</tr>")

        MyStr = MyStr.Append("<tr>")
        ' Service charge and excluded VAT are printed in the amount column only; quantity and
        ' share cells stay empty because these figures come from transaction headers, not items.
        MyStr = MyStr.Append("<td align=""left"" class=""smallText"">" & "Service Charge +" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & Format(dtn3.Rows(0).Item("ServiceCharge"), "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("</tr>")

        MyStr = MyStr.Append("<tr>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallText"">" & "VAT (Exclude) +" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & Format(dtn3.Rows(0).Item("ExcludeVAT"), "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("</tr>")

        MyStr = MyStr.Append("<tr>")
        ' The label carries a minus sign, but the figure is printed as a positive number; the
        ' subtraction happens in TTSum.
        MyStr = MyStr.Append("<td align=""left"" class=""smallText"">" & "Discount -" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & Format(SumDisAmount, "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("</tr>")

        ' Net sales figure used three times later: in the Total Sales row, in the
        ' sale-versus-payment difference and in the average per bill. Example: retail 1,000.00
        ' plus service charge 50.00 plus excluded VAT 70.00 minus discount 100.00 gives 1,020.00.
        ' TTSumA keeps the item quantity before SumTotalAmount is reset for the payment section.
        Dim TTSum As Double = SumVATTotalAmount + dtn3.Rows(0).Item("ServiceCharge") + dtn3.Rows(0).Item("ExcludeVAT") - SumDisAmount
        Dim TTSumA As Double = SumTotalAmount

        MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "Total Sales" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TTSum, "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & "</td>")
        MyStr = MyStr.Append("</tr>")

        ' Only table rows are produced, with no table tags and no header row. The caller must wrap
        ' ResultString in its own table markup with five matching columns.
        ResultString = MyStr.ToString

        Dim MyStr2 As New StringBuilder
        ' The sales rows are no longer needed, so the same variable now holds the payment rows
        ' from PaymentSQL.
        dtPayment = objDB.List(PaymentSQL, objCnn)
        MyStr2 = MyStr2.Append("<tr>")
        ' Unlike ResultString, ResultString2 starts with its own header row, coloured with the
        ' caller's AdminBGColor.
        MyStr2 = MyStr2.Append("<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">" & "Payment Type" & "</td>")
        MyStr2 = MyStr2.Append("<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">" & "Qty" & "</td>")
        MyStr2 = MyStr2.Append("<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">" & "%" & "</td>")
        MyStr2 = MyStr2.Append("<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">" & "Amount" & "</td>")
        MyStr2 = MyStr2.Append("<td class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">" & "%" & "</td>")
        MyStr2 = MyStr2.Append("</tr>")

        ' All four accumulators are zeroed so the payment section can reuse them. SumTotalAmount
        ' becomes the count of payment lines and SumVATTotalAmount the total paid; the other two
        ' run per pay type.
        SumVATPayAmount = 0
        SumPayAmount = 0
        SumTotalAmount = 0
        SumVATTotalAmount = 0

        For cntPayment = 0 To dtPayment.Rows.Count - 1
            SumTotalAmount = SumTotalAmount + dtPayment.Rows(cntPayment).Item("TotalQty")
            SumVATTotalAmount = SumVATTotalAmount + dtPayment.Rows(cntPayment).Item("TotalPay")
        Next
        ' Same two-pass pattern as the sales section, except detail rows are labelled by
        ' CreditCardType and subtotals by PayTypeName. Example: a cash row followed by two
        ' card-type rows under one card pay type prints cash, the cash subtotal, the first card,
        ' the second card, then the card pay type subtotal with their combined count and amount.
        For cntPayment = 0 To dtPayment.Rows.Count - 1
            SumVATPayAmount = SumVATPayAmount + dtPayment.Rows(cntPayment).Item("TotalQty")
            SumPayAmount = SumPayAmount + dtPayment.Rows(cntPayment).Item("TotalPay")
            MyStr2 = MyStr2.Append("<tr bgColor=""" & BgColor & """>")
            MyStr2 = MyStr2.Append("<td align=""left"" class=""" & smallText & """>" & dtPayment.Rows(cntPayment).Item("CreditCardType") & "</td>")
            MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalQty"), "##,##0") & "</td>")
            MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalQty") * 100 / SumTotalAmount, "##,##0.00") & "%</td>")
            MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalPay"), "##,##0.00") & "</td>")
            MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalPay") * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
            MyStr2 = MyStr2.Append("</tr>")

            If cntPayment <= dtPayment.Rows.Count - 1 Then
                If cntPayment = dtPayment.Rows.Count - 1 Then
                    MyStr2 = MyStr2.Append("<tr bgColor=""" & "#ebebeb" & """>")
                    MyStr2 = MyStr2.Append("<td align=""left"" class=""smallboldtext"">" & dtPayment.Rows(cntPayment).Item("PayTypeName") & "</td>")
                    MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount, "##,##0") & "</td>")
                    MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount * 100 / SumTotalAmount, "##,##0.00") & "%</td>")
                    MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount, "##,##0.00") & "</td>")
                    MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
                    MyStr2 = MyStr2.Append("</tr>")
                Else
                    ' PayTypeID cannot be NULL here, because the HAVING clause already removed
                    ' groups with no payment amount. The late-bound comparison therefore always
                    ' sees two values.
                    If dtPayment.Rows(cntPayment).Item("PayTypeID") <> dtPayment.Rows(cntPayment + 1).Item("PayTypeID") Then
                        MyStr2 = MyStr2.Append("<tr bgColor=""" & "#ebebeb" & """>")
                        MyStr2 = MyStr2.Append("<td align=""left"" class=""smallboldtext"">" & dtPayment.Rows(cntPayment).Item("PayTypeName") & "</td>")
                        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount, "##,##0") & "</td>")
                        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount * 100 / SumTotalAmount, "##,##0.00") & "%</td>")
                        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount, "##,##0.00") & "</td>")
                        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
                        MyStr2 = MyStr2.Append("</tr>")
                        SumPayAmount = 0
                        SumVATPayAmount = 0
                    End If
                End If
            End If
        Next

        ' Total Received repeats the payment count and paid total. Its share columns are 100.00%
        ' whenever those totals are nonzero.
        MyStr2 = MyStr2.Append("<tr bgColor=""" & "#ebebeb" & """>")
        MyStr2 = MyStr2.Append("<td align=""left"" class=""smallboldtext"">" & "Total Received" & "</td>")
        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalAmount, "##,##0") & "</td>")
        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalAmount * 100 / SumTotalAmount, "##,##0.00") & "%</td>")
        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATTotalAmount, "##,##0.00") & "</td>")
        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATTotalAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
        MyStr2 = MyStr2.Append("</tr>")

        ' Paid total minus TTSum. Example: 1,030.00 received against 1,020.00 net sales shows
        ' 10.00. A negative value means less was received than the sales total.
        MyStr2 = MyStr2.Append("<tr bgColor=""" & "#ebebeb" & """>")
        MyStr2 = MyStr2.Append("<td align=""left"" class=""smallboldtext"">" & "Diff Sale & Payment" & "</td>")
        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & "</td>")
        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & "</td>")
        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATTotalAmount - TTSum, "##,##0.00") & "</td>")
        MyStr2 = MyStr2.Append("<td align=""right"" class=""smallboldtext"">" & "</td>")
        MyStr2 = MyStr2.Append("</tr>")

        MyStr2 = MyStr2.Append("<tr>")
        ' Section headings span all five columns, so they line up with the header row and the
        ' detail rows.
        MyStr2 = MyStr2.Append("<td colspan=""5"" align=""center"" class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">" & "Sales By Category" & "</td>")
        MyStr2 = MyStr2.Append("</tr>")

        ' Replays the group subtotal rows collected in dtResult, with plain detail styling, under
        ' the Sales By Category heading.
        For cntPayment = 0 To dtResult.Rows.Count - 1
            MyStr2 = MyStr2.Append("<tr>")
            MyStr2 = MyStr2.Append("<td align=""left"" class=""" & smallText & """>" & dtResult.Rows(cntPayment).Item("Name") & "</td>")
            MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & dtResult.Rows(cntPayment).Item("Qty") & "</td>")
            MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & dtResult.Rows(cntPayment).Item("QtyP") & "</td>")
            MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & dtResult.Rows(cntPayment).Item("Amount") & "</td>")
            MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & dtResult.Rows(cntPayment).Item("AmountP") & "</td>")
            MyStr2 = MyStr2.Append("</tr>")
        Next

        Dim dtn0 As DataTable
        Dim dtn1 As DataTable
        Dim dtn2 As DataTable

        ' dtn0 counts receipted transactions with status 2 and sums their customers. The
        ' statistics queries alias OrderTransaction as a because ParamSearch refers to a.ShopID,
        ' a.SaleDate and the other a. columns.
        dtn0 = objDB.List("select count(*) AS TotalBill, SUM(NoCustomer) AS TotalCustomer from OrderTransaction a where TransactionStatusID=2 AND ReceiptID>0 " & ParamSearch, objCnn)
        dtn1 = objDB.List("select count(*) AS MinusBill, SUM(NoCustomer) AS MinusCustomer from OrderTransaction a left outer join orderdetail b on a.transactionid=b.transactionid and a.computerid=b.computerid where b.transactionid is null AND TransactionStatusID=2 " & ParamSearch, objCnn)
        ' Counts transactions under the same filters whose status is anything other than 2. This
        ' query has no ReceiptID condition.
        dtn2 = objDB.List("select count(*) AS VoidBill from OrderTransaction a where TransactionStatusID<>2 " & ParamSearch, objCnn)
        Dim TotalGuest As Double = 1
        Dim TotalTable As Double = 1

        MyStr2 = MyStr2.Append("<tr>")
        MyStr2 = MyStr2.Append("<td colspan=""5"" align=""center"" class=""smalltdHeader"" bgcolor=""" & AdminBGColor & """ align=""center"">" & "Sales Statistics" & "</td>")
        MyStr2 = MyStr2.Append("</tr>")

        MyStr2 = MyStr2.Append("<tr>")
        MyStr2 = MyStr2.Append("<td align=""left"" class=""" & smallText & """>" & "Total Bill" & "</td>")
        ' Total Bill adds both counts. Example: 10 billed plus 2 cancelled shows 12, while Bill
        ' Used shows 10 and Cancellation Bill shows 2.
        MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtn0.Rows(0).Item("TotalBill") + dtn2.Rows(0).Item("VoidBill"), "##,##0") & "</td>")
        MyStr2 = MyStr2.Append("<td colspan=""2"" align=""left"" class=""" & smallText & """>" & "Total Item Sales" & "</td>")
        ' Total Item Sales is the sum of detail quantities from the sales query, not a count of
        ' detail lines.
        MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & Format(TTSumA, "##,##0") & "</td>")
        MyStr2 = MyStr2.Append("</tr>")

        MyStr2 = MyStr2.Append("<tr>")
        MyStr2 = MyStr2.Append("<td align=""left"" class=""" & smallText & """>" & "Bill Used" & "</td>")

        MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtn0.Rows(0).Item("TotalBill"), "##,##0") & "</td>")
        MyStr2 = MyStr2.Append("<td colspan=""2"" align=""left"" class=""" & smallText & """>" & "Avg Sales Per Bill" & "</td>")

        ' The average divides TTSum by billed transactions only; cancelled ones are not in the
        ' divisor. Example: 1,020.00 over 10 bills gives 102.00.
        MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & Format(TTSum / dtn0.Rows(0).Item("TotalBill"), "##,##0.00") & "</td>")
        MyStr2 = MyStr2.Append("</tr>")

        MyStr2 = MyStr2.Append("<tr>")
        MyStr2 = MyStr2.Append("<td align=""left"" class=""" & smallText & """>" & "Cancellation Bill" & "</td>")
        MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtn2.Rows(0).Item("VoidBill"), "##,##0") & "</td>")
        MyStr2 = MyStr2.Append("<td colspan=""2"" align=""left"" class=""" & smallText & """>" & "Avg Items Per Bill" & "</td>")

        ' Uses the item quantity captured in TTSumA before the payment section reset the
        ' accumulators. Example: 100 items over 10 bills gives 10.00.
        MyStr2 = MyStr2.Append("<td align=""right"" class=""" & smallText & """>" & Format(TTSumA / dtn0.Rows(0).Item("TotalBill"), "##,##0.00") & "</td>")
        MyStr2 = MyStr2.Append("</tr>")

        ' Like ResultString, this holds rows without table tags, so the caller's table must have
        ' five columns.
        ResultString2 = MyStr2.ToString

    End If
    ' The same table object is returned in both branches; on the empty path it has columns and no
    ' rows.
    Return dtResult

End Function

''' <summary>
''' Produces the product-level sales report, with the same filters and totals block as
''' QASaleReportByDept. It writes one row per product and a subtotal per department into
''' ResultString. When rows exist, it returns one preformatted row per department subtotal, which
''' the caller can reuse.
''' </summary>
Public Function QASaleReportByPLU(ByVal ShowGroup As Boolean, ByRef ResultString As String, ByRef ResultString2 As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal OrderBy As String, ByVal AdminBGColor As String, ByVal objCnn As MySqlConnection) As DataTable
    Dim ParamSearch As String = ""
    Dim ObjPre As New BackOfficeClass.Configuration.CPreferences
    Dim dtRest As DataTable = ObjPre.PropertyInfo(1, objCnn)
    Dim ParamSearchPay As String = ""

    ' Filters are built exactly as in QASaleReportByDept. Both IDs positive selects a single
    ' transaction; otherwise DocType 8 applies. Then come the shop and the half-open date range,
    ' with dates passed already formatted as SQL literals.
    If TransactionID > 0 And ComputerID > 0 Then
        ParamSearch = ParamSearch & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
    Else
        ParamSearch = ParamSearch & " AND a.DocType=8"
    End If

    If ShopID > 0 Then
        ParamSearch = ParamSearch & " AND a.ShopID IN (" & ShopID.ToString & ")"
        ParamSearchPay = ParamSearchPay & " AND ShopID IN (" & ShopID.ToString & ")"
    End If

    If StartDate <> "" And EndDate <> "" Then
        ParamSearch = ParamSearch & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        ParamSearchPay = ParamSearchPay & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
    End If

    ' Same always-false guard as in the department report. It stops the credit-money query from
    ' returning every row when no shop or date is given.
    If Trim(ParamSearchPay) = "" Then
        ParamSearchPay = " AND 0=1"
    End If

    ' The default sort keeps each department's products together, which the department subtotal
    ' logic needs. That logic closes a department whenever ProductDeptCode changes between
    ' neighbouring rows.
    If Trim(OrderBy) = "" Then
        OrderBy = " pg.ProductGroupCode,pd.ProductDeptCode,p.ProductCode"
    End If

    Dim PaymentSQLN As String = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & ParamSearchPay & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
    Dim dtDue As DataTable = objDB.List(PaymentSQLN, objCnn)

    ' One row per product, set type and free-text name. Lines without a Products row use
    ' OtherFoodName as the name and '-' as the code. Because ProductSetType and OtherFoodName are
    ' grouping keys, one product sold under two set types appears on two rows. As in the
    ' department query, only set types 0 and above carry retail price and discount. Detail lines
    ' with set types -1 and -3, or order status 3 or 4, are left out.
    Dim SQLStatement1 As String = "select b.ProductSetType,IF(p.ProductCode is NULL,'-',p.ProductCode) As ProductCode,IF(p.ProductName is NULL,b.OtherFoodName,p.ProductName) As ProductName,IF(pd.ProductDeptCode is NULL,'-',pd.ProductDeptCode) As ProductDeptCode,IF(pd.ProductDeptName is NULL,'Other Category',pd.ProductDeptName) As ProductDeptName,IF(pg.ProductGroupCode is NULL,'-',pg.ProductGroupCode) As ProductGroupCode,IF(pg.ProductGroupName is NULL,'Other Category',pg.ProductGroupName) As ProductGroupName, SUM(b.Amount) As TotalQty, SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,0)) AS TotalRetailPrice, SUM(c.SalePrice) As TotalSalePrice, SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice-c.SalePrice,0)) As TotalDiscount from OrderTransaction a left outer join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND b.OrderStatusID NOT IN (3,4) AND a.TransactionStatusID=2 " & ParamSearch & " group by b.OtherFoodName,b.ProductSetType,p.ProductCode,p.ProductName,pd.ProductDeptCode,pd.ProductDeptName,pg.ProductGroupCode,pg.ProductGroupName order by " & OrderBy
    Dim PaymentSQL As String = "select b.PayTypeID,c.PayType AS PayTypeName,IF(d.CreditCardType is NULL,c.PayType,d.CreditCardType) As CreditCardType,count(PayTypeID) As TotalQty,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction a left outer join paydetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid left outer join  paytype c ON b.PayTypeID=c.TypeID left outer join creditcardtype d ON b.CreditCardType=d.CCTypeID where a.TransactionStatusID=2 AND a.ReceiptID > 0 " & ParamSearch & " group by b.PayTypeID,c.PayType,IsSale, IsVAT,d.CreditCardType having SUM(b.Amount) > 0  order by b.PayTypeID,CreditCardType"
    Dim dtPayment As DataTable = objDB.List(SQLStatement1, objCnn)

    If dtPayment.Rows.Count = 0 Then
        ResultString = ""
        ResultString2 = ""
    Else

        Dim BgColor As String = "white"
        Dim smallText As String = "smallText"

        Dim MyStr As New StringBuilder
        Dim SumVATTotalAmount As Double = 0
        Dim SumVATPayAmount As Double = 0

        Dim SumTotalAmount As Double = 0
        Dim SumPayAmount As Double = 0

        Dim SumDisAmount As Double = 0

        Dim dtResult As New DataTable
        dtResult.Columns.Add("Name", Type.GetType("System.String"))
        dtResult.Columns.Add("Qty", Type.GetType("System.String"))
        dtResult.Columns.Add("QtyP", Type.GetType("System.String"))
        dtResult.Columns.Add("Amount", Type.GetType("System.String"))
        dtResult.Columns.Add("AmountP", Type.GetType("System.String"))

        Dim cntPayment As Integer
        Dim Remark As String

        ' The first pass totals quantity, retail price and discount over all products, so the
        ' second pass can print shares against full denominators.
        For cntPayment = 0 To dtPayment.Rows.Count - 1
            SumTotalAmount = SumTotalAmount + dtPayment.Rows(cntPayment).Item("TotalQty")
            SumVATTotalAmount = SumVATTotalAmount + dtPayment.Rows(cntPayment).Item("TotalRetailPrice")
            SumDisAmount = SumDisAmount + dtPayment.Rows(cntPayment).Item("TotalDiscount")
        Next
        Remark = ""
        For cntPayment = 0 To dtPayment.Rows.Count - 1
            SumVATPayAmount = SumVATPayAmount + dtPayment.Rows(cntPayment).Item("TotalQty")
            SumPayAmount = SumPayAmount + dtPayment.Rows(cntPayment).Item("TotalRetailPrice")
            Remark = ""
            ' A row whose set type is negative but passed the SQL filter gets an asterisk after
            ' its name. Its price columns are zero because the SQL only sums price for set type 0
            ' or above.
            If dtPayment.Rows(cntPayment).Item("ProductSetType") < 0 Then
                Remark = "*"
            End If
            MyStr = MyStr.Append("<tr bgColor=""" & BgColor & """>")
            ' The product code comes first, so this table has seven columns: code, name, unit
            ' price, quantity, quantity share, amount and amount share.
            MyStr = MyStr.Append("<td align=""left"" class=""" & smallText & """>" & dtPayment.Rows(cntPayment).Item("ProductCode") & "</td>")
            MyStr = MyStr.Append("<td align=""left"" class=""" & smallText & """>" & dtPayment.Rows(cntPayment).Item("ProductName") & Remark & "</td>")

            ' Unit price is derived, not read: total retail price divided by total quantity.
            ' Example: 3 units totalling 450.00 show 150.00. Starred rows show 0.00 because their
            ' retail total is zero.
            MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalRetailPrice") / dtPayment.Rows(cntPayment).Item("TotalQty"), "##,##0.00") & "</td>")
            MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalQty"), "##,##0") & "</td>")
            MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalQty") * 100 / SumTotalAmount, "##,##0.00") & "%</td>")

            MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalRetailPrice"), "##,##0.00") & "</td>")
            MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtPayment.Rows(cntPayment).Item("TotalRetailPrice") * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
            MyStr = MyStr.Append("</tr>")

            If cntPayment <= dtPayment.Rows.Count - 1 Then
                ' Department subtotal rows put empty cells in the code and unit-price positions,
                ' so their figures line up under the seven-column product rows.
                If cntPayment = dtPayment.Rows.Count - 1 Then
                    MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & dtPayment.Rows(cntPayment).Item("ProductDeptName") & "</td>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount, "##,##0") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount * 100 / SumTotalAmount, "##,##0.00") & "%</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
                    MyStr = MyStr.Append("</tr>")

                    Dim drow As DataRow = dtResult.NewRow
                    drow("Name") = dtPayment.Rows(cntPayment).Item("ProductDeptName")
                    drow("Qty") = Format(SumVATPayAmount, "##,##0")
                    drow("QtyP") = Format(SumVATPayAmount * 100 / SumTotalAmount, "##,##0.00") & "%"
                    drow("Amount") = Format(SumPayAmount, "##,##0.00")
                    drow("AmountP") = Format(SumPayAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%"
                    dtResult.Rows.Add(drow)
                Else
                    ' ProductDeptCode is never NULL here, since the SQL substitutes '-', so the
                    ' late-bound comparison always has two values.
                    If dtPayment.Rows(cntPayment).Item("ProductDeptCode") <> dtPayment.Rows(cntPayment + 1).Item("ProductDeptCode") Then
                        MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
                        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & dtPayment.Rows(cntPayment).Item("ProductDeptName") & "</td>")
                        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount, "##,##0") & "</td>")
                        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATPayAmount * 100 / SumTotalAmount, "##,##0.00") & "%</td>")
                        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount, "##,##0.00") & "</td>")
                        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumPayAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
                        MyStr = MyStr.Append("</tr>")

                        ' Captures each department subtotal as preformatted text for the returned
                        ' table. Its columns are the same five as in the department report.
                        Dim drow As DataRow = dtResult.NewRow
                        drow("Name") = dtPayment.Rows(cntPayment).Item("ProductDeptName")
                        drow("Qty") = Format(SumVATPayAmount, "##,##0")
                        drow("QtyP") = Format(SumVATPayAmount * 100 / SumTotalAmount, "##,##0.00") & "%"
                        drow("Amount") = Format(SumPayAmount, "##,##0.00")
                        drow("AmountP") = Format(SumPayAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%"
                        dtResult.Rows.Add(drow)
                        SumPayAmount = 0
                        SumVATPayAmount = 0
                    End If
                End If
            End If
        Next

        Dim dtn3 As DataTable
        ' Same header-level service charge and excluded VAT query as the department report; it
        ' always yields one row.
        dtn3 = objDB.List("select SUM(ServiceCharge+ServiceChargeVAT) As ServiceCharge,SUM(TransactionExcludeVAT) As ExcludeVAT from OrderTransaction a where a.TransactionStatusID=2 AND a.ReceiptID > 0 " & ParamSearch, objCnn)

        ' Totals rows use seven cells, with blanks in the code and unit-price positions, to match
        ' the product rows above.
        MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "Gross Sale" & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalAmount, "##,##0") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalAmount * 100 / SumTotalAmount, "##,##0.00") & "%</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATTotalAmount, "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumVATTotalAmount * 100 / SumVATTotalAmount, "##,##0.00") & "%</td>")
        MyStr = MyStr.Append("</tr>")

        MyStr = MyStr.Append("<tr>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallText"">" & "Service Charge +" & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & Format(dtn3.Rows(0).Item("ServiceCharge"), "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("</tr>")

        MyStr = MyStr.Append("<tr>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallText"">" & "VAT (Exclude) +" & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & Format(dtn3.Rows(0).Item("ExcludeVAT"), "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("</tr>")

        MyStr = MyStr.Append("<tr>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallText"">" & "Discount -" & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & Format(SumDisAmount, "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallText"">" & "</td>")
        MyStr = MyStr.Append("</tr>")

        ' Same net sales formula as the department report: retail total plus service charge plus
        ' excluded VAT minus discount. Example: 800.00 plus 40.00 plus 56.00 minus 20.00 gives
        ' 876.00.
        Dim TTSum As Double = SumVATTotalAmount + dtn3.Rows(0).Item("ServiceCharge") + dtn3.Rows(0).Item("ExcludeVAT") - SumDisAmount
        Dim TTSumA As Double = SumTotalAmount

        MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "Total Sales" & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TTSum, "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & "</td>")
        MyStr = MyStr.Append("</tr>")

        ' As in the department report, ResultString is rows only, and the caller's table must
        ' offer the seven matching columns.
        ResultString = MyStr.ToString
        Return dtResult

    End If

End Function

''' <summary>
''' Renders per-receipt payment rows into HTML, grouped by staff and then card type, with card-type
''' subtotals, staff subtotals and a grand total. dtTable must carry the columns that
''' PaymentTypeReport selects. It must also be sorted by staff and then card type, as that method's
''' ORDER BY does, because subtotals close whenever either value changes between neighbouring rows.
''' Each row has twelve cells, and the result is rows only, without table tags or header.
''' </summary>
Public Function GenPaymentTypeReport(ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal objCnn As MySqlConnection) As String
    Dim sTmp As String
    Dim VATTableType As String

    Dim dtCI As DataTable
    Dim ObjCtl As New BackOfficeClass.Configuration.CCategory
    Dim ObjPre As New BackOfficeClass.Configuration.CPreferences

    Dim dtRcpTitle As DataTable
    Dim SumServiceCharge As Double
    Dim TotalDueSum, TotalDueSum1, TotalDueSum2, SumServiceCharge1, SumServiceCharge2 As Double

    Dim i As Integer
    Dim MyStr As New StringBuilder

    Dim ReceiptTxt As String
    Dim iReceiptHeader As String

    Dim SumNoCustomer, SumTotalPrice, SumTotalDiscount, TotalNetPrice, SumTotalPay, SumNetCustomer1, SumTotalPrice1, SumTotalDiscount1, TotalNetPrice1, SumTotalPay1 As Double
    Dim SumNetCustomer, SumTotalPrice2, SumTotalDiscount2, TotalNetPrice2, SumTotalPay2 As Double

    Dim smallText As String = "smallText"

    Dim TotalFF As Double = 0

    Dim RunningDigits As Integer
    Dim dtRunningDigits As DataTable

    Dim CreditCardInfo As String = ""

    ' Rows(0) is read without a count check, so ShopID must match an existing ProductLevel row.
    Dim dtShopInfo As DataTable = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
    VATTableType = "V"
    If dtShopInfo.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
        VATTableType = "E"
    End If

    ' Row 0 of the property info supplies FrontSystemType, which decides below where each
    ' receipt's prefix comes from.
    dtCI = ObjPre.PropertyInfo(1, objCnn)

    ' Fallback receipt prefix: the DocumentTypeHeader of the first document type returned, used
    ' when FrontSystemType is not 1. It stays Nothing if no row comes back or the header is NULL.
    dtRcpTitle = ObjCtl.GetDocType(1, 0, 8, 1, objCnn)
    If dtRcpTitle.Rows.Count > 0 Then
        If Not IsDBNull(dtRcpTitle.Rows(0).Item("DocumentTypeHeader")) Then
            iReceiptHeader = dtRcpTitle.Rows(0).Item("DocumentTypeHeader")
        End If
    End If

    ' A property value above 5 switches every receipt number to the running-number form
    ' "Running,<digits>". A value of 5 or less, or no row at all, leaves RunningDigits at 0 so the
    ' header-based prefixes apply.
    dtRunningDigits = objDB.List("select * from ProgramPropertyValue where ProgramtypeID = 1 AND PropertyID = 29 AND KeyID = 1", objCnn)
    If dtRunningDigits.Rows.Count > 0 Then
        If dtRunningDigits.Rows(0).Item("PropertyValue") > 5 Then
            RunningDigits = dtRunningDigits.Rows(0).Item("PropertyValue")
        End If
    End If
    CreditCardInfo = ""
    Dim iStaffID As Integer = 0

    Dim iCreditCardType As String = ""

    For i = 0 To dtTable.Rows.Count - 1
        ReceiptTxt = ""
        CreditCardInfo = ""
        ' Chooses the prefix per row. The running-number form wins when enabled. Otherwise
        ' FrontSystemType 1 uses the row's own DocumentTypeHeader, and any other system type uses
        ' the single header read before the loop. ReceiptTxt is cleared first, so a NULL header
        ' yields an empty prefix rather than the previous row's.
        If dtCI.Rows(0).Item("FrontSystemType") = 1 Then
            If RunningDigits > 5 Then
                ReceiptTxt = "Running," & RunningDigits.ToString
            Else
                If Not IsDBNull(dtTable.Rows(i).Item("DocumentTypeHeader")) Then
                    ReceiptTxt = dtTable.Rows(i).Item("DocumentTypeHeader")
                End If
            End If
        Else
            If RunningDigits > 5 Then
                ReceiptTxt = "Running," & RunningDigits.ToString
            Else
                ReceiptTxt = iReceiptHeader
            End If
        End If

        ' A receipt number needs all three parts. If any of them is NULL, the cell shows "-" and
        ' no link is built.
        If IsDBNull(dtTable.Rows(i).Item("ReceiptID")) Or IsDBNull(dtTable.Rows(i).Item("ReceiptMonth")) Or IsDBNull(dtTable.Rows(i).Item("ReceiptYear")) Then
            sTmp = "-"
        Else
            ' The prefix, year, month and running ID are combined by GetReceiptHeader; the same
            ' prefix string can therefore print differently per row as year and month change.
            sTmp = FormatDocNumber.GetReceiptHeader(ReceiptTxt, dtTable.Rows(i).Item("ReceiptYear"), dtTable.Rows(i).Item("ReceiptMonth"), dtTable.Rows(i).Item("ReceiptID"))
        End If

        ' The receipt number becomes a link that opens BillDetails.aspx in a popup. The popup
        ' identifies the bill by ComputerID and TransactionID together with the report's ShopID.
        If sTmp <> "-" Then
            sTmp = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(i).Item("ComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtTable.Rows(i).Item("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & sTmp & "</a>"
        End If

        ' Card number and expiry are shown only for pay type 2 rows that have a card number. Other
        ' rows leave the last column empty, because CreditCardInfo is reset at the top of each
        ' iteration.
        If Not IsDBNull(dtTable.Rows(i).Item("CreditCardNo")) And dtTable.Rows(i).Item("PayTypeID") = 2 Then
            CreditCardInfo = dtTable.Rows(i).Item("CreditCardNo") + "-" + dtTable.Rows(i).Item("ExpireMonth").ToString + "/" + dtTable.Rows(i).Item("ExpireYear").ToString
        End If

        MyStr = MyStr.Append("<tr>")

        ' The staff label appears only when the staff differs from the previous row's, so each
        ' staff block shows the name once.
        If iStaffID <> dtTable.Rows(i).Item("StaffID") Then
            MyStr = MyStr.Append("<td align=""left"" class=""" & smallText & """>" & dtTable.Rows(i).Item("StaffCode") & ":" & dtTable.Rows(i).Item("StaffFullName") & "</td>")
        Else
            MyStr = MyStr.Append("<td align=""left"" class=""" & smallText & """>" & "" & "</td>")
        End If
        ' The card type label also repeats on a staff change when the type is the same, so each
        ' staff block starts with its own label.
        If iCreditCardType <> dtTable.Rows(i).Item("CreditCardType") Or iStaffID <> dtTable.Rows(i).Item("StaffID") Then
            MyStr = MyStr.Append("<td align=""left"" class=""" & smallText & """>" & dtTable.Rows(i).Item("CreditCardType").ToString & "</td>")
        Else
            MyStr = MyStr.Append("<td align=""left"" class=""" & smallText & """>" & "" & "</td>")
        End If
        MyStr = MyStr.Append("<td align=""left"" class=""" & smallText & """>" & sTmp & "</td>")
        ' Only the time of day is shown; the date is not part of the cell.
        MyStr = MyStr.Append("<td align=""center"" class=""" & smallText & """>" & Format(dtTable.Rows(i).Item("PaidTime"), "HH:mm:ss") & "</td>")
        MyStr = MyStr.Append("<td align=""center"" class=""" & smallText & """>" & dtTable.Rows(i).Item("NoCustomer").ToString & "</td>")


        ' Net is retail minus discount, and due is net plus service charge. Example: retail
        ' 500.00, discount 50.00 and service charge 45.00 give net 450.00 and due 495.00.
        MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice"), "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtTable.Rows(i).Item("TotalDiscount"), "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalDiscount"), "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtTable.Rows(i).Item("ServiceCharge"), "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalDiscount") + dtTable.Rows(i).Item("ServiceCharge"), "##,##0.00") & "</td>")

        ' The paid column is this payment line's amount, whereas the columns before it come from
        ' the transaction summary on the same row.
        MyStr = MyStr.Append("<td align=""right"" class=""" & smallText & """>" & Format(dtTable.Rows(i).Item("TotalPay"), "##,##0.00") & "</td>")
        MyStr = MyStr.Append("<td align=""left"" class=""" & smallText & """>" & CreditCardInfo & "</td>")

        MyStr = MyStr.Append("</tr>")

        ' Identical sums are kept for three levels. Names ending in 1 are per card type within a
        ' staff; names ending in 2, together with SumNetCustomer, are per staff; the unsuffixed
        ' ones are the grand total. Every row is added to all three, and they differ only in when
        ' they are reset.
        SumNetCustomer1 = SumNetCustomer1 + dtTable.Rows(i).Item("NoCustomer")
        SumTotalPrice1 = SumTotalPrice1 + dtTable.Rows(i).Item("TotalRetailPrice")
        SumTotalDiscount1 = SumTotalDiscount1 + dtTable.Rows(i).Item("TotalDiscount")
        TotalNetPrice1 = TotalNetPrice1 + (dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalDiscount"))
        SumServiceCharge1 = SumServiceCharge1 + dtTable.Rows(i).Item("ServiceCharge")
        TotalDueSum1 = TotalDueSum1 + (dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalDiscount") + dtTable.Rows(i).Item("ServiceCharge"))
        SumTotalPay1 = SumTotalPay1 + dtTable.Rows(i).Item("TotalPay")

        SumNetCustomer = SumNetCustomer + dtTable.Rows(i).Item("NoCustomer")
        SumTotalPrice2 = SumTotalPrice2 + dtTable.Rows(i).Item("TotalRetailPrice")
        SumTotalDiscount2 = SumTotalDiscount2 + dtTable.Rows(i).Item("TotalDiscount")
        TotalNetPrice2 = TotalNetPrice2 + (dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalDiscount"))
        SumServiceCharge2 = SumServiceCharge2 + dtTable.Rows(i).Item("ServiceCharge")
        TotalDueSum2 = TotalDueSum2 + (dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalDiscount") + dtTable.Rows(i).Item("ServiceCharge"))
        SumTotalPay2 = SumTotalPay2 + dtTable.Rows(i).Item("TotalPay")

        SumNoCustomer = SumNoCustomer + dtTable.Rows(i).Item("NoCustomer")
        SumTotalPrice = SumTotalPrice + dtTable.Rows(i).Item("TotalRetailPrice")
        SumTotalDiscount = SumTotalDiscount + dtTable.Rows(i).Item("TotalDiscount")
        TotalNetPrice = TotalNetPrice + (dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalDiscount"))
        SumServiceCharge = SumServiceCharge + dtTable.Rows(i).Item("ServiceCharge")
        TotalDueSum = TotalDueSum + (dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("TotalDiscount") + dtTable.Rows(i).Item("ServiceCharge"))
        SumTotalPay = SumTotalPay + dtTable.Rows(i).Item("TotalPay")

        If i <= dtTable.Rows.Count - 1 Then
            ' On the last row all three levels close at once: the card type subtotal, the staff
            ' subtotal, a spacer row and the grand total. Nothing is reset because the loop ends.
            If i = dtTable.Rows.Count - 1 Then
                MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                ' Subtotal labels reuse the current row's card type and staff name, which is
                ' correct because the row that closes a group is the group's own last row.
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "Total " & dtTable.Rows(i).Item("CreditCardType") & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")

                MyStr = MyStr.Append("<td align=""center"" class=""smallboldtext"">" & Format(SumNetCustomer1, "##,##0") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalPrice1, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalDiscount1, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TotalNetPrice1, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumServiceCharge1, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TotalDueSum1, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalPay1, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")

                MyStr = MyStr.Append("</tr>")

                MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "Total " & dtTable.Rows(i).Item("StaffFullName") & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                MyStr = MyStr.Append("<td align=""center"" class=""smallboldtext"">" & Format(SumNetCustomer, "##,##0") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalPrice2, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalDiscount2, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TotalNetPrice2, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumServiceCharge2, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TotalDueSum2, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalPay2, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                MyStr = MyStr.Append("</tr>")

                ' The spacer cell spans twelve columns, the same count as every data row.
                MyStr = MyStr.Append("<tr><td colspan=""12"" height=""10px""></td></tr>")
                MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "Grand Total" & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")

                MyStr = MyStr.Append("<td align=""center"" class=""smallboldtext"">" & Format(SumNoCustomer, "##,##0") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalPrice, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalDiscount, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TotalNetPrice, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumServiceCharge, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TotalDueSum, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalPay, "##,##0.00") & "</td>")
                MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                MyStr = MyStr.Append("</tr>")
            Else
                ' A staff change also closes the card type group, even when the card type is
                ' unchanged. A card type subtotal therefore never mixes two staff members.
                If dtTable.Rows(i).Item("CreditCardType") <> dtTable.Rows(i + 1).Item("CreditCardType") Or dtTable.Rows(i).Item("StaffID") <> dtTable.Rows(i + 1).Item("StaffID") Then
                    MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "Total " & dtTable.Rows(i).Item("CreditCardType") & "</td>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")

                    MyStr = MyStr.Append("<td align=""center"" class=""smallboldtext"">" & Format(SumNetCustomer1, "##,##0") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalPrice1, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalDiscount1, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TotalNetPrice1, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumServiceCharge1, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TotalDueSum1, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalPay1, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                    MyStr = MyStr.Append("</tr>")

                    ' Only the card-level sums are cleared; the staff and grand sums keep running.
                    SumNetCustomer1 = 0
                    SumTotalPrice1 = 0
                    SumTotalDiscount1 = 0
                    TotalNetPrice1 = 0
                    SumServiceCharge1 = 0
                    TotalDueSum1 = 0
                    SumTotalPay1 = 0
                End If
                ' Tested after the card type check, so the card subtotal is written before the
                ' staff subtotal. Example: staff A with Cash and Visa rows followed by staff B
                ' gives the Cash subtotal, the Visa subtotal and the staff A subtotal, then B's
                ' rows.
                If dtTable.Rows(i).Item("StaffID") <> dtTable.Rows(i + 1).Item("StaffID") Then
                    MyStr = MyStr.Append("<tr bgColor=""" & "#ebebeb" & """>")

                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "Total " & dtTable.Rows(i).Item("StaffFullName") & "</td>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                    MyStr = MyStr.Append("<td align=""center"" class=""smallboldtext"">" & Format(SumNetCustomer, "##,##0") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalPrice2, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalDiscount2, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TotalNetPrice2, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumServiceCharge2, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(TotalDueSum2, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""right"" class=""smallboldtext"">" & Format(SumTotalPay2, "##,##0.00") & "</td>")
                    MyStr = MyStr.Append("<td align=""left"" class=""smallboldtext"">" & "" & "</td>")
                    MyStr = MyStr.Append("</tr>")

                    ' Staff sums are cleared here, while the grand totals continue to the end.
                    SumNetCustomer = 0
                    SumTotalPrice2 = 0
                    SumTotalDiscount2 = 0
                    TotalNetPrice2 = 0
                    SumServiceCharge2 = 0
                    TotalDueSum2 = 0
                    SumTotalPay2 = 0
                End If
            End If
        End If

        ' Remembered so the next row can decide whether to print the staff and card type labels.
        iStaffID = dtTable.Rows(i).Item("StaffID")
        iCreditCardType = dtTable.Rows(i).Item("CreditCardType")

    Next

    ' An empty dtTable yields an empty string, since no row, subtotal or grand total is written.
    Return MyStr.ToString
End Function

''' <summary>
''' Returns one row per payment line of each receipted transaction. Each row carries the
''' transaction's item totals, staff, pay type, card type, service charge and receipt header. The
''' result is shaped for GenPaymentTypeReport: its column names match what that method reads. Its
''' ORDER BY gives the staff, then pay type and card type, sequence that the subtotal logic needs.
''' </summary>
Public Function PaymentTypeReport(ByRef ColumnData As DataTable, ByRef PayTypeList As DataTable, ByRef PayTypeData As DataTable, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
    Dim ParamSearch As String = ""
    Dim dtData As DataTable
    Dim strSQLStatement As String

    Dim VatxCode As String = ""
    Dim ObjPre As New BackOfficeClass.Configuration.CPreferences
    Dim dtRest As DataTable = ObjPre.PropertyInfo(1, objCnn)

    ' Unlike the QA reports, this method always appends DocType 8, even when a single transaction
    ' is requested.
    If TransactionID > 0 And ComputerID > 0 Then
        ParamSearch = ParamSearch & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
    End If

    If ShopID > 0 Then
        ParamSearch = ParamSearch & " AND a.ShopID IN (" & ShopID.ToString & ")"
    End If

    If StartDate <> "" And EndDate <> "" Then
        ParamSearch = ParamSearch & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
    End If

    ParamSearch = ParamSearch & " AND a.DocType=8"

    Dim GroupBySQL As String = " a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
    If ViewOption = 2 Then
        GroupBySQL = " s.StaffID,a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
    End If

    ' The work table is a MySQL temporary table, visible only to this connection's session. It is
    ' dropped first in case an earlier call on the same connection left it behind. The primary key
    ' on TransactionID and ComputerID matches the single summary row per transaction that the
    ' insert produces.
    objDB.sqlExecute("DROP TABLE IF EXISTS DummySalePaymentSummary", objCnn)
    objDB.sqlExecute("create temporary table DummySalePaymentSummary (TransactionID int, ComputerID int, CloseComputerID int,SessionID int, PaidStaffID int, PaidTime datetime, NoCustomer smallint, ReceiptID int,ReceiptMonth int, ReceiptYear int, TotalQty decimal(18,4),TotalRetailPrice decimal(18,4),TotalSalePrice decimal(18,4), TotalDiscount decimal(18,4))", objCnn)
    objDB.sqlExecute("ALTER TABLE DummySalePaymentSummary ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)

    ' The comma joins act as inner joins, so only transactions with at least one detail line that
    ' also has a discount-detail row are summarised. Lines with set types -1 and -3 are excluded;
    ' every other line adds its retail price, sale price and their difference. The column order
    ' must match the temporary table's declared order, because INSERT ... SELECT maps columns by
    ' position.
    strSQLStatement = "select a.TransactionID,a.ComputerID,a.CloseComputerID,a.SessionID,a.PaidStaffID,a.PaidTime,NoCustomer,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,SUM(b.Amount) As TotalQty, SUM(c.TotalRetailPrice) AS TotalRetailPrice, SUM(c.SalePrice) As TotalSalePrice, SUM(c.TotalRetailPrice-c.SalePrice) As TotalDiscount  from OrderTransaction a, OrderDetail b, OrderDiscountDetail c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.TransactionStatusID=2 AND a.ReceiptID>0 AND b.ProductSetType NOT IN (-1,-3) " & ParamSearch & " group by a.TransactionID,a.ComputerID,a.CloseComputerID,a.SessionID,a.PaidStaffID,a.PaidTime,NoCustomer,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear"
    objDB.sqlExecute("insert into DummySalePaymentSummary " & strSQLStatement, objCnn)

    ' The inner join to PayDetail gives one row per payment line. A transaction paid in two parts
    ' appears twice, each row repeating the same summary totals and service charge, while TotalPay
    ' holds that line's amount. Staff missing from Staffs become StaffID 0 with an empty name and
    ' code. The WHERE condition dt.LangID=1 rejects rows with no matching DocumentType, so that
    ' left join behaves as an inner join.
    strSQLStatement = "select a.*,IF(s.StaffID is NULL,0,s.StaffID) As StaffID,b.PayTypeID,c.PayType AS PayTypeName,IF(d.CreditCardType is NULL,c.PayType,d.CreditCardType) As CreditCardType,IF(s.StaffFirstName is NULL,'',CONCAT(s.StaffFirstName,' ',s.StaffLastName)) As StaffFullName,IF(s.StaffCode is NULL,'',s.StaffCode) As StaffCode,aa.ServiceCharge+aa.ServiceChargeVAT As ServiceCharge,aa.DocType,dt.DocumentTypeHeader,b.Amount As TotalPay,b.CreditCardNo,b.ExpireMonth,b.ExpireYear from OrderTransaction aa inner join DummySalePaymentSummary a ON aa.TransactionID=a.TransactionID AND aa.ComputerID=a.ComputerID inner join PayDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join Staffs s ON a.PaidStaffID=s.StaffID left outer join PayType c ON b.PayTypeID=c.TypeID left outer join creditcardtype d ON b.CreditCardType=d.CCTypeID left outer join DocumentType dt ON aa.DocType=dt.DocumentTypeID AND (aa.CloseComputerID=dt.ComputerID OR aa.ShopID=dt.ShopID) where dt.LangID=1 order by s.StaffID,b.PayTypeID,d.CreditCardType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
    dtData = objDB.List(strSQLStatement, objCnn)
    ' The rows are already held in dtData, so the temporary table can go.
    objDB.sqlExecute("DROP TABLE IF EXISTS DummySalePaymentSummary", objCnn)

    Return dtData

End Function


''' <summary>
''' Builds the stock card data in three steps. Opening balances and movements per document-type
''' group are gathered into the work table DummyStockCard, and standard costs are prepared by
''' MaterialStdCost. A pivot select then joins each material to its opening row and one row per
''' group, with columns suffixed by group ID. GetData receives the pivot, and groupData and
''' GroupDataL receive the groups with positive and negative Ordering, sorted by Ordering.
''' </summary>
Public Function StockCardReport(ByVal GroupCode As String, ByVal DeptCode As String, ByRef GetData As DataTable, ByRef groupData As DataTable, ByRef GroupDataL As DataTable, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal OrderParam As String, ByVal StartDateData As String, ByVal EndDateData As String, ByVal ReportType As Integer, ByVal BeginningDay As Integer, ByVal BeginningMonth As Integer, ByVal BeginningYear As Integer, ByVal objCnn As MySqlConnection) As String
    Dim ParamSearch As String = ""

    ' Both filters are placed inside IN (...) verbatim, so the caller passes a comma-separated
    ' list already written as SQL values.
    If Trim(GroupCode) <> "" Then
        ParamSearch = ParamSearch & " AND mg.MaterialGroupCode IN (" & GroupCode & ")"
    End If
    If Trim(DeptCode) <> "" Then
        ParamSearch = ParamSearch & " AND md.MaterialDeptCode IN (" & DeptCode & ")"
    End If

    Dim NextBeginningDate, EndDate, BeginDate, NextBeginningDate2 As String
    Dim NextMonth, NextBeginningYear As Integer
    Dim CurrentYear As Integer
    Dim CurrentMonth As Integer
    Dim strSQLStatement, strMSGSQL1 As String
    Dim GroupSelectSQL, GroupLeftJoinSQL As String
    Dim i As Integer
    Dim ResultString As String

    ' Month rollover for the window end. Example: SelMonth 12 gives NextMonth 1 in the following
    ' year, while SelMonth 5 gives NextMonth 6 in the same year.
    If SelMonth = 12 Then
        CurrentMonth = SelMonth
        NextMonth = 1
        CurrentYear = SelYear
        NextBeginningYear = SelYear + 1
    Else
        CurrentMonth = SelMonth
        NextMonth = SelMonth + 1
        CurrentYear = SelYear
        NextBeginningYear = SelYear
    End If

    ' ReportType 1 covers the whole selected month, from its first day up to the first day of the
    ' next. Any other type uses the caller's StartDateData and EndDateData as the window. It also
    ' uses an opening window running from the first day of BeginningMonth and BeginningYear up to
    ' the report's start.
    If ReportType = 1 Then
        NextBeginningDate2 = DateTimeUtil.FormatDate(1, CurrentMonth, CurrentYear)
        NextBeginningDate = DateTimeUtil.FormatDate(1, NextMonth, NextBeginningYear)
    Else
        NextBeginningDate2 = StartDateData
        NextBeginningDate = EndDateData

        BeginDate = DateTimeUtil.FormatDate(1, BeginningMonth, BeginningYear)
        EndDate = NextBeginningDate2
    End If

    ' Opening rows are tagged Ordering 0 and group 0 and come from one of two sources. For
    ' ReportType 1, or type 2 with BeginningDay 1, they are the detail lines of approved type 10
    ' documents dated exactly on the window start, taken line by line without summing. Otherwise
    ' they are the net movement, MovementInStock times UnitSmallAmount summed per material, of
    ' every approved document in the opening window. The other two union parts sum approved
    ' non-type-10 movement in the report window per material and group, split by positive and
    ' negative Ordering.
    If ReportType = 1 Or (ReportType = 2 And BeginningDay = 1) Then
        strSQLStatement = "(select 0 AS Ordering, 0 AS DocumentTypeGroupID,'Beginning' AS GroupHeader,ProductID As MaterialID,UnitSmallAmount As NetSmallAmount,UnitSmallAmount AS TotalAmount,ProductNetPrice, dt.CalculateStandardProfitLoss, 0 As ActualCost FROM document aa, docdetail bb, documenttype dt where aa.DocumentID=bb.DocumentID AND aa.ShopID=bb.ShopID AND aa.DocumentTypeID=10  AND aa.DocumentStatus=2 AND aa.DocumentTypeID=dt.DocumentTypeID AND dt.LangID=1 AND dt.ShopID=aa.ProductLevelID AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentDate = " & NextBeginningDate2 & ") UNION ( select d.Ordering, d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss,d.ActualCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering > 0 AND e.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID,e.CalculateStandardProfitLoss,d.ActualCost order by d.Ordering ) UNION ( select d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss, d.ActualCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering < 0 AND e.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID ,CalculateStandardProfitLoss,d.ActualCost order by d.Ordering )"
    Else
        ' In this branch every document type counts toward the opening balance, signed by its
        ' MovementInStock. CalculateStandardProfitLoss is fixed at 1 on the opening rows.
        strSQLStatement = "(select 0 AS Ordering, 0 AS DocumentTypeGroupID,'Beginning' AS GroupHeader,ProductID As MaterialID,sum(dt.MovementInStock*bb.UnitSmallAmount) As NetSmallAmount,sum(bb.UnitSmallAmount) AS TotalAmount,sum(ProductNetPrice) As ProductNetPrice,1 As CalculateStandardProfitLoss, 0 As ActualCost FROM document aa, docdetail bb, documenttype dt where aa.DocumentID=bb.DocumentID AND aa.ShopID=bb.ShopID AND aa.DocumentStatus=2 AND aa.DocumentTypeID=dt.DocumentTypeID AND dt.LangID=1 AND dt.ShopID=aa.ProductLevelID AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentDate >= " & BeginDate & " AND aa.DocumentDate < " & EndDate & " group by ProductID ) UNION ( select d.Ordering, d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss,d.ActualCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering > 0 AND a.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID,e.CalculateStandardProfitLoss,d.ActualCost order by d.Ordering ) UNION ( select d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss,d.ActualCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering < 0 AND a.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID ,CalculateStandardProfitLoss, d.ActualCost order by d.Ordering )"
    End If


    strMSGSQL1 = "<br>" & DateTimeUtil.CurrentDateTime

    objDB.sqlExecute("DROP TABLE IF EXISTS DummyStockCard", objCnn)
    ' The work table is an ordinary table, dropped first so the CREATE cannot fail on a leftover
    ' copy, and dropped again at the end. Its columns are declared in the same order as the
    ' union's select list, because INSERT ... SELECT maps by position.
    objDB.sqlExecute("create table DummyStockCard (Ordering int, DocumentTypeGroupID int, GroupHeader varchar(50), MaterialID int, NetSmallAmount decimal(18,4),TotalAmount decimal(18,4), ProductNetPrice decimal(18,4), CalculateStandardProfitLoss tinyint, ActualCost tinyint)", objCnn)
    objDB.sqlExecute("insert into DummyStockCard " & strSQLStatement, objCnn)
    ' The indexes added after loading match the two join shapes in the pivot select. The opening
    ' row is found by Ordering 0 and material, and each group row by group ID and material.
    objDB.sqlExecute("ALTER TABLE dummystockcard ADD INDEX OrderingIndex (Ordering,MaterialID);", objCnn)
    objDB.sqlExecute("ALTER TABLE dummystockcard ADD INDEX GroupMaterialIndex (DocumentTypeGroupID,MaterialID);", objCnn)

    strMSGSQL1 = strMSGSQL1 & "<br>" & DateTimeUtil.CurrentDateTime

    CostInfo.MaterialStdCost("DummyMaterialStandardCost_For_Stock", SelMonth, SelYear, ShopID, objCnn)

    strMSGSQL1 = strMSGSQL1 & "<br>" & DateTimeUtil.CurrentDateTime

    ' Read from DocumentTypeGroup rather than from DummyStockCard. A group with no movement in the
    ' window therefore still gets its columns, which the left join fills with NULL.
    groupData = objDB.List("select * from DocumentTypeGroup where Ordering > 0 order by Ordering", objCnn)

    ' Base columns: material, unit, group names and the standard-cost figures from std, followed
    ' by the opening row's values with the suffix 0.
    GroupSelectSQL = "u.UnitSmallName,a.UnitSmallID,a.MaterialID,a.MaterialName,a.MaterialCode,mg.MaterialGroupCode,mg.MaterialGroupName,std.TotalPrice,std.TotalAmount,std.BeginningPricePerUnit,std.RecTotalPrice,std.RecTotalAmount,b.CalculateStandardProfitLoss AS CalculateStandardProfitLoss0,b.NetSmallAmount AS NetSmallAmount0,b.TotalAmount AS TotalAmount0,b.ProductNetPrice AS ProductNetPrice0"
    GroupLeftJoinSQL = " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID left outer join DummyMaterialStandardCost_For_Stock std ON a.MaterialID=std.MaterialID left outer join DummyStockCard b on a.MaterialID=b.MaterialID AND b.Ordering=0 "
    ' Each group adds a left join aliased b plus its ID, and four columns suffixed with that ID.
    ' Example: group ID 3 adds alias b3 joined on DocumentTypeGroupID=3, with columns
    ' CalculateStandardProfitLoss3, NetSmallAmount3, TotalAmount3 and ProductNetPrice3.
    For i = 0 To groupData.Rows.Count - 1
        GroupSelectSQL = GroupSelectSQL & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & groupData.Rows(i)("DocumentTypeGroupID").ToString
        GroupLeftJoinSQL = GroupLeftJoinSQL & " left outer join DummyStockCard b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".MaterialID AND b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & groupData.Rows(i)("DocumentTypeGroupID").ToString
    Next
    ' The same expansion for groups with negative Ordering, appended after the positive ones.
    GroupDataL = objDB.List("select * from DocumentTypeGroup where Ordering < 0 order by Ordering", objCnn)
    For i = 0 To GroupDataL.Rows.Count - 1
        GroupSelectSQL = GroupSelectSQL & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString
        GroupLeftJoinSQL = GroupLeftJoinSQL & " left outer join DummyStockCard b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".MaterialID AND b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString
    Next
    ' The derived table aa limits the result to materials with at least one approved document at
    ' this shop within the report window; its count is not selected. WHERE 0=0 lets ParamSearch
    ' start with AND whether or not a filter was added. OrderParam goes after ORDER BY verbatim,
    ' so it must not be empty.
    strSQLStatement = "select " & GroupSelectSQL & " from Materials a inner join (select count(*),ProductID As MaterialID from document a1,docdetail b1 where a1.DocumentID=b1.DocumentID AND a1.ShopID=b1.ShopID AND a1.ProductLevelID=" & ShopID.ToString & " AND a1.DocumentStatus=2 AND a1.DocumentDate >= " & NextBeginningDate2 & " AND a1.DocumentDate < " & NextBeginningDate & " group by ProductID) aa ON a.MaterialID=aa.MaterialID left outer join MaterialDept md ON a.MaterialDeptID=md.MaterialDeptID left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID " & GroupLeftJoinSQL & " where 0=0 " & ParamSearch & " order by " & OrderParam

    ' GetData is the only place the pivot ends up, since both work tables are dropped right after.
    GetData = objDB.List(strSQLStatement, objCnn)

    strMSGSQL1 = strMSGSQL1 & "<br>" & DateTimeUtil.CurrentDateTime

    ' Both work tables are dropped after GetData has been filled, so the returned DataTable is the
    ' only copy of the results.
    objDB.sqlExecute("DROP TABLE IF EXISTS DummyStockCard", objCnn)
    objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCost_For_Stock", objCnn)

    Return ResultString
End Function


''' <summary>
''' Same stock card build as StockCardReport, plus UseAvgCost from each row's document-type group.
''' The pivot exposes it as UseAvgCost followed by the group suffix. When a material has no row for
''' a group, the select returns -1 instead of NULL, so the caller can tell a missing group from a
''' stored 0. Opening rows always carry UseAvgCost 0.
''' </summary>
Public Function StockCardReport2(ByVal GroupCode As String, ByVal DeptCode As String, ByRef GetData As DataTable, ByRef groupData As DataTable, ByRef GroupDataL As DataTable, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal OrderParam As String, ByVal StartDateData As String, ByVal EndDateData As String, ByVal ReportType As Integer, ByVal BeginningDay As Integer, ByVal BeginningMonth As Integer, ByVal BeginningYear As Integer, ByVal objCnn As MySqlConnection) As String
    Dim ParamSearch As String = ""

    If Trim(GroupCode) <> "" Then
        ParamSearch = ParamSearch & " AND mg.MaterialGroupCode IN (" & GroupCode & ")"
    End If
    If Trim(DeptCode) <> "" Then
        ParamSearch = ParamSearch & " AND md.MaterialDeptCode IN (" & DeptCode & ")"
    End If

    Dim NextBeginningDate, EndDate, BeginDate, NextBeginningDate2 As String
    Dim NextMonth, NextBeginningYear As Integer
    Dim CurrentYear As Integer
    Dim CurrentMonth As Integer
    Dim strSQLStatement, strMSGSQL1, strSQLStatement2 As String
    Dim GroupSelectSQL, GroupLeftJoinSQL As String
    Dim i As Integer
    Dim ResultString As String

    If SelMonth = 12 Then
        CurrentMonth = SelMonth
        NextMonth = 1
        CurrentYear = SelYear
        NextBeginningYear = SelYear + 1
    Else
        CurrentMonth = SelMonth
        NextMonth = SelMonth + 1
        CurrentYear = SelYear
        NextBeginningYear = SelYear
    End If

    If ReportType = 1 Then
        NextBeginningDate2 = DateTimeUtil.FormatDate(1, CurrentMonth, CurrentYear)
        NextBeginningDate = DateTimeUtil.FormatDate(1, NextMonth, NextBeginningYear)
    Else
        NextBeginningDate2 = StartDateData
        NextBeginningDate = EndDateData

        BeginDate = DateTimeUtil.FormatDate(1, BeginningMonth, BeginningYear)
        EndDate = NextBeginningDate2
    End If

    If ReportType = 1 Or (ReportType = 2 And BeginningDay = 1) Then
        ' Same union as in StockCardReport, with d.UseAvgCost added to both movement parts and a
        ' constant 0 in the opening part.
        strSQLStatement = "(select 0 AS Ordering, 0 AS DocumentTypeGroupID,'Beginning' AS GroupHeader,ProductID As MaterialID,UnitSmallAmount As NetSmallAmount,UnitSmallAmount AS TotalAmount,ProductNetPrice, dt.CalculateStandardProfitLoss, 0 As ActualCost,0 As UseAvgCost FROM document aa, docdetail bb, documenttype dt where aa.DocumentID=bb.DocumentID AND aa.ShopID=bb.ShopID AND aa.DocumentTypeID=10  AND aa.DocumentStatus=2 AND aa.DocumentTypeID=dt.DocumentTypeID AND dt.LangID=1 AND dt.ShopID=aa.ProductLevelID AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentDate = " & NextBeginningDate2 & " ) UNION ( select d.Ordering, d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss,d.ActualCost,d.UseAvgCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering > 0 AND e.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID,e.CalculateStandardProfitLoss,d.ActualCost order by d.Ordering ) UNION ( select d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss, d.ActualCost, d.UseAvgCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering < 0 AND e.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID ,CalculateStandardProfitLoss,d.ActualCost order by d.Ordering )"

        strSQLStatement2 = strSQLStatement
    Else
        strSQLStatement = "(select 0 AS Ordering, 0 AS DocumentTypeGroupID,'Beginning' AS GroupHeader,ProductID As MaterialID,sum(dt.MovementInStock*bb.UnitSmallAmount) As NetSmallAmount,sum(bb.UnitSmallAmount) AS TotalAmount,sum(ProductNetPrice) As ProductNetPrice,1 As CalculateStandardProfitLoss, 0 As ActualCost, 0 As UseAvgCost FROM document aa, docdetail bb, documenttype dt where aa.DocumentID=bb.DocumentID AND aa.ShopID=bb.ShopID AND aa.DocumentStatus=2 AND aa.DocumentTypeID=dt.DocumentTypeID AND dt.LangID=1 AND dt.ShopID=aa.ProductLevelID AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentDate >= " & BeginDate & " AND aa.DocumentDate < " & EndDate & " group by ProductID ) UNION ( select d.Ordering, d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss,d.ActualCost,d.UseAvgCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering > 0 AND a.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID,e.CalculateStandardProfitLoss,d.ActualCost order by d.Ordering ) UNION ( select d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss,d.ActualCost,d.UseAvgCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering < 0 AND a.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID ,CalculateStandardProfitLoss, d.ActualCost order by d.Ordering )"
        strSQLStatement2 = strSQLStatement
    End If


    strMSGSQL1 = "<br>" & DateTimeUtil.CurrentDateTime

    objDB.sqlExecute("DROP TABLE IF EXISTS DummyStockCard", objCnn)
    ' The extra UseAvgCost column comes last, matching its position in the union's select list.
    objDB.sqlExecute("create table DummyStockCard (Ordering int, DocumentTypeGroupID int, GroupHeader varchar(50), MaterialID int, NetSmallAmount decimal(18,4),TotalAmount decimal(18,4), ProductNetPrice decimal(18,4), CalculateStandardProfitLoss tinyint, ActualCost tinyint, UseAvgCost tinyint)", objCnn)
    objDB.sqlExecute("insert into DummyStockCard " & strSQLStatement, objCnn)
    objDB.sqlExecute("ALTER TABLE dummystockcard ADD INDEX OrderingIndex (Ordering,MaterialID);", objCnn)
    objDB.sqlExecute("ALTER TABLE dummystockcard ADD INDEX GroupMaterialIndex (DocumentTypeGroupID,MaterialID);", objCnn)

    strMSGSQL1 = strMSGSQL1 & "<br>" & DateTimeUtil.CurrentDateTime

    CostInfo.MaterialStdCost("DummyMaterialStandardCost_For_Stock", SelMonth, SelYear, ShopID, objCnn)

    strMSGSQL1 = strMSGSQL1 & "<br>" & DateTimeUtil.CurrentDateTime

    groupData = objDB.List("select * from DocumentTypeGroup where Ordering > 0 order by Ordering", objCnn)

    ' An absent opening row turns into UseAvgCost0 = -1, while the other opening columns stay
    ' NULL.
    GroupSelectSQL = "u.UnitSmallName,a.UnitSmallID,a.MaterialID,a.MaterialName,a.MaterialCode,mg.MaterialGroupCode,mg.MaterialGroupName,std.TotalPrice,std.TotalAmount,std.BeginningPricePerUnit,std.RecTotalPrice,std.RecTotalAmount,b.CalculateStandardProfitLoss AS CalculateStandardProfitLoss0,IF(b.UseAvgCost is NULL,-1,b.UseAvgCost) As UseAvgCost0,b.NetSmallAmount AS NetSmallAmount0,b.TotalAmount AS TotalAmount0,b.ProductNetPrice AS ProductNetPrice0"
    GroupLeftJoinSQL = " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID left outer join DummyMaterialStandardCost_For_Stock std ON a.MaterialID=std.MaterialID left outer join DummyStockCard b on a.MaterialID=b.MaterialID AND b.Ordering=0 "
    For i = 0 To groupData.Rows.Count - 1
        ' Example: group ID 3 adds UseAvgCost3, which is -1 when the material has no b3 row.
        GroupSelectSQL = GroupSelectSQL & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",IF(b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".UseAvgCost is NULL,-1,b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".UseAvgCost) AS UseAvgCost" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & groupData.Rows(i)("DocumentTypeGroupID").ToString
        GroupLeftJoinSQL = GroupLeftJoinSQL & " left outer join DummyStockCard b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".MaterialID AND b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & groupData.Rows(i)("DocumentTypeGroupID").ToString
    Next
    GroupDataL = objDB.List("select * from DocumentTypeGroup where Ordering < 0 order by Ordering", objCnn)
    For i = 0 To GroupDataL.Rows.Count - 1
        GroupSelectSQL = GroupSelectSQL & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",IF(b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".UseAvgCost is NULL,-1,b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".UseAvgCost) AS UseAvgCost" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString
        GroupLeftJoinSQL = GroupLeftJoinSQL & " left outer join DummyStockCard b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".MaterialID AND b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString
    Next
    ' Same activity filter as StockCardReport, so only materials with documents in the window are
    ' listed.
    strSQLStatement = "select " & GroupSelectSQL & " from Materials a inner join (select count(*),ProductID As MaterialID from document a1,docdetail b1 where a1.DocumentID=b1.DocumentID AND a1.ShopID=b1.ShopID AND a1.ProductLevelID=" & ShopID.ToString & " AND a1.DocumentStatus=2 AND a1.DocumentDate >= " & NextBeginningDate2 & " AND a1.DocumentDate < " & NextBeginningDate & " group by ProductID) aa ON a.MaterialID=aa.MaterialID left outer join MaterialDept md ON a.MaterialDeptID=md.MaterialDeptID left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID " & GroupLeftJoinSQL & " where 0=0 " & ParamSearch & " order by " & OrderParam

    GetData = objDB.List(strSQLStatement, objCnn)

    strMSGSQL1 = strMSGSQL1 & "<br>" & DateTimeUtil.CurrentDateTime

    strSQLStatement2 = strSQLStatement2 & "<HR>" & strSQLStatement

    objDB.sqlExecute("DROP TABLE IF EXISTS DummyStockCard", objCnn)
    objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCost_For_Stock", objCnn)

    Return ResultString
End Function

''' <summary>
''' Builds the same stock card pivot as StockCardReport, with two differences. Opening rows from
''' type 10 documents may be dated anywhere within the window, not only on its start. The pivot also
''' lists every material that matches the group and department filters, not only those with
''' documents in the window.
''' </summary>
Public Function StockCardReportOld(ByVal GroupCode As String, ByVal DeptCode As String, ByRef GetData As DataTable, ByRef groupData As DataTable, ByRef GroupDataL As DataTable, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal OrderParam As String, ByVal StartDateData As String, ByVal EndDateData As String, ByVal ReportType As Integer, ByVal BeginningDay As Integer, ByVal BeginningMonth As Integer, ByVal BeginningYear As Integer, ByVal objCnn As MySqlConnection) As String
    Dim ParamSearch As String = ""

    If Trim(GroupCode) <> "" Then
        ParamSearch = ParamSearch & " AND mg.MaterialGroupCode IN (" & GroupCode & ")"
    End If
    If Trim(DeptCode) <> "" Then
        ParamSearch = ParamSearch & " AND md.MaterialDeptCode IN (" & DeptCode & ")"
    End If

    Dim NextBeginningDate, EndDate, BeginDate, NextBeginningDate2 As String
    Dim NextMonth, NextBeginningYear As Integer
    Dim CurrentYear As Integer
    Dim CurrentMonth As Integer
    Dim strSQLStatement, strMSGSQL1 As String
    Dim GroupSelectSQL, GroupLeftJoinSQL As String
    Dim i As Integer
    Dim ResultString As String

    If SelMonth = 12 Then
        CurrentMonth = SelMonth
        NextMonth = 1
        CurrentYear = SelYear
        NextBeginningYear = SelYear + 1
    Else
        CurrentMonth = SelMonth
        NextMonth = SelMonth + 1
        CurrentYear = SelYear
        NextBeginningYear = SelYear
    End If

    If ReportType = 1 Then
        NextBeginningDate2 = DateTimeUtil.FormatDate(1, CurrentMonth, CurrentYear)
        NextBeginningDate = DateTimeUtil.FormatDate(1, NextMonth, NextBeginningYear)
    Else
        NextBeginningDate2 = StartDateData
        NextBeginningDate = EndDateData

        BeginDate = DateTimeUtil.FormatDate(1, BeginningMonth, BeginningYear)
        EndDate = NextBeginningDate2
    End If

    If ReportType = 1 Or (ReportType = 2 And BeginningDay = 1) Then
        ' Here type 10 documents anywhere in the window feed the opening rows, each detail line
        ' becoming its own row.
        strSQLStatement = "(select 0 AS Ordering, 0 AS DocumentTypeGroupID,'Beginning' AS GroupHeader,ProductID As MaterialID,UnitSmallAmount As NetSmallAmount,UnitSmallAmount AS TotalAmount,ProductNetPrice, dt.CalculateStandardProfitLoss, 0 As ActualCost FROM document aa, docdetail bb, documenttype dt where aa.DocumentID=bb.DocumentID AND aa.ShopID=bb.ShopID AND aa.DocumentTypeID=10  AND aa.DocumentStatus=2 AND aa.DocumentTypeID=dt.DocumentTypeID AND dt.LangID=1 AND dt.ShopID=aa.ProductLevelID AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentDate >= " & NextBeginningDate2 & " AND aa.DocumentDate < " & NextBeginningDate & " ) UNION ( select d.Ordering, d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss,d.ActualCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering > 0 AND e.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID,e.CalculateStandardProfitLoss,d.ActualCost order by d.Ordering ) UNION ( select d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss, d.ActualCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering < 0 AND e.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID ,CalculateStandardProfitLoss,d.ActualCost order by d.Ordering )"
    Else
        strSQLStatement = "(select 0 AS Ordering, 0 AS DocumentTypeGroupID,'Beginning' AS GroupHeader,ProductID As MaterialID,sum(dt.MovementInStock*bb.UnitSmallAmount) As NetSmallAmount,sum(bb.UnitSmallAmount) AS TotalAmount,sum(ProductNetPrice) As ProductNetPrice,1 As CalculateStandardProfitLoss, 0 As ActualCost FROM document aa, docdetail bb, documenttype dt where aa.DocumentID=bb.DocumentID AND aa.ShopID=bb.ShopID AND aa.DocumentStatus=2 AND aa.DocumentTypeID=dt.DocumentTypeID AND dt.LangID=1 AND dt.ShopID=aa.ProductLevelID AND aa.ProductLevelID=" & ShopID.ToString & " AND aa.DocumentDate >= " & BeginDate & " AND aa.DocumentDate < " & EndDate & " group by ProductID ) UNION ( select d.Ordering, d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss,d.ActualCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering > 0 AND a.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID,e.CalculateStandardProfitLoss,d.ActualCost order by d.Ordering ) UNION ( select d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss,d.ActualCost from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID   AND c.DocumentTypeGroupID = d.DocumentTypeGroupID  AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID  AND d.Ordering < 0 AND a.DocumentTypeID<>10 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & " AND e.LangID=1  AND a.DocumentDate >= " & NextBeginningDate2 & " AND a.DocumentDate < " & NextBeginningDate & " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID ,CalculateStandardProfitLoss, d.ActualCost order by d.Ordering )"
    End If


    strMSGSQL1 = strMSGSQL1 & "<br>" & DateTimeUtil.CurrentDateTime

    objDB.sqlExecute("DROP TABLE IF EXISTS DummyStockCard", objCnn)
    objDB.sqlExecute("create table DummyStockCard (Ordering int, DocumentTypeGroupID int, GroupHeader varchar(50), MaterialID int, NetSmallAmount decimal(18,4),TotalAmount decimal(18,4), ProductNetPrice decimal(18,4), CalculateStandardProfitLoss tinyint, ActualCost tinyint)", objCnn)
    objDB.sqlExecute("insert into DummyStockCard " & strSQLStatement, objCnn)
    objDB.sqlExecute("ALTER TABLE dummystockcard ADD INDEX OrderingIndex (Ordering,MaterialID);", objCnn)
    objDB.sqlExecute("ALTER TABLE dummystockcard ADD INDEX GroupMaterialIndex (DocumentTypeGroupID,MaterialID);", objCnn)

    strMSGSQL1 = strMSGSQL1 & "<br>" & DateTimeUtil.CurrentDateTime

    CostInfo.MaterialStdCost("DummyMaterialStandardCost_For_Stock", SelMonth, SelYear, ShopID, objCnn)

    strMSGSQL1 = strMSGSQL1 & "<br>" & DateTimeUtil.CurrentDateTime

    groupData = objDB.List("select * from DocumentTypeGroup where Ordering > 0 order by Ordering", objCnn)

    GroupSelectSQL = "u.UnitSmallName,a.UnitSmallID,a.MaterialID,a.MaterialName,a.MaterialCode,mg.MaterialGroupCode,mg.MaterialGroupName,std.TotalPrice,std.TotalAmount,std.BeginningPricePerUnit,std.RecTotalPrice,std.RecTotalAmount,b.CalculateStandardProfitLoss AS CalculateStandardProfitLoss0,b.NetSmallAmount AS NetSmallAmount0,b.TotalAmount AS TotalAmount0,b.ProductNetPrice AS ProductNetPrice0"
    GroupLeftJoinSQL = " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID left outer join DummyMaterialStandardCost_For_Stock std ON a.MaterialID=std.MaterialID left outer join DummyStockCard b on a.MaterialID=b.MaterialID AND b.Ordering=0 "
    For i = 0 To groupData.Rows.Count - 1
        GroupSelectSQL = GroupSelectSQL & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ",b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & groupData.Rows(i)("DocumentTypeGroupID").ToString
        GroupLeftJoinSQL = GroupLeftJoinSQL & " left outer join DummyStockCard b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".MaterialID AND b" & groupData.Rows(i)("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & groupData.Rows(i)("DocumentTypeGroupID").ToString
    Next
    GroupDataL = objDB.List("select * from DocumentTypeGroup where Ordering < 0 order by Ordering", objCnn)
    For i = 0 To GroupDataL.Rows.Count - 1
        GroupSelectSQL = GroupSelectSQL & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ",b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString
        GroupLeftJoinSQL = GroupLeftJoinSQL & " left outer join DummyStockCard b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".MaterialID AND b" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & GroupDataL.Rows(i)("DocumentTypeGroupID").ToString
    Next
    ' There is no activity join here, so materials without documents appear with NULL in every
    ' opening and group column.
    strSQLStatement = "select " & GroupSelectSQL & " from Materials a left outer join MaterialDept md ON a.MaterialDeptID=md.MaterialDeptID left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID " & GroupLeftJoinSQL & " where 0=0 " & ParamSearch & " order by " & OrderParam

    GetData = objDB.List(strSQLStatement, objCnn)

    strMSGSQL1 = strMSGSQL1 & "<br>" & DateTimeUtil.CurrentDateTime

    objDB.sqlExecute("DROP TABLE IF EXISTS DummyStockCard", objCnn)
    objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCost_For_Stock", objCnn)

    Return ResultString
End Function

''' <summary>
''' Lists approved document detail lines dated within [StartDate, EndDate), with staff, vendor,
''' unit, material and template names. Optional filters narrow the list by material, product level,
''' language and document-type group. Each filter is skipped when its argument is 0 or below, and
''' the dates must be complete SQL literals.
''' </summary>
Public Function MaterialDocument(ByVal ProductLevelID As Integer, ByVal DocumentTypeGroupID As Integer, ByVal MaterialID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
    Dim ParamSearch As String = ""
    If MaterialID > 0 And IsNumeric(MaterialID) Then
        ' c is docdetail, so the material filter matches the detail line's ProductID. The product
        ' level filter below uses the document header.
        ParamSearch = ParamSearch & " AND c.ProductID=" & MaterialID.ToString
    End If
    If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
        ParamSearch = ParamSearch & " AND b.ProductLevelID=" & ProductLevelID.ToString
    End If
    If LangID > 0 And IsNumeric(LangID) Then
        ParamSearch = ParamSearch & " AND a.LangID=" & LangID.ToString
    End If

    ' A document-type group is resolved into its member document types. The -999 seed lets every
    ' ID be appended with a leading comma and still form a valid list. Example: members 3 and 7
    ' give IN (-999,3,7). A group with no members adds no filter, so all document types are
    ' returned.
    If DocumentTypeGroupID > 0 Then
        Dim dtList As DataTable = objDB.List("select DocumentTypeID from DocumentTypeGroupValue where DocumentTypeGroupID=" & DocumentTypeGroupID.ToString, objCnn)
        Dim l As String = ""
        Dim i As Integer
        For i = 0 To dtList.Rows.Count - 1
            l = l & "," & dtList.Rows(i)("DocumentTypeID").ToString
        Next
        If l <> "" Then
            ParamSearch = ParamSearch & " AND a.DocumentTypeID IN (-999" & l & ")"
        End If
    End If

    ' The inner joins require a document type of the same shop and at least one detail line. A
    ' missing staff member, vendor, unit, material or template only leaves NULLs in those columns.
    ' Vendors are matched on VendorID alone.
    Dim SQLStatement As String = "select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff,a.DocumentTypeName, " & _
" a.CalculateStandardProfitLoss,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber,a.MovementInStock, " & _
" b.InvoiceRef, b.DocumentID,b.ShopID,b.ProductLevelID,c.*,m.MaterialName,m.MaterialID,d.UnitSmallID,d.UnitSmallName, " & _
" b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName, dp.TemplateCode " & _
"From documenttype a inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID " & _
" inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID " & _
" left outer join materials m ON c.ProductID=m.MaterialID" & _
" left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID " & _
" left outer join Vendors v ON b.VendorID=v.VendorID " & _
" left outer join Staffs s ON b.ApproveBy=s.StaffID" & _
" left outer join Staffs s1 ON b.InputBy=s1.StaffID " & _
" left outer join DocumentTemplate dp ON b.FromTemplateID = dp.TemplateID AND b.FromTemplateShopID = dp.TemplateShopID" & _
" Where b.DocumentStatus=2 AND b.DocumentDate >= " & StartDate & " AND b.DocumentDate < " & EndDate & ParamSearch
    Return objDB.List(SQLStatement, objCnn)
End Function

''' <summary>
''' Lists the stock-moving document lines for the selected month's material history. Only approved
''' documents with nonzero MovementInStock are included. The optional material, product level and
''' language filters are built as in MaterialDocument.
''' </summary>
Public Function MaterialMovement(ByVal ProductLevelID As Integer, ByVal MaterialID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
    Dim ParamSearch As String = ""
    If MaterialID > 0 And IsNumeric(MaterialID) Then
        ParamSearch = ParamSearch & " AND c.ProductID=" & MaterialID.ToString
    End If
    If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
        ParamSearch = ParamSearch & " AND b.ProductLevelID=" & ProductLevelID.ToString
    End If
    If LangID > 0 And IsNumeric(LangID) Then
        ParamSearch = ParamSearch & " AND a.LangID=" & LangID.ToString
    End If

    ' First part: approved type 10 documents whose DocumentMonth and DocumentYear equal SelMonth
    ' and SelYear, with no date-range condition. The joins to DocumentTypeGroupValue and
    ' DocumentTypeGroup only supply a sort key; none of their columns are selected.
    Dim SQLStatement As String = "(select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff,a.DocumentTypeName, " & _
" a.CalculateStandardProfitLoss,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber,a.MovementInStock,b.InvoiceRef, " & _
" b.DocumentID,b.ShopID,b.ProductLevelID,c.*,m.MaterialID,m.MaterialName,d.UnitSmallName,d.UnitSmallID,b.VendorID,b.VendorGroupID,b.VendorShopID, " & _
" v.VendorName, b.InsertDate, b.ApproveDate, dp.TemplateCode from documenttype a inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID " & _
" inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID left outer join materials m ON c.ProductID=m.MaterialID " & _
" left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID  " & _
" left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND " & _
"  b.VendorShopID=v.ShopID " & _
" left outer join Staffs s ON b.ApproveBy=s.StaffID left outer join Staffs s1 ON b.InputBy=s1.StaffID " & _
" left outer join DocumentTypeGroupValue a1 ON a.DocumentTypeID=a1.DocumentTypeID " & _
" left outer join DocumentTypeGroup a2 ON a1.DocumentTypeGroupID=a2.DocumentTypeGroupID " & _
" left outer join DocumentTemplate dp ON b.FromTemplateID = dp.TemplateID AND b.FromTemplateShopID = dp.TemplateShopID " & _
" Where b.DocumentStatus=2 AND a.MovementInStock<>0 AND " & _
" b.DocumentMonth=" & SelMonth.ToString & " AND b.DocumentYear=" & SelYear.ToString & " AND a.DocumentTypeID=10 " & ParamSearch & " Order By b.DocumentDate,a2.Ordering,b.InsertDate) "

    ' Second part: within the date range, type 10 documents of the selected month plus documents
    ' of every other type. A type 10 document of that month inside the range is returned by both
    ' parts, and UNION without ALL keeps one copy because both parts select the same columns. The
    ' trailing ORDER BY applies to the combined result and fixes the output order: document date,
    ' then approval date, then document type.
    SQLStatement = SQLStatement & " UNION (select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff, " & _
" a.DocumentTypeName,a.CalculateStandardProfitLoss,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber,a.MovementInStock, " & _
" b.InvoiceRef, b.DocumentID,b.ShopID,b.ProductLevelID,c.*,m.MaterialID,m.MaterialName,d.UnitSmallName,d.UnitSmallID,b.VendorID,b.VendorGroupID, " & _
" b.VendorShopID,v.VendorName, b.InsertDate, b.ApproveDate, dp.TemplateCode From documenttype a inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID " & _
" inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID left outer join materials m ON c.ProductID=m.MaterialID " & _
" left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND " & _
" b.VendorShopID=v.ShopID " & _
" left outer join Staffs s ON b.ApproveBy=s.StaffID left outer join Staffs s1 ON b.InputBy=s1.StaffID " & _
" left outer join DocumentTypeGroupValue a1 ON a.DocumentTypeID=a1.DocumentTypeID " & _
" left outer join DocumentTypeGroup a2 ON a1.DocumentTypeGroupID=a2.DocumentTypeGroupID " & _
" left outer join DocumentTemplate dp ON b.FromTemplateID = dp.TemplateID AND b.FromTemplateShopID = dp.TemplateShopID" & _
" where b.DocumentStatus=2 AND a.MovementInStock<>0 AND ((b.DocumentMonth=" & SelMonth.ToString & " AND b.DocumentYear=" & SelYear.ToString & " AND " & _
" a.DocumentTypeID=10) Or a.DocumentTypeID<>10) AND b.DocumentDate >= " & StartDate & " AND b.DocumentDate < " & EndDate & ParamSearch & " Order By b.DocumentDate,a2.Ordering,b.InsertDate) " & _
" Order By DocumentDate, ApproveDate, DocumentTypeID  "

    Return objDB.List(SQLStatement, objCnn)
End Function

End Class
