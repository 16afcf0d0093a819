Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions

' The reports create and drop work tables with fixed names: the tests share one database, one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Opens the database that db/start.sh started, empties its tables and inserts a test's rows;
' reads the reports' HTML rows and tables back as text.
Module Db
    Dim objDB As New CDBUtil

    Function Open(ByVal ParamArray Inserts() As String) As MySqlConnection
        Dim objCnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("QAREPORTS_CONNECTION"), "Server=127.0.0.1;Database=qareports;Uid=qareports;Pwd=qareports"))
        objCnn.Open()
        For Each Row As DataRow In objDB.List("show tables", objCnn).Rows
            objDB.sqlExecute("TRUNCATE TABLE " & Row(0), objCnn)
        Next
        For Each SQL As String In Inserts
            objDB.sqlExecute(SQL, objCnn)
        Next
        Return objCnn
    End Function

    Function Rows(ByVal Html As String) As String()
        Return Regex.Matches(Html, "<tr[^>]*>(.*?)</tr>").Select(Function(r) String.Join("|", Regex.Matches(r.Groups(1).Value, "<td[^>]*>(.*?)</td>").Select(Function(c) Regex.Replace(c.Groups(1).Value, "<[^>]+>", "")))).ToArray()
    End Function

    Function Lines(ByVal dtTable As DataTable, ByVal ParamArray Columns() As String) As String()
        Return dtTable.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", Columns.Select(Function(c) r(c).ToString))).ToArray()
    End Function
End Module
