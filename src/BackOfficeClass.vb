' The back office's configuration readers that the reports call: the settings row, the shops
' of ProductLevel and the document type headers. Only the members that StReports uses are here.
Namespace Global.BackOfficeClass.Configuration

    Public Class CPreferences
        ''' <summary>The settings row of the given PropertyID.</summary>
        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT * FROM PropertyInfo WHERE PropertyID=@PropertyID", objCnn)
            cmd.Parameters.AddWithValue("@PropertyID", PropertyID)
            Return ConfigurationQuery.Fill(cmd)
        End Function
    End Class

    Public Class CCategory
        ''' <summary>The level of the given ID; -999 gives every shop that is not deleted.</summary>
        Public Function GetProductLevel(ByVal ProductLevelID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT * FROM ProductLevel WHERE IsShop=1 AND Deleted=0 ORDER BY ProductLevelID", objCnn)
            If ProductLevelID <> -999 Then
                cmd.CommandText = "SELECT * FROM ProductLevel WHERE ProductLevelID=@ProductLevelID"
                cmd.Parameters.AddWithValue("@ProductLevelID", ProductLevelID)
            End If
            Return ConfigurationQuery.Fill(cmd)
        End Function

        ''' <summary>
        ''' The DocumentType rows of that type and language that belong to that shop or to that
        ''' computer.
        ''' </summary>
        Public Function GetDocType(ByVal ShopID As Integer, ByVal ComputerID As Integer, ByVal DocumentTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT * FROM DocumentType WHERE DocumentTypeID=@DocumentTypeID AND LangID=@LangID" &
                " AND (ComputerID=@ComputerID OR ShopID=@ShopID)", objCnn)
            cmd.Parameters.AddWithValue("@DocumentTypeID", DocumentTypeID)
            cmd.Parameters.AddWithValue("@LangID", LangID)
            cmd.Parameters.AddWithValue("@ComputerID", ComputerID)
            cmd.Parameters.AddWithValue("@ShopID", ShopID)
            Return ConfigurationQuery.Fill(cmd)
        End Function
    End Class

    Friend Module ConfigurationQuery
        Function Fill(ByVal cmd As MySql.Data.MySqlClient.MySqlCommand) As DataTable
            Dim dtResult As New DataTable
            Using adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                adapter.Fill(dtResult)
            End Using
            Return dtResult
        End Function
    End Module

End Namespace
