' Writes the sale report by bill of shop 1 for the dates on the command line, for example
' "2026-12-01 2026-12-03" (the end date is exclusive), as HTML to standard output. The
' connection string comes from STREPORTS_DB, else the server that .ci/mariadb starts.
Module Program
    Sub Main(ByVal args As String())
        Dim connectionString As String = Environment.GetEnvironmentVariable("STREPORTS_DB")
        If String.IsNullOrEmpty(connectionString) Then
            connectionString = "Server=127.0.0.1;Port=3306;Database=streports;Uid=streports;Pwd=streports"
        End If
        Using cnn As New MySql.Data.MySqlClient.MySqlConnection(connectionString)
            cnn.Open()
            Dim payTypes As DataTable = Nothing
            Dim output As String = ""
            Dim grandTotal, vatTotal As Double
            Dim graph As New DataSet
            Dim html As String = New SaleReportGroupZone.StReports().SaleReports("", "", payTypes, output, grandTotal, vatTotal, graph, True, "#eeeeee", "#cccccc",
                1, 0, True, False, False, 0, "'" & args(0) & "'", "'" & args(1) & "'", 1, 0, 0, True, False, False, cnn)
            Console.WriteLine(html)
        End Using
    End Sub
End Module
