Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions

Namespace Global.BackOfficeClass.Configuration

Public Class CPreferences
    Dim objDB As New CDBUtil

    Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' Returns every column of the Property rows with this PropertyID, or an empty table if
        ' none match. The ID is sent as a parameter.
        Return objDB.List("select * from Property where PropertyID=@PropertyID", objCnn, New MySqlParameter("@PropertyID", PropertyID))
    End Function

End Class

Public Class CCategory
    Dim objDB As New CDBUtil

    Public Function GetDocType(ByVal ShopID As Integer, ByVal ComputerID As Integer, ByVal DocumentTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' All four keys must match. The payment tests insert one DocumentType row per shop, with
        ' ComputerID 0 and LangID 1.
        Return objDB.List("select * from DocumentType where ShopID=@ShopID AND ComputerID=@ComputerID AND DocumentTypeID=@DocumentTypeID AND LangID=@LangID", objCnn, New MySqlParameter("@ShopID", ShopID), New MySqlParameter("@ComputerID", ComputerID), New MySqlParameter("@DocumentTypeID", DocumentTypeID), New MySqlParameter("@LangID", LangID))
    End Function

End Class

End Namespace
