Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.GlobalFunctions

Public Class CDBUtil

    Public Function List(ByVal SQLStatement As String, ByVal objCnn As MySqlConnection, ByVal ParamArray Params() As MySqlParameter) As DataTable
        Dim objCmd As New MySqlCommand(SQLStatement, objCnn)
        ' An empty ParamArray adds no parameters, so plain statements run as they are.
        objCmd.Parameters.AddRange(Params)
        Dim dtTable As New DataTable
        Dim objAdapter As New MySqlDataAdapter(objCmd)
        ' Fill loads every result row into a new table whose columns come from the query.
        objAdapter.Fill(dtTable)
        Return dtTable
    End Function

    Public Sub sqlExecute(ByVal SQLStatement As String, ByVal objCnn As MySqlConnection, ByVal ParamArray Params() As MySqlParameter)
        Dim objCmd As New MySqlCommand(SQLStatement, objCnn)
        objCmd.Parameters.AddRange(Params)
        ' The tests send several statements joined by ';' through one call.
        objCmd.ExecuteNonQuery()
    End Sub

End Class

Public Class MyDateTime

    Public Function FormatDate(ByVal Day As Integer, ByVal Month As Integer, ByVal Year As Integer) As String
        ' Example: (1, 12, 2026) gives '2026-12-01`, quotes included, ready to be joined into SQL
        ' text.
        Return String.Format("'{0:0000}-{1:00}-{2:00}'", Year, Month, Day)
    End Function

    Public Function CurrentDateTime() As String
        Return Now.Year & Format(Now, "-MM-dd HH:mm:ss")
    End Function

End Class

Public Class FormatText

    Public Function GetReceiptHeader(ByVal ReceiptTxt As String, ByVal ReceiptYear As Integer, ByVal ReceiptMonth As Integer, ByVal ReceiptID As Integer) As String
        ' "Running,7" with ReceiptID 45 gives 0000045, because the digits after the comma set the
        ' width. Otherwise "RB", 2026, 12, 45 gives RB2612000045.
        If Left(ReceiptTxt, 8) = "Running," Then
            Return Format(ReceiptID, New String("0"c, CInt(Mid(ReceiptTxt, 9))))
        End If
        Return ReceiptTxt & Format(ReceiptYear Mod 100, "00") & Format(ReceiptMonth, "00") & Format(ReceiptID, "000000")
    End Function

End Class

End Namespace
