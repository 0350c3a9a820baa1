' Builds the HTML body of a sale report. Each entry of dtTable (a date, a numeric period or a
' receipt) becomes one row, and the body ends with a grand-total row and the output of
' SaleReportSummary. For each row the code adds up the discount columns and derives a transaction
' total. It then matches payments from PayTypeData by pay type and KeyColumn, and writes the
' not-in-revenue and prepaid columns when they are switched on. When DisplayReceipt is set, or
' ViewOption is 1, 2 or 4, session and zone subtotal rows are written whenever the
' ZoneID:SessionID key changes between consecutive rows, so dtTable must arrive ordered by zone
' and then by session. Running totals are kept at session, zone and shop level, and the session
' and zone totals are zeroed at each break.
Imports System.Text
Imports BackOfficeClass
Imports POSMySQL
Imports MySql.Data.MySqlClient


Partial Public Class StReports
    ''' <summary>
    ''' Returns table rows and a closing table tag, followed by summary HTML, so the caller places
    ''' the text inside an open table. GraphData receives a new "Data" table with one point per
    ''' report row; DataTableCollection.Add throws if a table with that name is already there.
    ''' PayTypeList fixes which pay-type columns appear and in what order. dtTable must carry every
    ''' column read below, including ZoneID, SessionID, TransactionStatusID and the
    ''' TotalNotInRevenue columns that the settings call for.
    ''' </summary>
    Public Function SaleReportByDate(ByRef GraphData As DataSet, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, _
    ByVal StartDate As String, ByVal EndDate As String, _
    ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, _
    ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, _
    ByVal displaygraph As Boolean, ByVal DisplayReceipt As Boolean, ByVal objCnn As MySqlConnection) As String
        Dim DocTypeHeader1 As String
        Dim ColSpan As Integer
        Dim ColNum As Integer
        Dim NewZoneSessionID As String
        ' Discount totals by kind, handed to SaleReportSummary. Index 1 holds price promotion plus
        ' RetailPrice minus Price, 2 member, 3 staff, 4 coupon, 5 voucher, and 6 the
        ' other-percent, each-product and other-amount discounts. Index 0 is set to the overall
        ' discount total after the loop.
        Dim GraphTotalNumberAndValue() As Double
        Dim DateStr As String
        Dim val As String
        Dim OldZoneStr As String
        Dim OldSessionID As Integer
        Dim OldZoneID As Integer
        Dim FinalSaleAmount As Double
        Dim HaveValue As Boolean
        Dim strD As String
        Dim cCateg As New BackOfficeClass.Configuration.CCategory
        Dim Pref As New BackOfficeClass.Configuration.CPreferences
        Dim TotalPayment As Double
        Dim ShopTotalTransactionTotal As Double
        Dim FooterSummaryVATable As Double
        Dim TotalTotalBill As Integer
        Dim ColumnsPosition As Integer
        Dim TotalTransactionDiscount As Double
        Dim TotalNotInRevenue() As Double
        Dim GrandTotalPayDiscount As Double
        Dim GrandTotalPrepaid As Double
        Dim FooterSummary As Double
        Dim FooterSummaryServiceCharge As Double
        Dim FooterSummaryServiceChargeVAT As Double
        Dim TotalVoucherNotInRevenueAmount As Double
        Dim FooterSummaryVAT As Double
        Dim ShopTotalTransactionVATable As Double
        Dim GrandTotalVoid As Double
        Dim ShowPrepaidColumn As Boolean
        Dim ShowPrepaidDiscountColumn As Boolean
        Dim DocTypeHeader As String
        Dim j As Integer
        Dim i As Integer
        Dim cnt As Integer
        Dim EnableNotInRevenue As Boolean
        Dim dtNotInRevenueType As DataTable
        Dim Str2 As StringBuilder
        Dim PayDiscountText As String
        Dim OldZoneSession As String
        Dim OldSessionID2 As Integer
        Dim OldZoneID2 As Integer
        Dim dtProperty As DataTable
        ' Row 0 of the property info is read without a row check, both here and in the loops
        ' below, so PropertyInfo must return at least one row.
        dtProperty = Pref.PropertyInfo(1, objCnn)
        Str2 = New StringBuilder
        Dim dtHeader As DataTable
        Dim SummaryHTML As String
        Dim ReceiptIDfrontSystem As String 'using in frontsystem type.
        Dim SessionTotalCash As Double
        Dim SessionPayTypeTotal() As Double
        Dim SessionTotalPayment As Double
        Dim SessionTotalBeforeVAT As Double
        Dim SessionTotalBill As Integer
        Dim SessionTotalTransactionDiscount As Double
        Dim SessionTotalTransactionTotal As Double
        Dim SessionTotalServiceCharge As Double
        Dim SessionTotalServiceChargeVAT As Double
        Dim SessionTotalTransactionVAT As Double
        Dim SessionTotalTransactionVATable As Double
        Dim dtProductLevel As DataTable
        Dim DiscountTypeIsLineItemLevel As Boolean
        Dim ShopTotalPayTypeTotal() As Double
        Dim ShopTotalPayTypeDiscountTotal() As Double
        Dim dtGraph As DataTable
        Dim dtHeaderCouponChange As DataTable
        Dim DocTypeHeader2 As String
        Dim PayStr As String
        Dim PaySum As Double
        Dim RowPayDiscount As Double
        Dim prepaidAmountByTrans As Double
        Dim TotalNotInRevenueAmount As Double
        Dim TotalValueNotInRevenue As Double
        Dim NetSubTotal As Double = 0
        FooterSummary = 0
        TotalTransactionDiscount = 0
        FooterSummaryServiceCharge = 0
        FooterSummaryServiceChargeVAT = 0
        FooterSummaryVATable = 0
        FooterSummaryVAT = 0
        ShopTotalTransactionTotal = 0
        TotalTotalBill = 0
        ColumnsPosition = 0
        GrandTotalVoid = 0
        PaySum = 0
        prepaidAmountByTrans = 0
        RowPayDiscount = 0
        TotalPayment = 0
        GrandTotalPayDiscount = 0
        ShopTotalTransactionVATable = 0
        ShowPrepaidColumn = False
        ShowPrepaidDiscountColumn = False
        ' Each per-pay-type array gets one slot per PayTypeList row, so index i always matches
        ' PayTypeList.Rows(i). With no pay types the arrays are empty and every pay-type loop
        ' below is skipped.
        ReDim GraphTotalNumberAndValue(7)
        ReDim ShopTotalPayTypeTotal(PayTypeList.Rows.Count - 1)
        ReDim ShopTotalPayTypeDiscountTotal(PayTypeList.Rows.Count - 1)
        ReDim SessionPayTypeTotal(PayTypeList.Rows.Count - 1)
        Dim TransactionSummary As Double
        Dim VoucherNotInRevenueAmount As Double
        Dim intdate As Integer
        Dim k As Integer
        Dim ZoneTotalCash As Double
        Dim ZonePayTypeTotal() As Double
        ReDim ZonePayTypeTotal(PayTypeList.Rows.Count - 1)
        ColNum = 10
        Dim ZoneTotalPayment As Double
        Dim ZoneTotalBeforeVAT As Double
        Dim ZoneTotalBill As Integer
        Dim ZoneTotalTransactionDiscount As Double
        Dim ZoneTotalTransactionTotal As Double
        Dim ZoneTotalServiceCharge As Double
        Dim ZoneTotalServiceChargeVAT As Double
        Dim ZoneTotalTransactionVAT As Double
        Dim ZoneTotalTransactionVATable As Double
        Dim rowGraph As DataRow
        ' Rows and payments are matched on TransactionKey; the report by time keys both by SaleDate.
        Dim KeyColumn As String = If(dtTable.Columns.Contains("TransactionKey"), "TransactionKey", "SaleDate")
        ' Besides zeroing the arrays, this pass decides which optional columns appear. The prepaid
        ' pair appears when any pay type has IsSale 0 and the property SummaryPrepaidInSaleReport
        ' is 1. The net-after-discount column appears when any pay type has a
        ' PrepaidDiscountPercent above zero. Every row and the footer test these same flags, so
        ' they all write the same number of cells.
        For i = 0 To PayTypeList.Rows.Count - 1
            ShopTotalPayTypeTotal(i) = 0
            ShopTotalPayTypeDiscountTotal(i) = 0
            If PayTypeList.Rows(i).Item("IsSale") = 0 AndAlso dtProperty.Rows(0).Item("SummaryPrepaidInSaleReport") = 1 Then
                ShowPrepaidColumn = True
            End If
            If PayTypeList.Rows(i).Item("PrepaidDiscountPercent") > 0 Then
                ShowPrepaidDiscountColumn = True
            End If
            SessionPayTypeTotal(i) = 0
            ZonePayTypeTotal(i) = 0
        Next

        ZoneTotalTransactionTotal = 0
        ZoneTotalTransactionDiscount = 0
        ZoneTotalServiceCharge = 0
        ZoneTotalServiceChargeVAT = 0
        ZoneTotalBeforeVAT = 0
        ZoneTotalTransactionVAT = 0
        ZoneTotalPayment = 0
        ZoneTotalTransactionVATable = 0
        ZoneTotalCash = 0
        ZoneTotalBill = 0
        SessionTotalTransactionTotal = 0
        SessionTotalTransactionDiscount = 0
        SessionTotalServiceCharge = 0
        SessionTotalServiceChargeVAT = 0
        SessionTotalBeforeVAT = 0
        SessionTotalTransactionVAT = 0
        SessionTotalPayment = 0
        SessionTotalTransactionVATable = 0
        SessionTotalCash = 0
        SessionTotalBill = 0

        ' Graph table: Description holds the row label and Value1 the transaction total, one row
        ' per dtTable row.
        dtGraph = GraphData.Tables.Add("Data")
        dtGraph.Columns.Add("Description")
        dtGraph.Columns.Add("Value1", GetType(Double))

        strD = ""
        DocTypeHeader2 = ""
        ColSpan = 1

        ' The ProductLevel row for ShopID supplies two layout switches. Rows(0) is read without a
        ' check, so a missing row stops the report with an exception.
        dtProductLevel = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        val = "V"
        ' val selects the money layout for every row and subtotal. "V" writes six money cells per
        ' row; "E" writes seven, with service charge and totals also shown net of VAT. ColNum
        ' grows from 10 to 11 to widen the zone header colspan by that extra cell.
        If dtProductLevel.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
            val = "E"
            ColNum = 11
        End If

        DiscountTypeIsLineItemLevel = False
        ' ShopType 1 sets DiscountTypeIsLineItemLevel. In receipt mode this adds a TableName cell
        ' to each row and makes the grand-total label span two cells.
        If dtProductLevel.Rows(0).Item("ShopType") = 1 Then
            DiscountTypeIsLineItemLevel = True
        End If

        ' In receipt mode the label cell of subtotal rows spans two columns. Two document headers
        ' are loaded once for building receipt numbers: DocTypeHeader2 for rows of DocType 35 and
        ' DocTypeHeader1 for the remaining rows. Either header stays Nothing when its lookup
        ' returns no row or a null header.
        If DisplayReceipt Then
            ColSpan = 2
            dtHeader = cCateg.GetDocType(1, 0, 8, 1, objCnn)
            If dtHeader.Rows.Count > 0 AndAlso Not IsDBNull(dtHeader.Rows(0).Item("DocumentTypeHeader")) Then
                DocTypeHeader1 = dtHeader.Rows(0).Item("DocumentTypeHeader")
            End If
            '****get change (minus) by coupon
            dtHeaderCouponChange = cCateg.GetDocType(1, 0, 35, 1, objCnn)
            If dtHeaderCouponChange.Rows.Count > 0 AndAlso Not IsDBNull(dtHeaderCouponChange.Rows(0).Item("DocumentTypeHeader")) Then
                DocTypeHeader2 = dtHeaderCouponChange.Rows(0).Item("DocumentTypeHeader")
            End If
        End If

        EnableNotInRevenue = False
        ' Reading the flag inside Try means a missing column, or a value that cannot convert to
        ' Boolean, leaves EnableNotInRevenue False instead of failing the report. When the flag is
        ' on, the net column is forced on as well, because that column subtracts the
        ' not-in-revenue amounts.
        Try
            EnableNotInRevenue = dtProperty.Rows(0).Item("EnableNotInRevenue")
            If EnableNotInRevenue Then
                ShowPrepaidDiscountColumn = True
            End If
        Catch ex As Exception
            EnableNotInRevenue = False
        End Try

        ' One running total per not-in-revenue type, indexed like the rows of dtNotInRevenueType.
        ' Each report row reads a column named TotalNotInRevenue followed by that type's
        ' NotInRevenueID.
        dtNotInRevenueType = NotInRevenueType(objCnn)
        ReDim TotalNotInRevenue(dtNotInRevenueType.Rows.Count - 1)
        TotalNotInRevenueAmount = 0
        For k = 0 To dtNotInRevenueType.Rows.Count - 1
            TotalNotInRevenue(k) = 0
        Next
        TotalVoucherNotInRevenueAmount = 0
        VoucherNotInRevenueAmount = 0

        ' The empty OldZoneStr cannot equal a real key such as "1:5", so the first row always
        ' counts as a change and gets a zone header.
        OldZoneID = -1
        OldSessionID = -1
        OldZoneID2 = -1
        OldSessionID2 = -1
        OldZoneStr = ""
        NewZoneSessionID = ""
        OldZoneSession = ""

        ' Each pass writes one report row. It derives the discount total and the transaction
        ' total, and adds a graph point. It writes any subtotal and zone header rows that a key
        ' change calls for, then adds the row to the running totals. Last, it writes the row's
        ' money, payment, not-in-revenue and prepaid cells.
        For j = 0 To dtTable.Rows.Count - 1
            'if display receipt then don't cumulative discount of voided receipt
            NetSubTotal = 0
            ' In receipt mode only rows with TransactionStatusID 2 have their discounts summed.
            ' For any other status NetSubTotal stays 0 and the graph totals are untouched, so such
            ' a receipt shows no discount and its TransactionSummary is not reduced.
            If DisplayReceipt Then
                If dtTable.Rows(j).Item("TransactionStatusID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(j).Item("MemberDiscount")) Then
                        NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("MemberDiscount")
                        GraphTotalNumberAndValue(2) = GraphTotalNumberAndValue(2) + dtTable.Rows(j).Item("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(j).Item("StaffDiscount")) Then
                        NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("StaffDiscount")
                        GraphTotalNumberAndValue(3) = GraphTotalNumberAndValue(3) + dtTable.Rows(j).Item("StaffDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(j).Item("CouponDiscount")) Then
                        NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("CouponDiscount")
                        GraphTotalNumberAndValue(4) = GraphTotalNumberAndValue(4) + dtTable.Rows(j).Item("CouponDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(j).Item("OtherPercentDiscount")) Then
                        NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("OtherPercentDiscount")
                        GraphTotalNumberAndValue(6) = GraphTotalNumberAndValue(6) + dtTable.Rows(j).Item("OtherPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(j).Item("EachProductOtherDiscount")) Then
                        NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("EachProductOtherDiscount")
                        GraphTotalNumberAndValue(6) = GraphTotalNumberAndValue(6) + dtTable.Rows(j).Item("EachProductOtherDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(j).Item("VoucherDiscount")) Then
                        NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("VoucherDiscount")
                        GraphTotalNumberAndValue(5) = GraphTotalNumberAndValue(5) + dtTable.Rows(j).Item("VoucherDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(j).Item("OtherAmountDiscount")) Then
                        NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("OtherAmountDiscount")
                        GraphTotalNumberAndValue(6) = GraphTotalNumberAndValue(6) + dtTable.Rows(j).Item("OtherAmountDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(j).Item("PricePromotionDiscount")) Then
                        NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("PricePromotionDiscount")
                        GraphTotalNumberAndValue(1) = GraphTotalNumberAndValue(1) + dtTable.Rows(j).Item("PricePromotionDiscount")
                    End If
                    ' A RetailPrice above Price also counts as promotion discount, added together
                    ' with PricePromotionDiscount to graph index 1. For example, RetailPrice 100
                    ' and Price 92 add 8. The pair is skipped when either value is null.
                    If Not IsDBNull(dtTable.Rows(j).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(j).Item("Price")) Then
                        NetSubTotal = NetSubTotal + (dtTable.Rows(j).Item("RetailPrice") - dtTable.Rows(j).Item("Price"))
                        GraphTotalNumberAndValue(1) = GraphTotalNumberAndValue(1) + (dtTable.Rows(j).Item("RetailPrice") - dtTable.Rows(j).Item("Price"))
                    End If
                End If
            Else
                ' Outside receipt mode the discounts of every row are summed whatever its status,
                ' using the same columns and graph indexes as above. Each null discount column is
                ' skipped, so a row whose discount columns are all null has NetSubTotal 0.
                If Not IsDBNull(dtTable.Rows(j).Item("MemberDiscount")) Then
                    NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("MemberDiscount")
                    GraphTotalNumberAndValue(2) = GraphTotalNumberAndValue(2) + dtTable.Rows(j).Item("MemberDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(j).Item("StaffDiscount")) Then
                    NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("StaffDiscount")
                    GraphTotalNumberAndValue(3) = GraphTotalNumberAndValue(3) + dtTable.Rows(j).Item("StaffDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(j).Item("CouponDiscount")) Then
                    NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("CouponDiscount")
                    GraphTotalNumberAndValue(4) = GraphTotalNumberAndValue(4) + dtTable.Rows(j).Item("CouponDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(j).Item("OtherPercentDiscount")) Then
                    NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("OtherPercentDiscount")
                    GraphTotalNumberAndValue(6) = GraphTotalNumberAndValue(6) + dtTable.Rows(j).Item("OtherPercentDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(j).Item("EachProductOtherDiscount")) Then
                    NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("EachProductOtherDiscount")
                    GraphTotalNumberAndValue(6) = GraphTotalNumberAndValue(6) + dtTable.Rows(j).Item("EachProductOtherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(j).Item("VoucherDiscount")) Then
                    NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("VoucherDiscount")
                    GraphTotalNumberAndValue(5) = GraphTotalNumberAndValue(5) + dtTable.Rows(j).Item("VoucherDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(j).Item("OtherAmountDiscount")) Then
                    NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("OtherAmountDiscount")
                    GraphTotalNumberAndValue(6) = GraphTotalNumberAndValue(6) + dtTable.Rows(j).Item("OtherAmountDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(j).Item("PricePromotionDiscount")) Then
                    NetSubTotal = NetSubTotal + dtTable.Rows(j).Item("PricePromotionDiscount")
                    GraphTotalNumberAndValue(1) = GraphTotalNumberAndValue(1) + dtTable.Rows(j).Item("PricePromotionDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(j).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(j).Item("Price")) Then
                    NetSubTotal = NetSubTotal + (dtTable.Rows(j).Item("RetailPrice") - dtTable.Rows(j).Item("Price"))
                    GraphTotalNumberAndValue(1) = GraphTotalNumberAndValue(1) + (dtTable.Rows(j).Item("RetailPrice") - dtTable.Rows(j).Item("Price"))
                End If

            End If

            ' The transaction total is gross price plus the VAT-exclusive amount plus service
            ' charge with its VAT, less the discounts. For example, RetailPrice 100,
            ' TransactionExcludeVAT 7, ServiceCharge 10, ServiceChargeVAT 0.70 and discounts of 5
            ' give 107 + 10.70 - 5 = 112.70. These four columns are read without null checks, so
            ' they must hold numbers.
            TransactionSummary = (dtTable.Rows(j).Item("RetailPrice") + dtTable.Rows(j).Item("TransactionExcludeVAT") + dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT")) - NetSubTotal
            rowGraph = dtGraph.NewRow()
            ' The row label depends on what SaleDate holds. A date gives its day of the month for
            ' the graph and a date-only string for the table. A number gives a range label. Any
            ' other text is either a receipt key or shown as it is.
            If IsDate(dtTable.Rows(j).Item("SaleDate")) Then
                rowGraph.Item("Description") = Day(dtTable.Rows(j).Item("SaleDate"))
                DateStr = DateTimeUtil.FormatDateTime(dtTable.Rows(j).Item("SaleDate"), "DateOnly")
            Else
                ' A numeric SaleDate is labelled as a span up to the next value: 13 becomes "13 -
                ' 14" in both the graph and the table.
                If IsNumeric(dtTable.Rows(j).Item("SaleDate")) Then
                    ''**convert to integer
                    intdate = dtTable.Rows(j).Item("SaleDate") + 1
                    rowGraph.Item("Description") = dtTable.Rows(j).Item("SaleDate").ToString & " - " & intdate.ToString
                    DateStr = dtTable.Rows(j).Item("SaleDate").ToString & " - " & intdate.ToString
                Else
                    ' Text containing both "T=" and "C=" marks a receipt row. Its header is the
                    ' row's own DocumentTypeHeader when DocType is 37 or the FrontSystemType
                    ' property is 1. Otherwise it is DocTypeHeader2 for DocType 35 and
                    ' DocTypeHeader1 for the rest, and those two are loaded only in receipt mode.
                    If dtTable.Rows(j).Item("SaleDate").IndexOf("T=") >= 0 _
                    And dtTable.Rows(j).Item("SaleDate").IndexOf("C=") >= 0 Then
                        DocTypeHeader = ""
                        If dtTable.Rows(j).Item("DocType") = 37 Then
                            If Not IsDBNull(dtTable.Rows(j).Item("DocumentTypeHeader")) Then
                                DocTypeHeader = dtTable.Rows(j).Item("DocumentTypeHeader")
                            End If
                        ElseIf dtProperty.Rows(0).Item("FrontSystemType") = 1 Then
                            If Not IsDBNull(dtTable.Rows(j).Item("DocumentTypeHeader")) Then
                                DocTypeHeader = dtTable.Rows(j).Item("DocumentTypeHeader")
                            End If
                        ElseIf dtTable.Rows(j).Item("DocType") = 35 Then
                            DocTypeHeader = DocTypeHeader2
                        Else
                            DocTypeHeader = DocTypeHeader1
                        End If
                        ' When any of ReceiptID, ReceiptMonth or ReceiptYear is null the receipt
                        ' number is "-", and the row label is then plain text with no link.
                        If IsDBNull(dtTable.Rows(j).Item("ReceiptID")) _
                    Or IsDBNull(dtTable.Rows(j).Item("ReceiptMonth")) _
                    Or IsDBNull(dtTable.Rows(j).Item("ReceiptYear")) Then
                            ReceiptIDfrontSystem = "-"
                        Else
                            ReceiptIDfrontSystem = FormatDocNumber.GetReceiptHeader(DocTypeHeader, dtTable.Rows(j).Item("ReceiptYear"), dtTable.Rows(j).Item("ReceiptMonth"), dtTable.Rows(j).Item("ReceiptID"))
                        End If

                        ' When DocTypeHeader is not null, a second number built from DocTypeHeader
                        ' and the FReceipt columns is added on a new line under the receipt
                        ' number. Otherwise strD is cleared, so a value from the previous row is
                        ' not carried over.
                        If Not IsDBNull(dtTable.Rows(j).Item("DocTypeHeader")) Then
                            strD = "<br>" & FormatDocNumber.GetReceiptHeader(dtTable.Rows(j).Item("DocTypeHeader"), dtTable.Rows(j).Item("FReceiptYear"), dtTable.Rows(j).Item("FReceiptMonth"), dtTable.Rows(j).Item("FReceiptID"))
                        Else
                            strD = ""
                        End If

                        ' The receipt number becomes a link that opens BillDetails.aspx in a new
                        ' window for this ComputerID, ShopID and TransactionID. The graph point
                        ' receives the same HTML as its description.
                        If ReceiptIDfrontSystem <> "-" Then
                            DateStr = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(j).Item("ComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtTable.Rows(j).Item("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & ReceiptIDfrontSystem & "</a>" & strD
                        Else
                            DateStr = ReceiptIDfrontSystem
                        End If
                        rowGraph.Item("Description") = DateStr
                    Else
                        ' Any other SaleDate text is used unchanged, both as the graph label and
                        ' in the table cell.
                        rowGraph.Item("Description") = dtTable.Rows(j).Item("SaleDate")
                        DateStr = dtTable.Rows(j).Item("SaleDate")
                    End If
                End If
            End If
            rowGraph.Item("Value1") = TransactionSummary
            dtGraph.Rows.Add(rowGraph)

            '*******
            If DisplayReceipt Or ViewOption = 1 Or ViewOption = 2 Or ViewOption = 4 Then
                ' Key of the previous row, written as ZoneID:SessionID. It is compared below with
                ' the current key to decide whether a session summary is due.
                If j > 0 Then
                    OldZoneSession = dtTable.Rows(j - 1).Item("ZoneID").ToString & ":" & dtTable.Rows(j - 1).Item("SessionID").ToString
                    OldSessionID2 = dtTable.Rows(j - 1).Item("SessionID").ToString
                    OldZoneID2 = dtTable.Rows(j - 1).Item("ZoneID").ToString
                End If
            End If

            '*******
            PayStr = "smallText"
            If DisplayReceipt Or ViewOption = 1 Or ViewOption = 2 Or ViewOption = 4 Then
                ' Key of the current row. With grouping off it stays empty, and so does
                ' OldZoneStr, so no subtotal or zone header rows are ever written.
                NewZoneSessionID = dtTable.Rows(j).Item("ZoneID").ToString & ":" & dtTable.Rows(j).Item("SessionID").ToString
            End If
            ' A change of key starts a new group. Take the keys "1:5", "1:5", "1:6", "2:6": the
            ' second row writes nothing extra, and the third writes a session summary and then a
            ' zone header. The fourth writes a session summary, a zone summary and then a zone
            ' header. Each zone header therefore follows the summaries of the group that just
            ' ended.
            If (DisplayReceipt Or ViewOption = 1 Or ViewOption = 2 Or ViewOption = 4) And OldZoneStr <> NewZoneSessionID Then

                ' No summary is due on the first row, since no group has finished yet.
                If j > 0 And OldZoneSession <> NewZoneSessionID Then
                    Str2.Append("<tr bgColor=""#f0f0f0"">")
                    Str2.Append("<td align=""right"" colspan=""" & ColSpan.ToString & """ class=""smallText"">Session Summary</td>")
                    If Not DisplayReceipt Then
                        ' The bill-count cell appears only outside receipt mode, matching the bill
                        ' column of the detail rows.
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalBill, "##,##0") & "</td>")
                    End If
                    Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionTotal, "##,##0.00") & "</td>")
                    Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionDiscount, "##,##0.00") & "</td>")

                    ' The "V" layout writes service charge, total, VATable and VAT. The "E" layout
                    ' writes service charge and total net of VAT, VATable net of VAT, VAT, and
                    ' then the total including VAT.
                    If val = "V" Then
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalServiceCharge, "##,##0.00") & "</td>")
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalPayment, "##,##0.00") & "</td>")
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionVATable, "##,##0.00") & "</td>")
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionVAT, "##,##0.00") & "</td>")
                    Else
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalServiceCharge - SessionTotalServiceChargeVAT, "##,##0.00") & "</td>")
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalPayment - SessionTotalTransactionVAT, "##,##0.00") & "</td>")
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionVATable - SessionTotalTransactionVAT, "##,##0.00") & "</td>")
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionVAT, "##,##0.00") & "</td>")
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalPayment, "##,##0.00") & "</td>")
                    End If

                    For i = 0 To PayTypeList.Rows.Count - 1
                        Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(SessionPayTypeTotal(i), "##,##0.00") & "</td>")
                    Next
                    Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalCash, "##,##0.00") & "</td>")
                    ' The last cell shows the session's payments less its transaction totals. It
                    ' appears only while the shop totals gathered so far differ; when they match
                    ' it shows a dash.
                    If ShopTotalTransactionTotal <> TotalPayment Then
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalCash - SessionTotalPayment, "##,##0.00") & "</td>")
                    Else
                        Str2.Append("<td align=""right"" class=""smallText"">-</td>")
                    End If

                    'Zone Summary
                    If dtTable.Rows(j - 1).Item("ZoneID") <> dtTable.Rows(j).Item("ZoneID") Then
                        ' A zone summary follows the session summary only when ZoneID differs
                        ' between the previous row and the current one. The zone totals are then
                        ' zeroed so that the next zone starts from 0.
                        Str2.Append("<tr bgColor=""#f0f0f0"">")
                        Str2.Append("<td align=""right"" colspan=""" & ColSpan.ToString & """ class=""smallText"">Zone Summary</td>")
                        If Not DisplayReceipt Then
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalBill, "##,##0") & "</td>")
                        End If
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionTotal, "##,##0.00") & "</td>")
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionDiscount, "##,##0.00") & "</td>")
                        If val = "V" Then
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalServiceCharge, "##,##0.00") & "</td>")
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalPayment, "##,##0.00") & "</td>")
                        Else
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalServiceCharge - ZoneTotalServiceChargeVAT, "##,##0.00") & "</td>")
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalPayment - ZoneTotalTransactionVAT, "##,##0.00") & "</td>")
                        End If

                        If val = "V" Then
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionVATable, "##,##0.00") & "</td>")
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionVAT, "##,##0.00") & "</td>")
                        Else
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionVATable - ZoneTotalTransactionVAT, "##,##0.00") & "</td>")
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionVAT, "##,##0.00") & "</td>")
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalPayment, "##,##0.00") & "</td>")
                        End If

                        For i = 0 To PayTypeList.Rows.Count - 1
                            Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(ZonePayTypeTotal(i), "##,##0.00") & "</td>")
                        Next
                        Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalCash, "##,##0.00") & "</td>")
                        If ShopTotalTransactionTotal <> TotalPayment Then
                            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalCash - ZoneTotalPayment, "##,##0.00") & "</td>")
                        Else
                            Str2.Append("<td align=""right"" class=""smallText"">-</td>")
                        End If
                        '**reset zone totals for each zone.
                        ZoneTotalTransactionTotal = 0
                        ZoneTotalTransactionDiscount = 0
                        ZoneTotalServiceCharge = 0
                        ZoneTotalServiceChargeVAT = 0
                        ZoneTotalBeforeVAT = 0
                        ZoneTotalTransactionVAT = 0
                        ZoneTotalPayment = 0
                        ZoneTotalTransactionVATable = 0
                        ZoneTotalCash = 0
                        ZoneTotalBill = 0
                    End If
                    '**reset session totals for each session.
                    SessionTotalTransactionTotal = 0
                    SessionTotalTransactionDiscount = 0
                    SessionTotalServiceCharge = 0
                    SessionTotalServiceChargeVAT = 0
                    SessionTotalBeforeVAT = 0
                    SessionTotalTransactionVAT = 0
                    SessionTotalPayment = 0
                    SessionTotalTransactionVATable = 0
                    SessionTotalCash = 0
                    SessionTotalBill = 0
                    ' Session pay-type totals are zeroed at every break, but zone pay-type totals
                    ' only when the zone changes, matching the resets of the scalar totals above.
                    For i = 0 To PayTypeList.Rows.Count - 1
                        SessionPayTypeTotal(i) = 0
                        '***reset zone payment
                        If dtTable.Rows(j - 1).Item("ZoneID") <> dtTable.Rows(j).Item("ZoneID") Then
                            ZonePayTypeTotal(i) = 0
                        End If
                    Next
                End If
                ' The zone header row is one cell spanning the whole row width, which is ColNum
                ' plus the number of pay types, for example 10 + 4 = 14. In receipt mode it also
                ' shows the session's open and close times.
                Str2.Append("<tr bgColor=""white"">")
                If DisplayReceipt Then
                    Str2.Append("<td colspan=""" + (ColNum + PayTypeList.Rows.Count).ToString + """ align=""left"" class=""" + PayStr + """>Zone:" + dtTable.Rows(j).Item("ZoneName") + "; Session:" + dtTable.Rows(j).Item("OpenSessionDateTime") + " to " + dtTable.Rows(j).Item("CloseSessionDateTime") + "</td>")
                Else
                    Str2.Append("<td colspan=""" + (ColNum + PayTypeList.Rows.Count).ToString + """ align=""left"" class=""" + PayStr + """>Zone:" + dtTable.Rows(j).Item("ZoneName") + "</td>")
                End If
                Str2.Append("</tr>")

            End If

            ' In receipt mode only status 2 receipts feed the footer, zone and session totals.
            ' Other receipts are still written, but in red and with "(Voided)" after the label.
            ' Bill counts are not summed in this mode, because no bill column is shown.
            If DisplayReceipt Then
                If dtTable.Rows(j).Item("TransactionStatusID") = 2 Then
                    PayStr = "smallText"
                    If val = "V" Then
                        FooterSummary = FooterSummary + (dtTable.Rows(j).Item("RetailPrice") + dtTable.Rows(j).Item("TransactionExcludeVAT"))
                    Else
                        FooterSummary = FooterSummary + dtTable.Rows(j).Item("RetailPrice")
                    End If
                    TotalTransactionDiscount = TotalTransactionDiscount + NetSubTotal
                    FooterSummaryServiceCharge = FooterSummaryServiceCharge + (dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT"))
                    FooterSummaryServiceChargeVAT = FooterSummaryServiceChargeVAT + dtTable.Rows(j).Item("ServiceChargeVAT")
                    FooterSummaryVATable = FooterSummaryVATable + (TransactionSummary - dtTable.Rows(j).Item("TransactionVAT"))
                    FooterSummaryVAT = FooterSummaryVAT + dtTable.Rows(j).Item("TransactionVAT")
                    ShopTotalTransactionTotal = ShopTotalTransactionTotal + TransactionSummary
                    ' The footer VATable cell is this sum of the TransactionVATable column, not a
                    ' value derived from the totals.
                    ShopTotalTransactionVATable = ShopTotalTransactionVATable + dtTable.Rows(j).Item("TransactionVATable")
                    '***zone totals
                    If val = "V" Then
                        ZoneTotalTransactionTotal = ZoneTotalTransactionTotal + (dtTable.Rows(j).Item("RetailPrice") + dtTable.Rows(j).Item("TransactionExcludeVAT"))
                    Else
                        ZoneTotalTransactionTotal = ZoneTotalTransactionTotal + dtTable.Rows(j).Item("RetailPrice")
                    End If
                    ZoneTotalTransactionDiscount = ZoneTotalTransactionDiscount + NetSubTotal
                    ZoneTotalServiceCharge = ZoneTotalServiceCharge + (dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT"))
                    ZoneTotalServiceChargeVAT = ZoneTotalServiceChargeVAT + dtTable.Rows(j).Item("ServiceChargeVAT")
                    ZoneTotalBeforeVAT = ZoneTotalBeforeVAT + (TransactionSummary - dtTable.Rows(j).Item("TransactionVAT"))
                    ZoneTotalTransactionVAT = ZoneTotalTransactionVAT + dtTable.Rows(j).Item("TransactionVAT")
                    ' ZoneTotalPayment and SessionTotalPayment add up transaction totals, not
                    ' payments. Payments go into ZoneTotalCash and SessionTotalCash in the payment
                    ' loop, and the summary difference cell compares the two.
                    ZoneTotalPayment = ZoneTotalPayment + TransactionSummary
                    ZoneTotalTransactionVATable = ZoneTotalTransactionVATable + dtTable.Rows(j).Item("TransactionVATable")
                    '***session totals
                    If val = "V" Then
                        SessionTotalTransactionTotal = SessionTotalTransactionTotal + (dtTable.Rows(j).Item("RetailPrice") + dtTable.Rows(j).Item("TransactionExcludeVAT"))
                    Else
                        SessionTotalTransactionTotal = SessionTotalTransactionTotal + dtTable.Rows(j).Item("RetailPrice")
                    End If
                    SessionTotalTransactionDiscount = SessionTotalTransactionDiscount + NetSubTotal
                    SessionTotalServiceCharge = SessionTotalServiceCharge + (dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT"))
                    SessionTotalServiceChargeVAT = SessionTotalServiceChargeVAT + dtTable.Rows(j).Item("ServiceChargeVAT")
                    SessionTotalBeforeVAT = SessionTotalBeforeVAT + (TransactionSummary - dtTable.Rows(j).Item("TransactionVAT"))
                    SessionTotalTransactionVAT = SessionTotalTransactionVAT + dtTable.Rows(j).Item("TransactionVAT")
                    SessionTotalPayment = SessionTotalPayment + TransactionSummary
                    SessionTotalTransactionVATable = SessionTotalTransactionVATable + dtTable.Rows(j).Item("TransactionVATable")
                Else
                    PayStr = "smallRedText"
                    DateStr = DateStr & " (Voided)"
                End If

            Else

                ' Outside receipt mode every row feeds the totals, including the bill counts kept
                ' for the zone and session summaries. In both modes the footer, zone and session
                ' totals use gross price plus the VAT-exclusive amount in the "V" layout, and
                ' gross price alone in "E".
                PayStr = "smallText"
                If val = "V" Then
                    FooterSummary = FooterSummary + (dtTable.Rows(j).Item("RetailPrice") + dtTable.Rows(j).Item("TransactionExcludeVAT"))
                Else
                    FooterSummary = FooterSummary + dtTable.Rows(j).Item("RetailPrice")
                End If
                TotalTransactionDiscount = TotalTransactionDiscount + NetSubTotal
                FooterSummaryServiceCharge = FooterSummaryServiceCharge + (dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT"))
                FooterSummaryServiceChargeVAT = FooterSummaryServiceChargeVAT + dtTable.Rows(j).Item("ServiceChargeVAT")
                FooterSummaryVATable = FooterSummaryVATable + (TransactionSummary - dtTable.Rows(j).Item("TransactionVAT"))
                FooterSummaryVAT = FooterSummaryVAT + dtTable.Rows(j).Item("TransactionVAT")
                ShopTotalTransactionTotal = ShopTotalTransactionTotal + TransactionSummary
                ShopTotalTransactionVATable = ShopTotalTransactionVATable + dtTable.Rows(j).Item("TransactionVATable")
                '***zone totals
                If val = "V" Then
                    ZoneTotalTransactionTotal = ZoneTotalTransactionTotal + (dtTable.Rows(j).Item("RetailPrice") + dtTable.Rows(j).Item("TransactionExcludeVAT"))
                Else
                    ZoneTotalTransactionTotal = ZoneTotalTransactionTotal + dtTable.Rows(j).Item("RetailPrice")
                End If
                ZoneTotalTransactionDiscount = ZoneTotalTransactionDiscount + NetSubTotal
                ZoneTotalServiceCharge = ZoneTotalServiceCharge + (dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT"))
                ZoneTotalServiceChargeVAT = ZoneTotalServiceChargeVAT + dtTable.Rows(j).Item("ServiceChargeVAT")
                ZoneTotalBeforeVAT = ZoneTotalBeforeVAT + (TransactionSummary - dtTable.Rows(j).Item("TransactionVAT"))
                ZoneTotalTransactionVAT = ZoneTotalTransactionVAT + dtTable.Rows(j).Item("TransactionVAT")
                ZoneTotalPayment = ZoneTotalPayment + TransactionSummary
                ZoneTotalTransactionVATable = ZoneTotalTransactionVATable + dtTable.Rows(j).Item("TransactionVATable")
                ZoneTotalBill = ZoneTotalBill + dtTable.Rows(j).Item("TotalBill")
                '***session totals
                If val = "V" Then
                    SessionTotalTransactionTotal = SessionTotalTransactionTotal + (dtTable.Rows(j).Item("RetailPrice") + dtTable.Rows(j).Item("TransactionExcludeVAT"))
                Else
                    SessionTotalTransactionTotal = SessionTotalTransactionTotal + dtTable.Rows(j).Item("RetailPrice")
                End If
                SessionTotalTransactionDiscount = SessionTotalTransactionDiscount + NetSubTotal
                SessionTotalServiceCharge = SessionTotalServiceCharge + (dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT"))
                SessionTotalServiceChargeVAT = SessionTotalServiceChargeVAT + dtTable.Rows(j).Item("ServiceChargeVAT")
                SessionTotalBeforeVAT = SessionTotalBeforeVAT + (TransactionSummary - dtTable.Rows(j).Item("TransactionVAT"))
                SessionTotalTransactionVAT = SessionTotalTransactionVAT + dtTable.Rows(j).Item("TransactionVAT")
                SessionTotalPayment = SessionTotalPayment + TransactionSummary
                SessionTotalTransactionVATable = SessionTotalTransactionVATable + dtTable.Rows(j).Item("TransactionVATable")
                SessionTotalBill = SessionTotalBill + dtTable.Rows(j).Item("TotalBill")

            End If

            ' The row starts with the label cell, then the optional table-name and bill-count
            ' cells, then the money cells of the chosen layout.
            Str2.Append("<tr bgColor=""white"">")

            Str2.Append("<td align=""left"" class=""" & PayStr & """>" & DateStr & "</td>")

            If DisplayReceipt And DiscountTypeIsLineItemLevel Then
                Str2.Append("<td align=""left"" class=""" + PayStr + """>" + dtTable.Rows(j).Item("TableName") + "</td>")
            End If

            ' The bill count is summed into the footer total here, next to its cell, rather than
            ' with the other running totals above.
            If Not DisplayReceipt Then
                TotalTotalBill = TotalTotalBill + dtTable.Rows(j).Item("TotalBill")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(dtTable.Rows(j).Item("TotalBill"), "##,##0") & "</td>")
            End If

            ' "V" layout row: gross price with the VAT-exclusive amount, discount, service charge
            ' with VAT, transaction total, VATable and VAT.
            If val = "V" Then
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(dtTable.Rows(j).Item("RetailPrice") + dtTable.Rows(j).Item("TransactionExcludeVAT"), "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(NetSubTotal, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(dtTable.Rows(j).Item("ServiceCharge") + dtTable.Rows(j).Item("ServiceChargeVAT"), "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(TransactionSummary, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(dtTable.Rows(j).Item("TransactionVATable"), "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(dtTable.Rows(j).Item("TransactionVAT"), "##,##0.00") & "</td>")

            Else
                ' "E" layout row: gross price, discount, service charge without its VAT, total
                ' less VAT, VATable less VAT, VAT, and last the total including VAT. With the
                ' 112.70 example and a TransactionVAT of 7.37, the fourth cell shows 105.33.
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(dtTable.Rows(j).Item("RetailPrice"), "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(NetSubTotal, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(dtTable.Rows(j).Item("ServiceCharge"), "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(TransactionSummary - dtTable.Rows(j).Item("TransactionVAT"), "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(dtTable.Rows(j).Item("TransactionVATable") - dtTable.Rows(j).Item("TransactionVAT"), "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(dtTable.Rows(j).Item("TransactionVAT"), "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(TransactionSummary, "##,##0.00") & "</td>")
            End If

            'Payment
            PaySum = 0
            ' Per-row payment accumulators, zeroed for each row. PaySum feeds the paid cell,
            ' prepaidAmountByTrans the prepaid cells and RowPayDiscount the net cell.
            prepaidAmountByTrans = 0
            RowPayDiscount = 0
            ' For each pay type, the payments are scanned for rows with the same PayTypeID and the
            ' same KeyColumn value, compared as text. Each match appends its own cell, so the cells
            ' line up with the pay type columns only when there is at most one payment row per pay
            ' type and transaction. A pay type with no match gets a dash.
            For i = 0 To PayTypeList.Rows.Count - 1
                HaveValue = False
                ' Every payment row is scanned for every pay type, so the work grows with report
                ' rows times pay types times payment rows.
                For cnt = 0 To PayTypeData.Rows.Count - 1

                    If PayTypeData.Rows(cnt).Item("PayTypeID") = PayTypeList.Rows(i).Item("PayTypeID") _
                    And dtTable.Rows(j).Item(KeyColumn).ToString = PayTypeData.Rows(cnt).Item(KeyColumn).ToString Then
                        ' Payments of a receipt whose status is not 2 are shown in red but kept
                        ' out of every total. PaySum and RowPayDiscount still include them,
                        ' which is why the difference cell below prints a dash for such receipts.
                        If DisplayReceipt Then
                            If dtTable.Rows(j).Item("TransactionStatusID") = 2 Then
                                PayStr = "smallText"
                                ' Each payment adds to the shop column total and to the overall
                                ' TotalPayment. The session and zone cash totals take the payments
                                ' of every pay type, not only one kind.
                                ShopTotalPayTypeTotal(i) = ShopTotalPayTypeTotal(i) + PayTypeData.Rows(cnt).Item("TotalPay")
                                ShopTotalPayTypeDiscountTotal(i) = ShopTotalPayTypeDiscountTotal(i) + PayTypeData.Rows(cnt).Item("TotalPayDiscount")
                                TotalPayment = TotalPayment + PayTypeData.Rows(cnt).Item("TotalPay")
                                SessionTotalCash = SessionTotalCash + PayTypeData.Rows(cnt).Item("TotalPay")
                                ZoneTotalCash = ZoneTotalCash + PayTypeData.Rows(cnt).Item("TotalPay")
                                SessionPayTypeTotal(i) = SessionPayTypeTotal(i) + PayTypeData.Rows(cnt).Item("TotalPay")
                                ZonePayTypeTotal(i) = ZonePayTypeTotal(i) + PayTypeData.Rows(cnt).Item("TotalPay")
                            Else
                                PayStr = "smallRedText"
                            End If
                        Else
                            PayStr = "smallText"
                            ShopTotalPayTypeTotal(i) = ShopTotalPayTypeTotal(i) + PayTypeData.Rows(cnt).Item("TotalPay")
                            ShopTotalPayTypeDiscountTotal(i) = ShopTotalPayTypeDiscountTotal(i) + PayTypeData.Rows(cnt).Item("TotalPayDiscount")
                            TotalPayment = TotalPayment + PayTypeData.Rows(cnt).Item("TotalPay")
                            SessionTotalCash = SessionTotalCash + PayTypeData.Rows(cnt).Item("TotalPay")
                            ZoneTotalCash = ZoneTotalCash + PayTypeData.Rows(cnt).Item("TotalPay")
                            SessionPayTypeTotal(i) = SessionPayTypeTotal(i) + PayTypeData.Rows(cnt).Item("TotalPay")
                            ZonePayTypeTotal(i) = ZonePayTypeTotal(i) + PayTypeData.Rows(cnt).Item("TotalPay")
                        End If
                        ' A payment whose pay type has IsSale 1 counts only as a sale payment. Any
                        ' other payment is also added to this row's prepaid amount.
                        If PayTypeData.Rows(cnt).Item("IsSale") = 1 Then
                            'Only sum Payment for non paid by credit money
                        Else
                            'sum credit money prepaid
                            prepaidAmountByTrans = prepaidAmountByTrans + PayTypeData.Rows(cnt).Item("TotalPay")
                        End If

                        ' A payment with a discount shows both values, such as "120.00/6.00"; a
                        ' payment without one shows only the amount.
                        If PayTypeData.Rows(cnt).Item("TotalPayDiscount") > 0 Then
                            Str2.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & PayStr & """>" & Format(PayTypeData.Rows(cnt).Item("TotalPay"), "##,##0.00") & "/" & Format(PayTypeData.Rows(cnt).Item("TotalPayDiscount"), "##,##0.00") & "</td>")
                        Else
                            Str2.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & PayStr & """>" & Format(PayTypeData.Rows(cnt).Item("TotalPay"), "##,##0.00") & "</td>")
                        End If
                        RowPayDiscount = RowPayDiscount + PayTypeData.Rows(cnt).Item("TotalPayDiscount")
                        PaySum = PaySum + PayTypeData.Rows(cnt).Item("TotalPay")
                        HaveValue = True
                    End If
                Next cnt
                ' A pay type with no payment for this row still gets a dash, which keeps the row's
                ' cells in step with the pay-type columns.
                If Not HaveValue Then
                    Str2.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">-</td>")
                End If
            Next i
            ' The paid cell and the cells after it use PayStr as the last matching payment left
            ' it, so a voided receipt that has payments stays red.
            Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(PaySum, "##,##0.00") & "</td>")
            ' The cell shows paid minus total; for example, 120 paid on a 112.70 total shows 7.30.
            ' When the two amounts are equal it shows a dash.
            If TransactionSummary <> PaySum Then
                If DisplayReceipt Then
                    If dtTable.Rows(j).Item("TransactionStatusID") = 2 Then
                        Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(PaySum - TransactionSummary, "##,##0.00") & "</td>")
                    Else
                        Str2.Append("<td align=""right"" class=""" & PayStr & """>-</td>")
                    End If
                Else
                    Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(PaySum - TransactionSummary, "##,##0.00") & "</td>")
                End If
            Else
                Str2.Append("<td align=""right"" class=""" & PayStr & """>-</td>")
            End If

            ' One bracketed cell per not-in-revenue type, read from the column named
            ' TotalNotInRevenue plus the type's NotInRevenueID. A null shows a dash and is left
            ' out of both the row sum and the per-type totals.
            If EnableNotInRevenue Then
                TotalValueNotInRevenue = 0
                VoucherNotInRevenueAmount = 0
                For k = 0 To dtNotInRevenueType.Rows.Count - 1

                    If Not IsDBNull(dtTable.Rows(j).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(k).Item("NotInRevenueID").ToString)) Then
                        Str2.Append("<td align=""right"" class=""" & PayStr & """>(" & Format(dtTable.Rows(j).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(k).Item("NotInRevenueID").ToString), "##,##0.00") & ")</td>")
                        TotalValueNotInRevenue = TotalValueNotInRevenue + dtTable.Rows(j).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(k).Item("NotInRevenueID").ToString)
                        TotalNotInRevenue(k) = TotalNotInRevenue(k) + dtTable.Rows(j).Item("TotalNotInRevenue" & dtNotInRevenueType.Rows(k).Item("NotInRevenueID").ToString)
                    Else
                        Str2.Append("<td align=""right"" class=""" & PayStr & """>-</td>")
                    End If

                Next

                ' The used-package amount gets its own cell. Unlike the types above, it is added
                ' back in the net cell.
                If Not IsDBNull(dtTable.Rows(j).Item("TotalUsedPackage")) Then
                    Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(dtTable.Rows(j).Item("TotalUsedPackage"), "##,##0.00") & "</td>")
                    VoucherNotInRevenueAmount = dtTable.Rows(j).Item("TotalUsedPackage")
                    TotalVoucherNotInRevenueAmount = TotalVoucherNotInRevenueAmount + dtTable.Rows(j).Item("TotalUsedPackage")
                Else
                    Str2.Append("<td align=""right"" class=""" & PayStr & """>-</td>")
                End If
            End If
            ' Net of payment discounts and not-in-revenue amounts, with the used-package amount
            ' added back. For example, paid 120, pay discount 5, not-in-revenue 10 and package 4
            ' give 120 - 5 - 10 + 4 = 109. When EnableNotInRevenue is off, the last two values
            ' stay 0.
            If ShowPrepaidDiscountColumn Then
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(PaySum - RowPayDiscount - TotalValueNotInRevenue + VoucherNotInRevenueAmount, "##,##0.00") & "</td>")
            End If
            ' The prepaid cell shows the prepaid part of this row's payments, or a dash when it is
            ' zero, followed by the rest. Paid 120 with 20 prepaid shows 20.00 and then 100.00.
            If ShowPrepaidColumn Then
                If prepaidAmountByTrans > 0 Then
                    Str2.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & PayStr & """>" & Format(prepaidAmountByTrans, "##,##0.00") & "</td>")
                Else
                    Str2.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & PayStr & """>-</td>")
                End If
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(PaySum - prepaidAmountByTrans, "##,##0.00") & "</td>")
            End If
            Str2.Append("</tr>")

            ' The current key is stored after the row is written, so the next row compares against
            ' it.
            If DisplayReceipt Or ViewOption = 1 Or ViewOption = 2 Or ViewOption = 4 Then
                OldZoneID = dtTable.Rows(j).Item("ZoneID")
                OldSessionID = dtTable.Rows(j).Item("SessionID")
                OldZoneStr = dtTable.Rows(j).Item("ZoneID").ToString & ":" & dtTable.Rows(j).Item("SessionID").ToString
            End If
        Next j

        'Print last zone and session
        If DisplayReceipt Or ViewOption = 1 Or ViewOption = 2 Or ViewOption = 4 Then
            ' After the loop, the last group's session and zone summaries are written once, in the
            ' same layout as the summaries inside the loop. With an empty dtTable and grouping on,
            ' both rows still appear with zero totals.
            Str2.Append("<tr bgColor=""#f0f0f0"">")
            Str2.Append("<td align=""right"" colspan=""" & ColSpan.ToString & """ class=""smallText"">Session Summary</td>")
            If Not DisplayReceipt Then
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalBill, "##,##0") & "</td>")
            End If
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionTotal, "##,##0.00") & "</td>")
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionDiscount, "##,##0.00") & "</td>")

            If val = "V" Then
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalServiceCharge, "##,##0.00") & "</td>")
            Else
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalServiceCharge - SessionTotalServiceChargeVAT, "##,##0.00") & "</td>")
            End If

            If val = "V" Then
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalPayment, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionVATable, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionVAT, "##,##0.00") & "</td>")
            Else
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalPayment - SessionTotalTransactionVAT, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionVATable - SessionTotalTransactionVAT, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalTransactionVAT, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalPayment, "##,##0.00") & "</td>")
            End If

            For i = 0 To PayTypeList.Rows.Count - 1
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(SessionPayTypeTotal(i), "##,##0.00") & "</td>")
            Next
            ' Sum of the payments of every pay type in the last session. The next cell compares it
            ' with the session's transaction totals.
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalCash, "##,##0.00") & "</td>")

            If ShopTotalTransactionTotal <> TotalPayment Then
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(SessionTotalCash - SessionTotalPayment, "##,##0.00") & "</td>")
            Else
                Str2.Append("<td align=""right"" class=""smallText"">-</td>")
            End If

            Str2.Append("<tr bgColor=""#f0f0f0"">")
            Str2.Append("<td align=""right"" colspan=""" & ColSpan.ToString & """ class=""smallText"">Zone Summary</td>")
            If Not DisplayReceipt Then
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalBill, "##,##0") & "</td>")
            End If
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionTotal, "##,##0.00") & "</td>")
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionDiscount, "##,##0.00") & "</td>")
            If val = "V" Then
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalServiceCharge, "##,##0.00") & "</td>")
            Else
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalServiceCharge - ZoneTotalServiceChargeVAT, "##,##0.00") & "</td>")
            End If
            If val = "V" Then
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalPayment, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionVATable, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionVAT, "##,##0.00") & "</td>")
            Else
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalPayment - ZoneTotalTransactionVAT, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionVATable - ZoneTotalTransactionVAT, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalTransactionVAT, "##,##0.00") & "</td>")
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalPayment, "##,##0.00") & "</td>")
            End If

            For i = 0 To PayTypeList.Rows.Count - 1
                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(ZonePayTypeTotal(i), "##,##0.00") & "</td>")
            Next
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalCash, "##,##0.00") & "</td>")
            If ShopTotalTransactionTotal <> TotalPayment Then
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(ZoneTotalCash - ZoneTotalPayment, "##,##0.00") & "</td>")
            Else
                Str2.Append("<td align=""right"" class=""smallText"">-</td>")
            End If

        End If

        '*****display Total Amount
        GrandTotalPrepaid = 0
        ' The grand-total row uses the shop-level totals, which in receipt mode hold only status 2
        ' receipts.
        Str2.Append("<tr bgColor=""#ebebeb"">")
        ' The label spans two cells when the table-name column is shown, so the footer lines up
        ' with the detail rows.
        If DisplayReceipt And DiscountTypeIsLineItemLevel Then
            Str2.Append("<td align=""right"" colspan=""2"" class=""smallText"">Grand Total</td>")
        Else
            Str2.Append("<td align=""right"" class=""smallText"">Summary</td>")
        End If

        If Not DisplayReceipt Then
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(TotalTotalBill, "##,##0") & "</td>")
        End If

        Str2.Append("<td align=""right"" class=""smallText"">" & Format(FooterSummary, "##,##0.00") & "</td>")
        Str2.Append("<td align=""right"" class=""smallText"">" & Format(TotalTransactionDiscount, "##,##0.00") & "</td>")
        If val = "V" Then
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(FooterSummaryServiceCharge, "##,##0.00") & "</td>")
        Else
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(FooterSummaryServiceCharge - FooterSummaryServiceChargeVAT, "##,##0.00") & "</td>")
        End If

        ' Same split as the detail rows: "V" shows total, VATable and VAT; "E" shows total less
        ' VAT, VATable less VAT, VAT, and then the total including VAT.
        If val = "V" Then
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ShopTotalTransactionTotal, "##,##0.00") & "</td>")
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ShopTotalTransactionVATable, "##,##0.00") & "</td>")
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(FooterSummaryVAT, "##,##0.00") & "</td>")
        Else
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ShopTotalTransactionTotal - FooterSummaryVAT, "##,##0.00") & "</td>")
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ShopTotalTransactionVATable - FooterSummaryVAT, "##,##0.00") & "</td>")
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(FooterSummaryVAT, "##,##0.00") & "</td>")
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(ShopTotalTransactionTotal, "##,##0.00") & "</td>")
        End If

        ' GrandTotalPrepaid ends up as the total of the pay types whose IsSale is not 1, which is
        ' the prepaid amount, and it feeds the prepaid footer cells.
        For i = 0 To PayTypeList.Rows.Count - 1
            If PayTypeList.Rows(i).Item("IsSale") = 1 Then
                PayStr = "smallText"
            Else
                PayStr = "smallText"
                GrandTotalPrepaid = GrandTotalPrepaid + ShopTotalPayTypeTotal(i)
            End If
            ' GrandTotalPayDiscount sums the pay discounts of all pay types for the footer net cell.
            GrandTotalPayDiscount = GrandTotalPayDiscount + ShopTotalPayTypeDiscountTotal(i)
            ' A pay type's footer cell adds its discount total after a slash when there is one;
            ' for example, 500 paid with a 20 discount gives "500.00/20.00".
            If ShopTotalPayTypeDiscountTotal(i) > 0 Then
                PayDiscountText = "/" & Format(ShopTotalPayTypeDiscountTotal(i), "##,##0.00")
            Else
                PayDiscountText = ""
            End If
            ' Every branch of this test writes the same cell, the pay type's shop total with its
            ' discount text, so the output does not depend on PayTypeID.
            If (PayTypeList.Rows(i).Item("PayTypeID") = 7 Or (PayTypeList.Rows(i).Item("PayTypeID") >= 10 And PayTypeList.Rows(i).Item("IsSale") = 1 And PayTypeList.Rows(i).Item("IsOtherReceipt") = 0)) Then

                Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(ShopTotalPayTypeTotal(i), "##,##0.00") & PayDiscountText & "</td>")

            Else
                If PayTypeList.Rows(i).Item("PayTypeID") = 2 Then
                    Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(ShopTotalPayTypeTotal(i), "##,##0.00") & PayDiscountText & "</td>")

                ElseIf PayTypeList.Rows(i).Item("PayTypeID") = 5 Then
                    Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(ShopTotalPayTypeTotal(i), "##,##0.00") & PayDiscountText & "</td>")

                ElseIf PayTypeList.Rows(i).Item("PayTypeID") = 3 Then
                    Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(ShopTotalPayTypeTotal(i), "##,##0.00") & PayDiscountText & "</td>")

                ElseIf PayTypeList.Rows(i).Item("PayTypeID") = 9 Then
                    Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(ShopTotalPayTypeTotal(i), "##,##0.00") & PayDiscountText & "</td>")

                Else
                    Str2.Append("<td align=""right"" class=""" & PayStr & """>" & Format(ShopTotalPayTypeTotal(i), "##,##0.00") & PayDiscountText & "</td>")

                End If
            End If

        Next

        ' Total paid over all pay types, then paid minus the transaction total. For example,
        ' 1,250.00 paid against 1,240.00 gives 10.00, and equal amounts give a dash.
        Str2.Append("<td align=""right"" class=""smallText"">" & Format(TotalPayment, "##,##0.00") & "</td>")
        If ShopTotalTransactionTotal <> TotalPayment Then
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(TotalPayment - ShopTotalTransactionTotal, "##,##0.00") & "</td>")
        Else
            Str2.Append("<td align=""right"" class=""smallText"">-</td>")
        End If
        ' Footer not-in-revenue cells. Each type with a positive total is shown in brackets and
        ' added to TotalNotInRevenueAmount. A zero or negative total shows a dash and is left out
        ' of the footer net.
        If EnableNotInRevenue Then
            For k = 0 To dtNotInRevenueType.Rows.Count - 1

                If TotalNotInRevenue(k) > 0 Then
                    ' Only the first type's total links to report_packagesummary.aspx, for the
                    ' same shop and for dates escaped by ScriptLinkQueryValue.
                    If k = 0 Then
                        Str2.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_packagesummary.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & ScriptLinkQueryValue(StartDate) & "&EndDate=" & ScriptLinkQueryValue(EndDate) & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">(" & Format(TotalNotInRevenue(k), "##,##0.00") & ")</a></td>")
                    Else
                        Str2.Append("<td align=""right"" class=""smallText"">(" & Format(TotalNotInRevenue(k), "##,##0.00") & ")</td>")
                    End If
                    TotalNotInRevenueAmount = TotalNotInRevenueAmount + TotalNotInRevenue(k)
                Else
                    Str2.Append("<td align=""right"" class=""smallText"">-</td>")
                End If

            Next

            ' A positive used-package total links to report_service_package.aspx for the same shop
            ' and dates.
            If TotalVoucherNotInRevenueAmount > 0 Then
                Str2.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_service_package.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & ScriptLinkQueryValue(StartDate) & "&EndDate=" & ScriptLinkQueryValue(EndDate) & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format(TotalVoucherNotInRevenueAmount, "##,##0.00") & "</a></td>")
            Else
                Str2.Append("<td align=""right"" class=""smallText"">-</td>")
            End If
        End If

        ' Footer net, built like the row net cell: total paid less all pay discounts and the
        ' positive not-in-revenue totals, plus the used-package total.
        If ShowPrepaidDiscountColumn Then
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(TotalPayment - GrandTotalPayDiscount - TotalNotInRevenueAmount + TotalVoucherNotInRevenueAmount, "##,##0.00") & "</td>")
        End If

        ' Footer prepaid pair: the prepaid total, or a dash when it is not above zero, then total
        ' paid less that prepaid total.
        If ShowPrepaidColumn Then
            If GrandTotalPrepaid > 0 Then
                Str2.Append("<td align=""right"" class=""smallText"">" & Format(GrandTotalPrepaid, "##,##0.00") & "</td>")
            Else
                Str2.Append("<td align=""right"" class=""smallText"">-</td>")
            End If
            Str2.Append("<td align=""right"" class=""smallText"">" & Format(TotalPayment - GrandTotalPrepaid, "##,##0.00") & "</td>")
        End If

        Str2.Append("</tr>")

        Str2.Append("</table>")

        ' Slot 0 of the graph array receives the overall discount total just before the array is
        ' handed on.
        GraphTotalNumberAndValue(0) = TotalTransactionDiscount
        ' SaleReportSummary receives the shop transaction total, the VAT total, the graph discount
        ' figures and the payment tables. Its HTML is appended after the closed table.
        SummaryHTML = SaleReportSummary(FinalSaleAmount, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, FooterSummaryVAT, ShopTotalTransactionTotal, GrandTotalVoid, _
        PaymentResult, PayByCreditMoney, GraphTotalNumberAndValue, True, False, objCnn)
        Str2.Append(SummaryHTML)

        Return Str2.ToString
    End Function

    ' Query value for a URL opened from a "JavaScript:" link: the link itself is percent-decoded once
    ' by the browser, so the escaped value is escaped a second time.
    Private Shared Function ScriptLinkQueryValue(ByVal value As String) As String
        ' A Nothing date gives an empty query value instead of an exception.
        If value Is Nothing Then
            Return ""
        End If
        ' For example, "a b&c" escapes to "a%20b%26c" and then to "a%2520b%2526c". The browser's
        ' decoding of the link turns it back into "a%20b%26c", which reaches the page as "a b&c".
        Return Uri.EscapeDataString(value).Replace("%", "%25")
    End Function
End Class
