' Builds the HTML body of a detailed sales report from dtTable, whose rows carry receipt,
' order-line and payment columns together, and returns it as one string. A single pass writes a
' heading for each receipt and one row per order line. When the receipt changes, it writes a
' closing block of summary, service charge, vatable, VAT, payment, promotion and staff rows taken
' from that receipt's last row; the same block is written once more after the loop for the final
' receipt. Per-receipt totals reset at each heading, while grand totals and a discount breakdown
' gather only rows whose TransactionStatusID is 2. Each new payment of such a receipt is also
' inserted into a DummyPayment table, which feeds SaleReportSummary when DisplaySummary is set and
' is then dropped.
Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.Database
Imports BackOfficeClass

Partial Public Class StReports

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Format Report By Details
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function SaleReportDetails(ByVal LangID As Int32, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Int32, ByVal ViewOption As Int32, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PayByCreditMoney As DataTable, ByVal DisplaySummary As Boolean, ByVal objCnn As MySqlConnection) As String

        ' Grouping compares each row only with the row before it. Rows of one receipt (same TID
        ' and CID) must therefore be adjacent, and rows of one order line (same OID) must follow
        ' each other. TID, CID and OID start at 0, so the first row opens a receipt unless all
        ' three of its IDs are 0. i numbers the lines within a receipt and stays 0 until the first
        ' heading is written.
        Dim i, TID, CID, OID As Int32
        Dim j, k As Int32
        Dim ProductNameSuffix As String
        ' detailVAT holds one line's RetailPrice minus Price gap. TotalRow holds the sum of that
        ' line's discount columns; together they make the line's discount cell.
        Dim detailVAT, ProductPrice, TotalRow As Double
        Dim PayTypeName, RowColor, DocHeader, Header, InvCode, MemberName As String
        Dim PayDetailIDs, ComputerIDs, TransactionIDs As String
        ' The *Key strings wrap one ID in commas so they can be searched for in the
        ' comma-delimited *IDs lists. PayInfo gathers the current receipt's payment rows until its
        ' closing block is written.
        Dim PayDetailIDKey, ComputerIDKey, TransactionIDKey, PayInfo, DocumentTypeHeader As String
        Dim DocumentTypeHeader2, FullTaxInvoiceDocumentTypeHeader As String
        Dim CBSmallTextClass As String
        Dim StrExcempt, ItemPromotion, VATString As String

        ' The Total* values and SumProductVATMinusForPaidBy belong to the current receipt and are
        ' zeroed at each receipt heading. The Grand* values, TotalVatableSaleTmp and
        ' RefundServiceChargeVAT run across the whole report and take only status-2 rows.
        Dim TotalAmount, TotalPrice, TotalDiscount, TotalVatableSale, TotalNaRefundVatableSale, TotalVatableInclAmount, SumProductVATMinusForPaidBy As Double
        Dim GrandVatableIncl, GrandTotalDetailVAT, GrandTotalDiscount, TotalVatableSaleTmp, GrandTotalRefund, GrandTotalPrice, GrandTotalServiceCharge, SumServiceChargeVAT, GrandVatable As Double
        Dim FinalSaleAmount, GrandTotalVoid As Double
        Dim RefundServiceChargeVAT As Double = 0

        Dim dtTable1, dtTable2, dtFullTax As DataTable
        Dim dtDocType, dtDocType2 As DataTable
        Dim objDoc As New BackOfficeClass.Configuration.CCategory
        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        Dim dtProperty As DataTable
        Dim OrderHTML As New StringBuilder

        Dim SQLDeclareDummyPayment As String
        Dim VoucherID As Int32
        Dim VoucherNoTmp As String
        Dim ReceivedBy As String

        ' Discount breakdown passed to SaleReportSummary: 1 holds price promotion (plus item
        ' RetailPrice−Price gaps, added at the end), 2 member, 3 staff, 4 coupon, 5 voucher and 6
        ' the percent, per-product and compensate discounts. Index 0 is set to the overall total
        ' just before the summary call.
        Dim arrGrandTotalDiscDetail(7) As Double

        TotalPrice = 0 : SumProductVATMinusForPaidBy = 0 : TotalDiscount = 0 : TotalVatableSale = 0
        TotalNaRefundVatableSale = 0 : TotalVatableInclAmount = 0
        TotalAmount = 0
        GrandVatableIncl = 0 : GrandTotalDetailVAT = 0 : GrandTotalDiscount = 0 : TotalVatableSaleTmp = 0 : GrandTotalRefund = 0 : GrandTotalPrice = 0
        GrandTotalServiceCharge = 0 : SumServiceChargeVAT = 0 : GrandVatable = 0

        ProductPrice = 0
        RowColor = GrayBGColor
        ' Row 0 of this table is read for FrontSystemType at every receipt heading, so the lookup
        ' must return at least one row.
        dtProperty = objPref.PropertyInfo(1, objCnn)
        'Related Document Type Header
        dtDocType = objDoc.GetDocType(1, 0, 8, LangID, objCnn)
        If dtDocType.Rows.Count > 0 Then
            If Not IsDBNull(dtDocType.Rows(0).Item("DocumentTypeHeader")) Then
                DocumentTypeHeader = dtDocType.Rows(0).Item("DocumentTypeHeader")
            End If
        End If
        'Related Document Type Header 2
        dtDocType2 = objDoc.GetDocType(1, 0, 35, 1, objCnn)
        DocumentTypeHeader2 = ""
        If dtDocType2.Rows.Count > 0 AndAlso Not IsDBNull(dtDocType2.Rows(0).Item("DocumentTypeHeader")) Then
            DocumentTypeHeader2 = dtDocType2.Rows(0).Item("DocumentTypeHeader")
        End If
        ' ShopID is an Int32, so the IsNumeric test always passes. In effect, any value of 0 or
        ' less is replaced by 1.
        If Not IsNumeric(ShopID) Or ShopID <= 0 Then
            ShopID = 1 'default first row
        End If

        Dim dtVat As DataTable
        ' The ProductLevel row for ShopID must exist. Its DisplayReceiptVATableType decides the
        ' report mode for every price, vatable and service charge cell: 2 gives "E", any other
        ' value gives "V".
        dtVat = objDB.List("select * from ProductLevel where ProductLevelID=" + ShopID.ToString, objCnn)
        VATString = "V"
        If dtVat.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
            VATString = "E"
        End If

        ' Each list starts and ends with a comma so that a lookup of ",5," cannot match inside
        ' ",15,". They are reset at every receipt heading.
        PayDetailIDs = ","
        ComputerIDs = ","
        TransactionIDs = ","


        ''''''''''''''''''''''''''''''''''''''''''
        ' Full tax invoice header
        ''''''''''''''''''''''''''''''''''''''''''

        'Related Document Type Header
        dtTable1 = objDB.List("SELECT * FROM DocumentType WHERE DocumentTypeID=11 AND LangID=" & LangID.ToString, objCnn)
        If dtTable1.Rows.Count > 0 Then
            If Not IsDBNull(dtTable1.Rows(0).Item("DocumentTypeHeader")) Then
                FullTaxInvoiceDocumentTypeHeader = dtTable1.Rows(0).Item("DocumentTypeHeader")
            Else
                FullTaxInvoiceDocumentTypeHeader = ""
            End If
        Else
            FullTaxInvoiceDocumentTypeHeader = ""
        End If

        ' Each row is either a new order line, which writes a table row, or a further payment row
        ' for the line already written, which only feeds the payment block below.
        For k = 0 To dtTable.Rows.Count - 1
            ' A row starts a new order line when any of TID, CID or OID differs from the previous
            ' row. Rows repeating all three are extra payment rows of the same line, so their item
            ' columns are not counted again.
            If Not (TID = dtTable.Rows(k).Item("TID") And CID = dtTable.Rows(k).Item("CID") And OID = dtTable.Rows(k).Item("OID")) Then
                ' A change in TID or CID alone means a new receipt. The previous receipt's closing
                ' block is written first, then the new heading, and only after that the line
                ' itself.
                If Not (TID = dtTable.Rows(k).Item("TID") And CID = dtTable.Rows(k).Item("CID")) Then ' Sale Summary

                    ' Row k−1 is the last row of the receipt being closed. Its receipt-level
                    ' columns (ServiceCharge, TransactionVAT, TransactionVatable, names,
                    ' promotions) are read from it, while the Total* values still hold that
                    ' receipt's sums.
                    If k <> 0 Then
                        OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
                        OrderHTML = OrderHTML.Append("<td colspan=""4"" align=""right"" class=""" + CBSmallTextClass + """>Summary</td>")
                        ' Summary row under the Amount, Price, Discount and Vatable columns. With
                        ' Format "##,##0.00", 1234.5 prints as "1,234.50".
                        OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalAmount, "##,##0.00") + "</td>")
                        If VATString = "V" Then
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalPrice, "##,##0.00") + "</td>")
                            ' The discount total adds the RetailPrice−Price gaps to the discount
                            ' columns, matching the per-line discount cells. Example: a line gap
                            ' of 10 plus a member discount of 5 gives 15.
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalDiscount + SumProductVATMinusForPaidBy, "##,##0.00") + "</td>")
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalVatableInclAmount, "##,##0.00") + "</td>")
                        Else
                            ' In "E" mode the price total removes line VAT.
                            ' TotalNaRefundVatableSale holds only ProductVAT at this point,
                            ' because service charge VAT is added after this row. Example:
                            ' TotalPrice 214 with ProductVAT 14 prints 200.
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalPrice - TotalNaRefundVatableSale, "##,##0.00") + "</td>")
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalDiscount + SumProductVATMinusForPaidBy, "##,##0.00") + "</td>")
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalVatableSale, "##,##0.00") + "</td>")
                        End If
                        OrderHTML = OrderHTML.Append("<td></td></tr>")

                        ' The service charge row appears only for a positive ServiceCharge on the
                        ' receipt's last row, and that column must not be null. "V" mode prints
                        ' the charge plus its VAT, for example 20 + 1.40 = 21.40, and "E" mode
                        ' prints 20.
                        If dtTable.Rows(k - 1).Item("ServiceCharge") > 0 Then
                            OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
                            OrderHTML = OrderHTML.Append("<td colspan=""7"" align=""right"" class=""" + CBSmallTextClass + """>Service Charge</td>")
                            If VATString = "V" Then
                                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT"), "##,##0.00") + "</td>")
                            Else
                                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k - 1).Item("ServiceCharge"), "##,##0.00") + "</td>")
                            End If
                            OrderHTML = OrderHTML.Append("<td align=""center"" class=""" + CBSmallTextClass + """>" + VATString + "</td></tr>")

                            ' Only receipts whose TransactionStatusID is 2, read from the
                            ' closing receipt's last row, add their service charge to the
                            ' running totals.
                            If dtTable.Rows(k - 1).Item("TransactionStatusID") = 2 Then
                                ' A receipt with TransactionVAT 0 adds its service charge only to
                                ' the inclusive and grand totals. Otherwise the charge also counts
                                ' as vatable sale, and its VAT goes into GrandTotalRefund and
                                ' RefundServiceChargeVAT. These additions come after the Summary
                                ' row, so they appear in Grand Total but not in Summary.
                                If dtTable.Rows(k - 1).Item("TransactionVAT") = 0 Then
                                    TotalVatableInclAmount += dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                                    GrandTotalPrice += dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                                    GrandTotalServiceCharge += (dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT"))
                                    SumServiceChargeVAT += dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                                Else
                                    TotalVatableSale += dtTable.Rows(k - 1).Item("ServiceCharge")
                                    TotalNaRefundVatableSale += dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                                    TotalVatableInclAmount += dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                                    TotalVatableSaleTmp += dtTable.Rows(k - 1).Item("ServiceCharge")
                                    GrandTotalRefund += dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                                    RefundServiceChargeVAT += dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                                    GrandTotalPrice += (dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT"))
                                    GrandTotalServiceCharge += (dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT"))
                                    SumServiceChargeVAT += dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                                End If

                            End If

                        End If

                        OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
                        OrderHTML = OrderHTML.Append("<td colspan=""7"" align=""right"" class=""" + CBSmallTextClass + """>Grand Total</td>")
                        If VATString = "V" Then
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalVatableInclAmount, "##,##0.00") + "</td>")
                        Else
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalVatableSale, "##,##0.00") + "</td>")
                        End If
                        OrderHTML = OrderHTML.Append("<td></td></tr>")

                        ' TransactionVatable is taken once per receipt from its last row, and only
                        ' for status 2. It feeds the Vatable cell of the report-wide summary
                        ' table.
                        If dtTable.Rows(k - 1).Item("TransactionStatusID") = 2 Then
                            GrandVatable = GrandVatable + dtTable.Rows(k - 1).Item("TransactionVatable")

                        End If

                        OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
                        OrderHTML = OrderHTML.Append("<td colspan=""6"" align=""right"" class=""text""></td>")
                        OrderHTML = OrderHTML.Append("<td colspan=""3"" align=""left"" class=""text""><hr size=""0""></td>")
                        OrderHTML = OrderHTML.Append("</tr>")


                        OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
                        OrderHTML = OrderHTML.Append("<td colspan=""7"" align=""right"" class=""" + CBSmallTextClass + """>Vatable</td>")
                        If VATString = "V" Then
                            ' "V" prints TransactionVatable as stored. "E" subtracts
                            ' TransactionVAT, for example 214 − 14 = 200.
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k - 1).Item("TransactionVatable"), "##,##0.00") + "</td>")
                        Else
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k - 1).Item("TransactionVatable") - dtTable.Rows(k - 1).Item("TransactionVAT"), "##,##0.00") + "</td>")
                        End If
                        OrderHTML = OrderHTML.Append("<td align=""center"" class=""" + CBSmallTextClass + """>" + VATString + "</td></tr>")


                        OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
                        OrderHTML = OrderHTML.Append("<td colspan=""7"" align=""right"" class=""" + CBSmallTextClass + """>VAT</td>")
                        OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k - 1).Item("TransactionVAT"), "##,##0.00") + "</td>")
                        OrderHTML = OrderHTML.Append("<td></td></tr>")

                        OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
                        OrderHTML = OrderHTML.Append("<td colspan=""6"" align=""right"" class=""text""></td>")
                        OrderHTML = OrderHTML.Append("<td colspan=""3"" align=""left"" class=""text""><hr size=""0""></td>")
                        OrderHTML = OrderHTML.Append("</tr>")

                        ' These are the payment rows collected for the closing receipt. PayInfo is
                        ' cleared at the new heading written just below.
                        OrderHTML = OrderHTML.Append(PayInfo)
                        '''''''''''''''''''''''''''''''
                        ' Promotion info and the vouchers paid
                        '''''''''''''''''''''''''''''''
                        ItemPromotion = ""
                        ' Promotion text is built only when the receipt had discount columns.
                        ' TotalDiscount excludes the RetailPrice−Price gaps, so a receipt with
                        ' gaps alone shows no promotion line.
                        If TotalDiscount <> 0 Then
                            If Not IsDBNull(dtTable.Rows(k - 1).Item("MemberPromotion")) Then
                                ItemPromotion += EncodeReportText(dtTable.Rows(k - 1).Item("MemberPromotion")) + " (" + EncodeReportText(dtTable.Rows(k - 1).Item("MemberName")) + ")"
                            End If
                            If Not IsDBNull(dtTable.Rows(k - 1).Item("StaffPromotion")) Then
                                If Trim(ItemPromotion) <> "" Then
                                    ItemPromotion += "<br>"
                                End If
                                ItemPromotion += EncodeReportText(dtTable.Rows(k - 1).Item("StaffPromotion")) + " (" + EncodeReportText(dtTable.Rows(k - 1).Item("StaffDiscountName")) + ")"

                            End If

                            ' Find Paid By Voucher
                            dtTable2 = objDB.List("select a.*,b.VoucherHeader,b.TypeID,c.PromotionPriceName from PayByVoucher a, voucherdetail b, PromotionPriceGroup c where a.VoucherTypeID=b.VoucherTypeID AND a.PriceGroupID=c.PriceGroupID AND a.TransactionID=" + TID.ToString + " AND a.ComputerID=" + CID.ToString, objCnn)
                            If dtTable2.Rows.Count > 0 Then
                                If Trim(ItemPromotion) <> "" Then
                                    ItemPromotion += "<br>"
                                End If
                                For j = 0 To dtTable2.Rows.Count - 1
                                    ' Adding 1000000 and keeping the last six digits pads the
                                    ' number to six places. Example: VoucherID 42 gives 1000042
                                    ' and prints "000042".
                                    VoucherID = dtTable2.Rows(j).Item("VoucherID") + 1000000
                                    VoucherNoTmp = EncodeReportText(dtTable2.Rows(j).Item("VoucherHeader")) + "/" + Right(VoucherID.ToString, 6)
                                    If j > 0 Then
                                        ItemPromotion += ","
                                    End If
                                    ' Rows whose voucher TypeID is 4 are labelled Coupon; all
                                    ' others are labelled Voucher. Entries after the first are
                                    ' separated by commas.
                                    If dtTable2.Rows(j).Item("TypeID") = 4 Then
                                        ItemPromotion += EncodeReportText(dtTable2.Rows(j).Item("PromotionPriceName")) + " (Coupon " + VoucherNoTmp + ")"
                                    Else
                                        ItemPromotion += EncodeReportText(dtTable2.Rows(j).Item("PromotionPriceName")) + " (Voucher " + VoucherNoTmp + ")"
                                    End If
                                Next
                            End If

                        End If

                        If Trim(ItemPromotion) <> "" Then
                            OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """><td></td>")
                            OrderHTML = OrderHTML.Append("<td colspan=""10"" align=""left"" class=""" + CBSmallTextClass + """> Promotion Info: " + ItemPromotion + "</td></tr>")
                        End If

                        '''''''''''''''''''''''''''''
                        ' Received by and voided by
                        '''''''''''''''''''''''''''''
                        ReceivedBy = ""
                        ' The received/voided row is always written, even when both names are null
                        ' and the cell is empty.
                        If Not IsDBNull(dtTable.Rows(k - 1).Item("ReceivedBy")) Then
                            ReceivedBy = ReceivedBy + "Received By " + EncodeReportText(Trim(dtTable.Rows(k - 1).Item("ReceivedBy")))
                        End If
                        If Not IsDBNull(dtTable.Rows(k - 1).Item("VoidedBy")) Then
                            ReceivedBy = ReceivedBy + " : Voided By " + EncodeReportText(Trim(dtTable.Rows(k - 1).Item("VoidedBy")))
                        End If
                        OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """><td></td>")
                        OrderHTML = OrderHTML.Append("<td colspan=""10"" align=""left"" class=""" + CBSmallTextClass + """>" + ReceivedBy + "</td></tr>")
                    End If

                    If RowColor = "white" Then
                        RowColor = "white"
                    Else
                        RowColor = "white"
                    End If

                    ' The heading uses red text unless the new receipt's status is 2. The in-loop
                    ' closing block of the next receipt reuses whatever class the last line or
                    ' payment set.
                    If dtTable.Rows(k).Item("TransactionStatusID") = 2 Then
                        CBSmallTextClass = "smallText"
                    Else
                        CBSmallTextClass = "smallRedText"
                    End If

                    ' DocType 37 and front system type 1 take the header stored on the row, if
                    ' any. Otherwise DocType 35 uses DocumentTypeHeader2 and everything else uses
                    ' DocumentTypeHeader.
                    DocHeader = ""
                    If dtTable.Rows(k).Item("DocType") = 37 Then
                        If Not IsDBNull(dtTable.Rows(k).Item("DocumentTypeHeader")) Then
                            DocHeader = dtTable.Rows(k).Item("DocumentTypeHeader")
                        End If
                    ElseIf dtProperty.Rows(0).Item("FrontSystemType") = 1 Then
                        If Not IsDBNull(dtTable.Rows(k).Item("DocumentTypeHeader")) Then
                            DocHeader = dtTable.Rows(k).Item("DocumentTypeHeader")
                        End If
                    ElseIf dtTable.Rows(k).Item("DocType") = 35 Then
                        DocHeader = DocumentTypeHeader2
                    Else
                        DocHeader = DocumentTypeHeader
                    End If

                    ' A null ReceiptID, ReceiptMonth or ReceiptYear shows "-" instead of a
                    ' formatted receipt number.
                    If IsDBNull(dtTable.Rows(k).Item("ReceiptID")) Or IsDBNull(dtTable.Rows(k).Item("ReceiptMonth")) Or IsDBNull(dtTable.Rows(k).Item("ReceiptYear")) Then
                        Header = "-"
                    Else
                        Header = FormatDocNumber.GetReceiptHeader(DocHeader, dtTable.Rows(k).Item("ReceiptYear"), dtTable.Rows(k).Item("ReceiptMonth"), dtTable.Rows(k).Item("ReceiptID"))
                    End If

                    ' With a full tax invoice header configured, each receipt is looked up by
                    ' TransactionID and ComputerID. The first match adds " (number) " after the
                    ' receipt number; no match leaves InvCode empty.
                    If FullTaxInvoiceDocumentTypeHeader <> "" Then
                        dtFullTax = objDB.List("select * from ordertransactionfulltaxinvoice a where a.TransactionID=" + dtTable.Rows(k).Item("TransactionID").ToString + " AND a.ComputerID=" + dtTable.Rows(k).Item("ComputerID").ToString, objCnn)
                        If dtFullTax.Rows.Count > 0 Then
                            InvCode = " (" + FormatDocNumber.GetReceiptHeader(FullTaxInvoiceDocumentTypeHeader, dtFullTax.Rows(0).Item("ReceiptYear"), dtFullTax.Rows(0).Item("ReceiptMonth"), dtFullTax.Rows(0).Item("ReceiptID")) + ") "
                        Else
                            InvCode = ""
                        End If
                    Else
                        InvCode = ""
                    End If

                    ' A spacer row separates receipts. It is skipped before the first one, since
                    ' nothing precedes it.
                    If k <> 0 Then
                        OrderHTML = OrderHTML.Append("<tr><td colspan=""11"" height=""15""><hr size=""0""></td></tr>")
                    End If

                    ' A member's name takes precedence over the transaction's customer name. With
                    ' neither present, the right-hand cell is empty.
                    If Not IsDBNull(dtTable.Rows(k).Item("MemberName")) Then
                        MemberName = " Member's Name: " + EncodeReportText(dtTable.Rows(k).Item("MemberName"))
                    ElseIf Not IsDBNull(dtTable.Rows(k).Item("TransactionName")) Then
                        MemberName = " Customer's Name: " + EncodeReportText(dtTable.Rows(k).Item("TransactionName"))
                    Else
                        MemberName = ""
                    End If

                    ' Heading row: receipt and invoice numbers with the paid time on the left, and
                    ' the name on the right. Both text parts are HTML-encoded before insertion.
                    OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """><td></td><td colspan=""4"" class=""" + CBSmallTextClass + """>" + EncodeReportText(Header + InvCode) + " : " + DateTimeUtil.FormatDateTime(dtTable.Rows(k).Item("PaidTime"), "DateAndTime") + "</td><td colspan=""5"" align=""right"" class=""" + CBSmallTextClass + """>" + MemberName + "</td><td></td></tr>")

                    'New Big Transaction
                    i = 1
                    ' Per-receipt sums start from zero here. Line numbering restarts at 1, and the
                    ' new receipt's first line is written in the same iteration.
                    SumProductVATMinusForPaidBy = 0
                    TotalDiscount = 0
                    TotalVatableSale = 0
                    TotalNaRefundVatableSale = 0
                    TotalVatableInclAmount = 0
                    TotalAmount = 0
                    TotalPrice = 0

                    ' Clearing the lists confines the duplicate-payment check to the current
                    ' receipt.
                    PayDetailIDs = ","
                    ComputerIDs = ","
                    TransactionIDs = ","


                    PayInfo = ""
                End If


                ' A line is red when its receipt's status is not 2 or the line's OrderStatusID is
                ' 3. Otherwise it uses normal small text.
                If dtTable.Rows(k).Item("TransactionStatusID") = 2 Then
                    If dtTable.Rows(k).Item("OrderStatusID") = 3 Then
                        CBSmallTextClass = "smallRedText"
                    Else
                        CBSmallTextClass = "smallText"
                    End If
                Else
                    CBSmallTextClass = "smallRedText"
                End If

                OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + i.ToString + ")</td>")
                If Not IsDBNull(dtTable.Rows(k).Item("ProductCode")) Then
                    OrderHTML = OrderHTML.Append("<td align=""left"" class=""" + CBSmallTextClass + """>" & EncodeReportText(dtTable.Rows(k).Item("ProductCode")) & "</td>")
                Else
                    OrderHTML = OrderHTML.Append("<td align=""left"" class=""" + CBSmallTextClass + """>-</td>")
                End If
                ' A negative ProductSettype marks the name with "**". The same test later zeroes
                ' the line's price and skips its RetailPrice−Price gap.
                If dtTable.Rows(k).Item("ProductSettype") < 0 Then
                    ProductNameSuffix = "**"
                Else
                    ProductNameSuffix = ""
                End If
                ' OrderStatusID 3 appends " (Voided)" to the product name. It is not appended when
                ' the OtherFoodName fallback is used.
                If dtTable.Rows(k).Item("OrderStatusID") = 3 Then
                    ProductNameSuffix = ProductNameSuffix + " (Voided)"
                End If
                ' The name comes from ProductName first, then OtherFoodName, and "-" is shown when
                ' both are null.
                If Not IsDBNull(dtTable.Rows(k).Item("ProductName")) Then
                    OrderHTML = OrderHTML.Append("<td align=""left"" class=""" + CBSmallTextClass + """>" & EncodeReportText(dtTable.Rows(k).Item("ProductName")) + ProductNameSuffix & "</td>")
                Else
                    If Not IsDBNull(dtTable.Rows(k).Item("OtherFoodName")) Then
                        OrderHTML = OrderHTML.Append("<td align=""left"" class=""" + CBSmallTextClass + """>" & EncodeReportText(dtTable.Rows(k).Item("OtherFoodName")) & "</td>")
                    Else
                        OrderHTML = OrderHTML.Append("<td align=""left"" class=""" + CBSmallTextClass + """>-</td>")
                    End If
                End If

                ' Price cells need both RetailPrice and Amount. If either is null, the line shows
                ' three zeros and adds nothing to TotalAmount or TotalPrice.
                If Not IsDBNull(dtTable.Rows(k).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(k).Item("Amount")) Then

                    TotalAmount = TotalAmount + dtTable.Rows(k).Item("Amount")
                    ' Lines with a negative set type still count their quantity in TotalAmount.
                    ' Their price and total print as 0.00, and TotalPrice is left unchanged.
                    If dtTable.Rows(k).Item("ProductSettype") < 0 Then
                        ProductPrice = 0 ' for FOC
                        OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + "0.00" + "</td>")
                        OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k).Item("Amount"), "##,##0.0") + "</td>")
                        OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + "0.00" + "</td>")
                    Else

                        ' For VATType 2 the unit price adds ProductVAT to RetailPrice. Example:
                        ' RetailPrice 100 with ProductVAT 7 gives 107, and Amount 2 gives 214. Any
                        ' other VATType uses RetailPrice alone.
                        If dtTable.Rows(k).Item("VATType") = 2 Then 'Exclude Vat
                            If Not IsDBNull(dtTable.Rows(k).Item("ProductVAT")) Then
                                ProductPrice = dtTable.Rows(k).Item("RetailPrice") + dtTable.Rows(k).Item("ProductVAT")
                            Else
                                ProductPrice = dtTable.Rows(k).Item("RetailPrice")
                            End If
                        Else
                            ProductPrice = dtTable.Rows(k).Item("RetailPrice")
                        End If

                        ' "E" mode prints RetailPrice, but TotalPrice below still adds
                        ' ProductPrice. The "E" summary row therefore subtracts the summed
                        ' ProductVAT to match.
                        If VATString = "V" Then
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(ProductPrice, "##,##0.00") + "</td>")
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k).Item("Amount"), "##,##0.0") + "</td>")
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(ProductPrice * dtTable.Rows(k).Item("Amount"), "##,##0.00") + "</td>")
                        Else
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k).Item("RetailPrice"), "##,##0.00") + "</td>")
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k).Item("Amount"), "##,##0.0") + "</td>")
                            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k).Item("RetailPrice") * dtTable.Rows(k).Item("Amount"), "##,##0.00") + "</td>")
                        End If
                        TotalPrice += ProductPrice * dtTable.Rows(k).Item("Amount")
                        If dtTable.Rows(k).Item("TransactionStatusID") = 2 Then
                            ' Only status-2 receipts feed GrandVatableIncl, the Total Price cell
                            ' of the report-wide summary.
                            GrandVatableIncl += ProductPrice * dtTable.Rows(k).Item("Amount")
                        End If
                    End If
                Else
                    OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + "0.00" + "</td>")
                    OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + "0.00" + "</td>")
                    OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + "0.00" + "</td>")
                End If

                'Discount 
                detailVAT = 0
                ' The RetailPrice−Price gap is counted as discount for every line whose set type
                ' is not negative. It goes into the receipt sum always and into
                ' GrandTotalDetailVAT only for status 2.
                If Not IsDBNull(dtTable.Rows(k).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(k).Item("Price")) Then
                    If Not (dtTable.Rows(k).Item("ProductSettype") < 0) Then
                        detailVAT = dtTable.Rows(k).Item("RetailPrice") - dtTable.Rows(k).Item("Price")
                        SumProductVATMinusForPaidBy = SumProductVATMinusForPaidBy + (dtTable.Rows(k).Item("RetailPrice") - dtTable.Rows(k).Item("Price"))
                        If dtTable.Rows(k).Item("TransactionStatusID") = 2 Then
                            GrandTotalDetailVAT += dtTable.Rows(k).Item("RetailPrice") - dtTable.Rows(k).Item("Price")
                        End If
                    End If
                End If

                TotalRow = 0
                ' Every non-null discount column adds to the line's TotalRow and the receipt's
                ' TotalDiscount. Only status-2 rows also feed GrandTotalDiscount and the matching
                ' breakdown index.
                If dtTable.Rows(k).Item("TransactionStatusID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(k).Item("MemberDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("MemberDiscount")
                        arrGrandTotalDiscDetail(2) += dtTable.Rows(k).Item("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("StaffDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("StaffDiscount")
                        arrGrandTotalDiscDetail(3) += dtTable.Rows(k).Item("StaffDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("CouponDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("CouponDiscount")
                        arrGrandTotalDiscDetail(4) += dtTable.Rows(k).Item("CouponDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("OPercentDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("OPercentDiscount")
                        arrGrandTotalDiscDetail(6) += dtTable.Rows(k).Item("OPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("EachProductOtherDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("EachProductOtherDiscount")
                        arrGrandTotalDiscDetail(6) += dtTable.Rows(k).Item("EachProductOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("VoucherDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("VoucherDiscount")
                        arrGrandTotalDiscDetail(5) += dtTable.Rows(k).Item("VoucherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("CompensateOtherDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("CompensateOtherDiscount")
                        arrGrandTotalDiscDetail(6) += dtTable.Rows(k).Item("CompensateOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("PricePromotionDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("PricePromotionDiscount")
                        arrGrandTotalDiscDetail(1) += dtTable.Rows(k).Item("PricePromotionDiscount")
                    End If

                    TotalDiscount += TotalRow
                    GrandTotalDiscount += TotalRow
                Else
                    If Not IsDBNull(dtTable.Rows(k).Item("MemberDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("StaffDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("StaffDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("CouponDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("CouponDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("OPercentDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("OPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("EachProductOtherDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("EachProductOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("VoucherDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("VoucherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("CompensateOtherDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("CompensateOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(k).Item("PricePromotionDiscount")) Then
                        TotalRow += dtTable.Rows(k).Item("PricePromotionDiscount")
                    End If
                    TotalDiscount += TotalRow
                End If

                ' The discount cell is the summed discount columns plus the price gap. Example:
                ' member 5 and coupon 3 with RetailPrice 100 and Price 90 prints 18.00.
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalRow + detailVAT, "##,##0.00") + "</td>")

                'Vatable
                If Not IsDBNull(dtTable.Rows(k).Item("SalePriceBeforeVAT")) Then
                    ' TotalVatableSaleTmp gathers status-2 pre-VAT sales. The report-wide summary
                    ' table is written only when it ends above 0.
                    TotalVatableSale += dtTable.Rows(k).Item("SalePriceBeforeVAT")
                    If dtTable.Rows(k).Item("TransactionStatusID") = 2 Then
                        TotalVatableSaleTmp += dtTable.Rows(k).Item("SalePriceBeforeVAT")
                    End If
                End If
                If Not IsDBNull(dtTable.Rows(k).Item("ProductVAT")) Then
                    ' ProductVAT goes into the receipt's TotalNaRefundVatableSale, which the "E"
                    ' summary subtracts. For status 2 it also goes into GrandTotalRefund, printed
                    ' as Total VAT.
                    TotalNaRefundVatableSale += dtTable.Rows(k).Item("ProductVAT")  ' For Refund
                    If dtTable.Rows(k).Item("TransactionStatusID") = 2 Then
                        GrandTotalRefund += dtTable.Rows(k).Item("ProductVAT")
                    End If
                End If
                ' The vatable cell needs both SalePriceBeforeVAT and ProductVAT. Without them it
                ' prints "0" and the inclusive sums are unchanged, though the non-null part was
                ' already added above.
                If Not IsDBNull(dtTable.Rows(k).Item("SalePriceBeforeVAT")) And Not IsDBNull(dtTable.Rows(k).Item("ProductVAT")) Then
                    If VATString = "V" Then
                        OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k).Item("SalePriceBeforeVAT") + dtTable.Rows(k).Item("ProductVAT"), "##,##0.00") + "</td>")
                    Else
                        OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k).Item("SalePriceBeforeVAT"), "##,##0.00") + "</td>")
                    End If
                    TotalVatableInclAmount += dtTable.Rows(k).Item("SalePriceBeforeVAT") + dtTable.Rows(k).Item("ProductVAT")
                    If dtTable.Rows(k).Item("TransactionStatusID") = 2 Then
                        GrandTotalPrice += dtTable.Rows(k).Item("SalePriceBeforeVAT") + dtTable.Rows(k).Item("ProductVAT")
                    End If

                Else
                    OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>0</td>")
                End If
                ' VATType 0 prints "N" and 1 prints "V". Every other value, including 2, prints
                ' "E".
                If dtTable.Rows(k).Item("VATType") = 0 Then
                    StrExcempt = "N"
                ElseIf dtTable.Rows(k).Item("VATType") = 1 Then
                    StrExcempt = "V"
                Else
                    StrExcempt = "E"
                End If

                OrderHTML = OrderHTML.Append("<td align=""center"" class=""" + CBSmallTextClass + """>" + StrExcempt + "</td>")
                OrderHTML = OrderHTML.Append("</tr>")
                i += 1

            End If

            '------------------------------------------------------------
            ' WHERE clause (according to see if there is any duplicate rows)
            '------------------------------------------------------------
            PayDetailIDKey = "," + dtTable.Rows(k).Item("PayDetailID").ToString + ","
            ' Example: PayDetailID 7 becomes ",7,", which matches the list ",3,7," but not ",17,".
            ComputerIDKey = "," + dtTable.Rows(k).Item("ComputerID").ToString + ","
            TransactionIDKey = "," + dtTable.Rows(k).Item("TransactionID").ToString + ","

            ' A payment is skipped only when its PayDetailID, ComputerID and TransactionID are
            ' each already found in their own lists. The three are tested separately, not as one
            ' combined key.
            If Not (Not PayDetailIDs.IndexOf(PayDetailIDKey) = -1 And Not ComputerIDs.IndexOf(ComputerIDKey) = -1 And Not TransactionIDs.IndexOf(TransactionIDKey) = -1) Then

                PayTypeName = ""
                ' PayTypeID 2 shows card details only when number, expiry month and year, bank and
                ' card type are all present and non-zero. Other pay types show PaidByName when it
                ' is non-blank.
                If dtTable.Rows(k).Item("PayTypeID") = 2 Then 'Credit Card
                    If Not IsDBNull(dtTable.Rows(k).Item("CreditCardNo")) And dtTable.Rows(k).Item("ExpireMonth") <> 0 And dtTable.Rows(k).Item("ExpireYear") <> 0 And Not IsDBNull(dtTable.Rows(k).Item("CCBankName")) And Not IsDBNull(dtTable.Rows(k).Item("CCTypeName")) Then
                        PayTypeName = "<br>(" + EncodeReportText(Trim(dtTable.Rows(k).Item("CreditCardNo"))) + " " + dtTable.Rows(k).Item("ExpireMonth").ToString + "/" + dtTable.Rows(k).Item("ExpireYear").ToString + " Bank:" + EncodeReportText(dtTable.Rows(k).Item("CCBankName")) + " Type:" + EncodeReportText(dtTable.Rows(k).Item("CCTypeName")) + ")"
                    End If
                Else ' voucher
                    If Not IsDBNull(dtTable.Rows(k).Item("PaidByName")) Then
                        If Trim(dtTable.Rows(k).Item("PaidByName")) <> "" Then
                            PayTypeName = " (" + EncodeReportText(Trim(dtTable.Rows(k).Item("PaidByName"))) + ")"
                        End If
                    End If
                End If

                ' Status-2 receipts switch payment text back to normal. Otherwise the class set by
                ' the line stays, so payments of red lines stay red.
                If dtTable.Rows(k).Item("TransactionStatusID") = 2 Then
                    CBSmallTextClass = "smallText"
                End If
                ' Recording the IDs here keeps later rows of the same line, which repeat this
                ' payment, from adding it again.
                PayDetailIDs = PayDetailIDs + dtTable.Rows(k).Item("PayDetailID").ToString + ","
                ComputerIDs = ComputerIDs + dtTable.Rows(k).Item("ComputerID").ToString + ","
                TransactionIDs = TransactionIDs + dtTable.Rows(k).Item("TransactionID").ToString + ","

                ' Payment rows are buffered rather than written, because they belong after the
                ' receipt's VAT row in its closing block.
                PayInfo = PayInfo + "<tr bgColor=""" & RowColor & """>"
                PayInfo += "<td colspan=""7"" align=""right"" class=""" + CBSmallTextClass + """>Paid By: " + EncodeReportText(dtTable.Rows(k).Item("PayType")) + PayTypeName + "</td>"
                PayInfo = PayInfo + "<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k).Item("AmountPaid"), "##,##0.00") + "</td>"
                PayInfo = PayInfo + "<td></td></tr>"


                ' Each new payment of a status-2 receipt is inserted into DummyPayment through
                ' parameters on objCnn. The summary step later groups these rows by pay type; the
                ' insert relies on that table being present on this connection.
                If dtTable.Rows(k).Item("TransactionStatusID") = 2 Then
                    SQLDeclareDummyPayment = "insert into DummyPayment " & _
                                "(PayTypeID,PayTypeName,PayAmount,PaymentVAT,IsSale, IsVAT, PrepaidDiscountPercent,IsOtherReceipt) values (" & _
                                "@PayTypeID,@PayTypeName,@PayAmount,@PaymentVAT,@IsSale,@IsVAT,@PrepaidDiscountPercent,@IsOtherReceipt)"

                    Dim cmdDummyPayment As New MySqlCommand(SQLDeclareDummyPayment, objCnn)
                    cmdDummyPayment.Parameters.AddWithValue("@PayTypeID", dtTable.Rows(k).Item("PayTypeID"))
                    cmdDummyPayment.Parameters.AddWithValue("@PayTypeName", Trim(dtTable.Rows(k).Item("PayType")))
                    cmdDummyPayment.Parameters.AddWithValue("@PayAmount", dtTable.Rows(k).Item("AmountPaid"))
                    cmdDummyPayment.Parameters.AddWithValue("@PaymentVAT", dtTable.Rows(k).Item("AmountPaidVAT"))
                    cmdDummyPayment.Parameters.AddWithValue("@IsSale", dtTable.Rows(k).Item("IsSale"))
                    cmdDummyPayment.Parameters.AddWithValue("@IsVAT", dtTable.Rows(k).Item("IsVAT"))
                    cmdDummyPayment.Parameters.AddWithValue("@PrepaidDiscountPercent", dtTable.Rows(k).Item("PrepaidDiscountPercent"))
                    cmdDummyPayment.Parameters.AddWithValue("@IsOtherReceipt", dtTable.Rows(k).Item("IsOtherReceipt"))
                    cmdDummyPayment.ExecuteNonQuery()

                End If


            End If


            ' The IDs are kept for the next row's comparison. The promotion and voucher queries
            ' also use them to refer to the receipt being closed.
            TID = dtTable.Rows(k).Item("TID")
            CID = dtTable.Rows(k).Item("CID")
            OID = dtTable.Rows(k).Item("OID")


        Next k

        ' After the loop k equals Rows.Count, so k−1 is the last row. i is above 0 only once a
        ' heading has been written, so an empty dtTable skips this whole closing block.
        If i > 0 Then

            OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
            OrderHTML = OrderHTML.Append("<td colspan=""4"" align=""right"" class=""" + CBSmallTextClass + """>Summary</td>")
            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalAmount, "##,##0.00") + "</td>")
            If VATString = "V" Then
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalPrice, "##,##0.00") + "</td>")
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalDiscount + SumProductVATMinusForPaidBy, "##,##0.00") + "</td>")
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalVatableInclAmount, "##,##0.00") + "</td>")
            Else
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalPrice - TotalNaRefundVatableSale, "##,##0.00") + "</td>")
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalDiscount + SumProductVATMinusForPaidBy, "##,##0.00") + "</td>")
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalVatableSale, "##,##0.00") + "</td>")
            End If
            OrderHTML = OrderHTML.Append("<td></td></tr>")

            ' This closing block matches the one inside the loop. It applies the same service
            ' charge split by TransactionVAT to the final receipt.
            If dtTable.Rows(k - 1).Item("ServiceCharge") > 0 Then
                OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
                OrderHTML = OrderHTML.Append("<td colspan=""7"" align=""right"" class=""" + CBSmallTextClass + """>Service Charge</td>")
                If VATString = "V" Then
                    OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT"), "##,##0.00") + "</td>")
                Else
                    OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k - 1).Item("ServiceCharge"), "##,##0.00") + "</td>")
                End If
                OrderHTML = OrderHTML.Append("<td align=""center"" class=""" + CBSmallTextClass + """>" + VATString + "</td></tr>")

                ' As in the loop, status 2 is read from the last row.
                If dtTable.Rows(k - 1).Item("TransactionStatusID") = 2 Then
                    If dtTable.Rows(k - 1).Item("TransactionVAT") = 0 Then
                        TotalVatableInclAmount += dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                        GrandTotalPrice += dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                        GrandTotalServiceCharge += (dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT"))
                        SumServiceChargeVAT += dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                    Else
                        TotalVatableSale += dtTable.Rows(k - 1).Item("ServiceCharge")
                        TotalNaRefundVatableSale += dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                        TotalVatableInclAmount += dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                        TotalVatableSaleTmp += dtTable.Rows(k - 1).Item("ServiceCharge")
                        GrandTotalRefund += dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                        RefundServiceChargeVAT += dtTable.Rows(k - 1).Item("ServiceChargeVAT")
                        GrandTotalPrice += (dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT"))
                        GrandTotalServiceCharge += (dtTable.Rows(k - 1).Item("ServiceCharge") + dtTable.Rows(k - 1).Item("ServiceChargeVAT"))
                        SumServiceChargeVAT += dtTable.Rows(k - 1).Item("ServiceChargeVAT")

                    End If

                End If

            End If

            OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
            OrderHTML = OrderHTML.Append("<td colspan=""7"" align=""right"" class=""" + CBSmallTextClass + """>Grand Total</td>")
            If VATString = "V" Then
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalVatableInclAmount, "##,##0.00") + "</td>")
            Else
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(TotalVatableSale, "##,##0.00") + "</td>")
            End If
            OrderHTML = OrderHTML.Append("<td></td></tr>")

            If dtTable.Rows(k - 1).Item("TransactionStatusID") = 2 Then
                GrandVatable = GrandVatable + dtTable.Rows(k - 1).Item("TransactionVatable")
            End If

            OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
            OrderHTML = OrderHTML.Append("<td colspan=""6"" align=""right"" class=""text""></td>")
            OrderHTML = OrderHTML.Append("<td colspan=""3"" align=""left"" class=""text""><hr size=""0""></td>")
            OrderHTML = OrderHTML.Append("</tr>")

            OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
            OrderHTML = OrderHTML.Append("<td colspan=""7"" align=""right"" class=""" + CBSmallTextClass + """>Vatable</td>")
            If VATString = "V" Then
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k - 1).Item("TransactionVatable"), "##,##0.00") + "</td>")
            Else
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k - 1).Item("TransactionVatable") - dtTable.Rows(k - 1).Item("TransactionVAT"), "##,##0.00") + "</td>")
            End If
            OrderHTML = OrderHTML.Append("<td align=""center"" class=""" + CBSmallTextClass + """>" + VATString + "</td></tr>")

            OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
            OrderHTML = OrderHTML.Append("<td colspan=""7"" align=""right"" class=""" + CBSmallTextClass + """>VAT</td>")
            OrderHTML = OrderHTML.Append("<td align=""right"" class=""" + CBSmallTextClass + """>" + Format(dtTable.Rows(k - 1).Item("TransactionVAT"), "##,##0.00") + "</td>")
            OrderHTML = OrderHTML.Append("<td></td></tr>")

            OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """>")
            OrderHTML = OrderHTML.Append("<td colspan=""6"" align=""right"" class=""text""></td>")
            OrderHTML = OrderHTML.Append("<td colspan=""3"" align=""left"" class=""text""><hr size=""0""></td>")
            OrderHTML = OrderHTML.Append("</tr>")

            OrderHTML = OrderHTML.Append(PayInfo)
            '''''''''''''''''''''''''''''
            ' Promotion info and the vouchers paid
            '''''''''''''''''''''''''''''
            ItemPromotion = ""
            ' Here the promotion line requires TotalDiscount above 0, while the in-loop block
            ' accepts any non-zero value.
            If TotalDiscount > 0 Then
                If Not IsDBNull(dtTable.Rows(k - 1).Item("MemberPromotion")) Then
                    ItemPromotion += EncodeReportText(dtTable.Rows(k - 1).Item("MemberPromotion")) + " (" + EncodeReportText(dtTable.Rows(k - 1).Item("MemberName")) + ")"
                End If
                If Not IsDBNull(dtTable.Rows(k - 1).Item("StaffPromotion")) Then
                    If Trim(ItemPromotion) <> "" Then
                        ItemPromotion += "<br>"
                    End If
                    ItemPromotion += EncodeReportText(dtTable.Rows(k - 1).Item("StaffPromotion")) + " (" + EncodeReportText(dtTable.Rows(k - 1).Item("StaffDiscountName")) + ")"

                End If
                ' Find Paid By Voucher
                dtTable2 = objDB.List("select a.*,b.VoucherHeader,b.TypeID,c.PromotionPriceName from PayByVoucher a, voucherdetail b, PromotionPriceGroup c where a.VoucherTypeID=b.VoucherTypeID AND a.PriceGroupID=c.PriceGroupID AND a.TransactionID=" + TID.ToString + " AND a.ComputerID=" + CID.ToString, objCnn)
                If dtTable2.Rows.Count > 0 Then
                    If Trim(ItemPromotion) <> "" Then
                        ItemPromotion += "<br>"
                    End If
                    For j = 0 To dtTable2.Rows.Count - 1
                        VoucherID = dtTable2.Rows(j).Item("VoucherID") + 1000000
                        VoucherNoTmp = EncodeReportText(dtTable2.Rows(j).Item("VoucherHeader")) + "/" + Right(VoucherID.ToString, 6)
                        If j > 0 Then
                            ItemPromotion += ","
                        End If
                        If dtTable2.Rows(j).Item("TypeID") = 4 Then
                            ItemPromotion += EncodeReportText(dtTable2.Rows(j).Item("PromotionPriceName")) + " (Coupon " + VoucherNoTmp + ")"
                        Else
                            ItemPromotion += EncodeReportText(dtTable2.Rows(j).Item("PromotionPriceName")) + " (Voucher " + VoucherNoTmp + ")"
                        End If
                    Next
                End If

            End If

            If Trim(ItemPromotion) <> "" Then
                OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """><td></td>")
                OrderHTML = OrderHTML.Append("<td colspan=""10"" align=""left"" class=""" + CBSmallTextClass + """> Promotion Info: " + ItemPromotion + "</td></tr>")
            End If

            '''''''''''''''''''''''''''''
            ' Received by and voided by
            '''''''''''''''''''''''''''''
            ReceivedBy = ""
            If Not IsDBNull(dtTable.Rows(k - 1).Item("ReceivedBy")) Then
                ReceivedBy = ReceivedBy & "Received By " + EncodeReportText(Trim(dtTable.Rows(k - 1).Item("ReceivedBy")))
            End If
            If Not IsDBNull(dtTable.Rows(k - 1).Item("VoidedBy")) Then
                ReceivedBy = ReceivedBy & " : Voided By " + EncodeReportText(Trim(dtTable.Rows(k - 1).Item("VoidedBy")))
            End If
            OrderHTML = OrderHTML.Append("<tr bgColor=""" + RowColor + """><td></td>")
            OrderHTML = OrderHTML.Append("<td colspan=""10"" align=""left"" class=""" + CBSmallTextClass + """>" + ReceivedBy + "</td></tr>")

            ' A final spacer row ends the last receipt.
            OrderHTML = OrderHTML.Append("<tr><td colspan=""11"" height=""15""><hr size=""0""></td></tr>")

        End If

        ' The output begins with table rows, and this tag closes the table they belong to, so the
        ' caller must open it.
        OrderHTML = OrderHTML.Append("</table>")


        ' The report-wide summary appears only when status-2 receipts produced some pre-VAT sale
        ' or vatable service charge.
        If TotalVatableSaleTmp > 0 Then
            OrderHTML = OrderHTML.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")
            OrderHTML = OrderHTML.Append("<tr><td colspan=""8"" align=""left"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>Total Summary</td></tr>")
            OrderHTML = OrderHTML.Append("<tr bgColor=""white"">")
            OrderHTML = OrderHTML.Append("<td align=""center"" class=""smallText"">Total Price</td>")
            OrderHTML = OrderHTML.Append("<td align=""center"" class=""smallText"">Total Discount</td>")
            OrderHTML = OrderHTML.Append("<td align=""center"" class=""smallText"">Service Charge (" + VATString + ")</td>")
            OrderHTML = OrderHTML.Append("<td align=""center"" class=""smallText"">Total Sale</td>")
            OrderHTML = OrderHTML.Append("<td align=""center"" class=""smallText"">Vatable (" + VATString + ")</td>")
            OrderHTML = OrderHTML.Append("<td align=""center"" class=""smallText"">Total VAT</td>")
            OrderHTML = OrderHTML.Append("</tr>")
            OrderHTML = OrderHTML.Append("<tr bgColor=""white"">")
            If VATString = "V" Then
                ' "V" prints the VAT-inclusive line totals of status-2 receipts. Service charge is
                ' not included, since it has its own cell.
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""smallText"">" + Format(GrandVatableIncl, "##,##0.00") + "</td>")
            Else
                ' In "E" mode the price total removes item VAT and adds back the
                ' service-charge VAT that GrandTotalRefund also holds, which is only that of
                ' receipts whose TransactionVAT is not 0. Service charge has its own column.
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""smallText"">" + Format(GrandVatableIncl - GrandTotalRefund + RefundServiceChargeVAT, "##,##0.00") + "</td>")
            End If

            ' Total Discount adds the status-2 price gaps to the status-2 discount columns,
            ' matching the per-receipt discount rule.
            OrderHTML = OrderHTML.Append("<td align=""right"" class=""smallText"">" + Format(GrandTotalDetailVAT + GrandTotalDiscount, "##,##0.00") + "</td>")
            If VATString = "V" Then
                ' "V" prints service charge with its VAT, then the inclusive sale of lines plus
                ' service charge, then the summed TransactionVatable.
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""smallText"">" + Format(GrandTotalServiceCharge, "##,##0.00") + "</td>")
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""smallText"">" + Format(GrandTotalPrice, "##,##0.00") + "</td>")
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""smallText"">" + Format(GrandVatable, "##,##0.00") + "</td>")
            Else
                ' "E" removes the VAT held in GrandTotalRefund. Example: GrandTotalPrice 235.40
                ' and GrandTotalRefund 15.40 give a Total Sale of 220.00.
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""smallText"">" + Format(GrandTotalServiceCharge - SumServiceChargeVAT, "##,##0.00") + "</td>")
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""smallText"">" + Format(GrandTotalPrice - GrandTotalRefund, "##,##0.00") + "</td>")
                OrderHTML = OrderHTML.Append("<td align=""right"" class=""smallText"">" + Format(GrandVatable - GrandTotalRefund, "##,##0.00") + "</td>")
            End If

            ' Total VAT is GrandTotalRefund. It holds status-2 ProductVAT plus the service charge
            ' VAT of receipts whose TransactionVAT is not 0.
            OrderHTML = OrderHTML.Append("<td align=""right"" class=""smallText"">" + Format(GrandTotalRefund, "##,##0.00") + "</td>")
            OrderHTML = OrderHTML.Append("</tr>")
        End If

        OrderHTML = OrderHTML.Append("</table>")

        '''''''''''''''''''''''''''''''''''''
        ' Payment and discount summaries
        '''''''''''''''''''''''''''''''''''''
        If DisplaySummary = True Then
            Dim dtDummyPayment As DataTable
            Dim SaleDetails As String
            ' Payments are grouped by type and flags. The prepaid discount is rounded per row
            ' before summing; for example, 500 at 10 percent gives 50.00.
            dtDummyPayment = objDB.List("SELECT PayTypeID,PayTypeName,SUM(PayAmount) AS TotalPay,SUM(Round(PayAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(PaymentVAT) AS TotalVAT, IsSale,IsVAT,IsOtherReceipt FROM DummyPayment GROUP BY PayTypeID,PayTypeName,IsSale,IsVAT,IsOtherReceipt ORDER BY PayTypeID,PayTypeName,IsSale DESC", objCnn)
            ' Price gaps are counted in the price-promotion slot. Index 0 carries the full
            ' discount so the summary can show the total next to its parts.
            arrGrandTotalDiscDetail(1) += GrandTotalDetailVAT
            arrGrandTotalDiscDetail(0) = GrandTotalDetailVAT + GrandTotalDiscount
            ' FinalSaleAmount and GrandTotalVoid are not assigned in this method, so both are
            ' passed as 0. The grand refund and price follow the same status-2 rules as the table
            ' above.
            SaleDetails = SaleReportSummary(FinalSaleAmount, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, GrandTotalRefund, GrandTotalPrice, GrandTotalVoid, dtDummyPayment, PayByCreditMoney, arrGrandTotalDiscDetail, True, False, objCnn)
            OrderHTML = OrderHTML.Append(SaleDetails)
            ' DummyPayment is dropped only on this path. With DisplaySummary False, the rows
            ' inserted above stay in the table.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayment", objCnn)
        End If
        Return OrderHTML.ToString

    End Function

    ''' <summary>
    ''' Converts any cell value to text and HTML-encodes it, so &lt;, &gt; and &amp; in names show
    ''' as text. Convert.ToString turns DBNull into an empty string.
    ''' </summary>
    Private Shared Function EncodeReportText(ByVal value As Object) As String
        Return System.Net.WebUtility.HtmlEncode(System.Convert.ToString(value))
    End Function

End Class
