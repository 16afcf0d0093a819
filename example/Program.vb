' Plays the part of the back office's report pages: opens the database, calls each report of
' StReports in turn and prints the HTML rows and the tables that it gets back.
' Usage: Example [connection string] ShopID FirstDay DayAfterLastDay MaterialID   (days as yyyy-MM-dd;
' without a connection string it reads QAREPORTS_CONNECTION)
Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions
Imports QAReports

Module Program

    Sub Main(ByVal args() As String)
        ' With four arguments, the connection string is read from QAREPORTS_CONNECTION and put in
        ' front, so args(1) to args(4) mean the same in both forms of the command line.
        If args.Length = 4 Then args = (New String() {Environment.GetEnvironmentVariable("QAREPORTS_CONNECTION")}).Concat(args).ToArray()
        If args.Length <> 5 Then
            Console.WriteLine("Usage: Example [connection string] ShopID FirstDay DayAfterLastDay MaterialID")
            Environment.Exit(2)
        End If
        Dim ShopID As Integer = CInt(args(1))
        ' ParseExact accepts only the yyyy-MM-dd form and throws on anything else. The invariant
        ' culture keeps the parse independent of the machine's culture.
        Dim FirstDay As Date = Date.ParseExact(args(2), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim DayAfter As Date = Date.ParseExact(args(3), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim MaterialID As Integer = CInt(args(4))

        Dim DateTimeUtil As New MyDateTime
        ' FormatDate returns a quoted SQL literal such as '2026-12-01'. EndDate is the day after
        ' the last day, as the usage line asks.
        Dim StartDate As String = DateTimeUtil.FormatDate(FirstDay.Day, FirstDay.Month, FirstDay.Year)
        Dim EndDate As String = DateTimeUtil.FormatDate(DayAfter.Day, DayAfter.Month, DayAfter.Year)

        Dim objCnn As New MySqlConnection(args(0))
        objCnn.Open()
        Dim Reports As New StReports
        Dim ResultString, ResultString2 As String

        ' Arguments are evaluated left to right, so ResultString and ResultString2 are read only
        ' after the report call in the same argument list has run.
        Print("QASaleReportByDept", Reports.QASaleReportByDept(True, ResultString, ResultString2, StartDate, EndDate, ShopID, 0, 0, "", "#cccccc", objCnn), ResultString, ResultString2)
        Print("QASaleReportByPLU", Reports.QASaleReportByPLU(True, ResultString, ResultString2, StartDate, EndDate, ShopID, 0, 0, "", "#cccccc", objCnn), ResultString)

        ' The payment table is kept so that it can be handed to GenPaymentTypeReport at the next
        ' step.
        Dim dtPayment As DataTable = Reports.PaymentTypeReport(Nothing, Nothing, Nothing, 2, StartDate, EndDate, ShopID, 0, 0, 1, objCnn)
        Print("PaymentTypeReport", dtPayment)
        Print("GenPaymentTypeReport", Nothing, Reports.GenPaymentTypeReport("#eeeeee", "#cccccc", ShopID, 2, StartDate, EndDate, dtPayment, objCnn))

        ' All three stock card calls reuse these variables, so each Print shows the table as the
        ' latest call left it.
        Dim GetData, groupData, GroupDataL As DataTable
        Reports.StockCardReport("", "", GetData, groupData, GroupDataL, ShopID, FirstDay.Month, FirstDay.Year, "a.MaterialCode", StartDate, EndDate, 1, 1, FirstDay.Month, FirstDay.Year, objCnn)
        Print("StockCardReport", GetData)
        Print("StockCardReport groupData", groupData)
        Print("StockCardReport GroupDataL", GroupDataL)
        Reports.StockCardReport2("", "", GetData, groupData, GroupDataL, ShopID, FirstDay.Month, FirstDay.Year, "a.MaterialCode", StartDate, EndDate, 1, 1, FirstDay.Month, FirstDay.Year, objCnn)
        Print("StockCardReport2", GetData)
        Reports.StockCardReportOld("", "", GetData, groupData, GroupDataL, ShopID, FirstDay.Month, FirstDay.Year, "a.MaterialCode", StartDate, EndDate, 1, 1, FirstDay.Month, FirstDay.Year, objCnn)
        Print("StockCardReportOld", GetData)

        Print("MaterialDocument", Reports.MaterialDocument(ShopID, 0, MaterialID, StartDate, EndDate, 1, objCnn))
        Print("MaterialMovement", Reports.MaterialMovement(ShopID, MaterialID, StartDate, EndDate, FirstDay.Month, FirstDay.Year, 1, objCnn))
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Writes the title, then each HTML string on its own line, then one line per row of name=value
    ''' pairs joined by " | ". A Nothing table stops output after the HTML.
    ''' </summary>
    Sub Print(ByVal Title As String, ByVal dtTable As DataTable, ByVal ParamArray Html() As String)
        Console.WriteLine("== " & Title)
        For Each Text As String In Html
            Console.WriteLine(Text)
        Next
        If dtTable Is Nothing Then Return
        For Each Row As DataRow In dtTable.Rows
            Console.WriteLine(String.Join(" | ", dtTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & "=" & Row(c).ToString)))
        Next
    End Sub

End Module
