' The tests' way into the reports: a connection to the database that .ci/mariadb loads with
' data.sql, a SaleReports call with the caller's defaults, and the HTML read as text.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ReportRun
    Public Html, Output As String
    Public GrandTotal, VATTotal As Double
    Public PayTypes As DataTable
    Public Graph As New DataSet
    ''' <summary>The HTML as text: a line a table row, each cell followed by " | ".</summary>
    Public ReadOnly Property Text As String
        Get
            Return TestDatabase.AsText(Html)
        End Get
    End Property
End Class

Public Module TestDatabase
    Public Const StartDate As String = "'2026-12-01'"
    Public Const EndDate As String = "'2026-12-03'"

    Public Function Open() As MySql.Data.MySqlClient.MySqlConnection
        Dim connectionString As String = Environment.GetEnvironmentVariable("STREPORTS_DB")
        If String.IsNullOrEmpty(connectionString) Then
            connectionString = "Server=127.0.0.1;Port=3306;Database=streports;Uid=streports;Pwd=streports"
        End If
        Dim cnn As New MySql.Data.MySqlClient.MySqlConnection(connectionString)
        cnn.Open()
        Return cnn
    End Function

    Public Function RunReport(Optional ByVal ByProduct As Boolean = False, Optional ByVal ViewOption As Integer = 0,
                              Optional ByVal ByTime As Boolean = False, Optional ByVal GroupByParam As Integer = 0,
                              Optional ByVal ExpandReceipt As Boolean = False, Optional ByVal ShopID As Integer = 1,
                              Optional ByVal ZoneID As String = "", Optional ByVal ProductGroups As String = "",
                              Optional ByVal TransactionID As Integer = 0, Optional ByVal ComputerID As Integer = 0,
                              Optional ByVal DisplaySummary As Boolean = True) As ReportRun
        Dim run As New ReportRun
        Using cnn = Open()
            run.Html = New SaleReportGroupZone.StReports().SaleReports(ProductGroups, ZoneID, run.PayTypes, run.Output, run.GrandTotal, run.VATTotal, run.Graph,
                True, "#eeeeee", "#cccccc", 1, ViewOption, False, ByProduct, ByTime, GroupByParam, StartDate, EndDate, ShopID,
                TransactionID, ComputerID, DisplaySummary, ExpandReceipt, True, cnn)
        End Using
        Return run
    End Function

    ''' <summary>Sets a column of settings row 1 and returns its value before.</summary>
    Public Function SetSetting(ByVal Name As String, ByVal Value As Integer) As Integer
        Using cnn = Open()
            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT " & Name & " FROM PropertyInfo WHERE PropertyID=1", cnn)
            Dim before As Integer = CInt(cmd.ExecuteScalar())
            cmd.CommandText = "UPDATE PropertyInfo SET " & Name & "=@Value WHERE PropertyID=1"
            cmd.Parameters.AddWithValue("@Value", Value)
            cmd.ExecuteNonQuery()
            Return before
        End Using
    End Function

    Public Sub Execute(ByVal SQL As String)
        Using cnn = Open()
            Call New MySql.Data.MySqlClient.MySqlCommand(SQL, cnn).ExecuteNonQuery()
        End Using
    End Sub

    Public Function AsText(ByVal Html As String) As String
        Dim rows As String = Text.RegularExpressions.Regex.Replace(Html.Replace("<tr", vbLf & "<tr").Replace("</td>", " | "), "<[^>]*>", "")
        Return Net.WebUtility.HtmlDecode(rows)
    End Function
End Module
