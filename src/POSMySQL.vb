' The point-of-sale system's own helpers that the reports call: database access on the
' caller's open connection, date text and document numbers. Only the members that
' StReports uses are here.
Namespace Global.POSMySQL.POSControl

    Public Class CDBUtil
        ''' <summary>Fills a DataTable from the given SQL on the caller's open connection.</summary>
        Public Function List(ByVal SQL As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
            Dim dtResult As New DataTable
            Using adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(SQL, objCnn)
                adapter.Fill(dtResult)
            End Using
            Return dtResult
        End Function

        ''' <summary>Runs the given SQL and returns the number of rows it changed.</summary>
        Public Function sqlExecute(ByVal SQL As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Integer
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(SQL, objCnn)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Public Class MyDateTime
        ''' <summary>
        ''' Writes a date as "yyyy-MM-dd" for "DateOnly", and as "yyyy-MM-dd HH:mm:ss" for
        ''' "DateAndTime".
        ''' </summary>
        Public Function FormatDateTime(ByVal DateValue As Object, ByVal FormatType As String) As String
            If FormatType = "DateOnly" Then
                Return CDate(DateValue).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            End If
            Return CDate(DateValue).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class FormatText
        ''' <summary>
        ''' Builds a receipt number: the document header, the two-digit year and month, "/" and
        ''' the receipt ID zero-padded to six digits. For example, header "RC", year 2026, month
        ''' 12 and ID 42 give "RC2612/000042".
        ''' </summary>
        Public Function GetReceiptHeader(ByVal Header As String, ByVal ReceiptYear As Integer, ByVal ReceiptMonth As Integer, ByVal ReceiptID As Integer) As String
            Return Header & (ReceiptYear Mod 100).ToString("00") & ReceiptMonth.ToString("00") & "/" & Right((ReceiptID + 1000000).ToString, 6)
        End Function
    End Class

End Namespace
