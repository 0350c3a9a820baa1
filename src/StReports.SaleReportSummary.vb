Option Strict Off
#Const IsDebug = 0
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl


Partial Public Class StReports

    ''' <summary>
    ''' Builds the HTML for the payment summary table, an optional prepaid breakdown, credit-money
    ''' rows and an optional discount statistics table, returns the markup, and sets
    ''' FinalSaleAmount. PaymentResult must carry TotalPay, TotalPayDiscount, TotalVAT, IsSale,
    ''' IsVAT, IsOtherReceipt, PayTypeID and PayTypeName. PayByCreditMoney must carry TotalPay,
    ''' TotalVAT, PayTypeID and PayTypeName. grandTotalVAT and grandTotalAfterVAT come from the
    ''' caller and are printed or compared as given, not recomputed here. ShopID selects the company
    ''' row whose VAT rate is used for credit money.
    ''' </summary>
    Public Function SaleReportSummary(ByRef FinalSaleAmount As Double, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, _
    ByVal StartDate As String, ByVal EndDate As String, ByVal grandTotalVAT As Double, ByVal grandTotalAfterVAT As Double, ByVal grandTotalVoid As Double, _
    ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal DiscountArray() As Double, ByVal ShowStatistics As Boolean,
    ByVal VATDisplay As Boolean, ByVal objCnn As MySqlConnection) As String

        ' PayRowIsSale sums TotalPay only for rows with IsSale = 1, so it can be compared with the
        ' all-rows total to show whether any non-sale payments are present.
        Dim PayRowIsSale As Double = 0
        Dim TotalPaymentAmount As Double = 0
        Dim strHTML As String = ""
        Dim i As Integer
        Dim DisplayDiscount As Boolean
        Dim numPayCol As String
        Dim prefClass As BackOfficeClass.Configuration.CPreferences
        Dim prefPropertyInfo As DataTable
        Dim AlignColor As String
        Dim TotalPayActual As Double
        Dim grandTotalPayDiscount As Double
        Dim grandVAT As Double = 0
        Dim PayTypeName As String
        ' The company VAT rate is a percentage such as 7, read once and used only to back VAT out
        ' of credit-money amounts. With no matching company row or a NULL value, the rate stays 0
        ' and those VAT cells print 0.00.
        Dim dtCompany As DataTable = objDB.List("SELECT CompanyVAT FROM CompanyProfile WHERE CompanyID=" & ShopID.ToString, objCnn)
        Dim VAT = 0.0
        If dtCompany.Rows.Count > 0 Then
            If Not IsDBNull(dtCompany.Rows(0)("CompanyVAT")) Then
                VAT = dtCompany.Rows(0)("CompanyVAT")
            Else
                VAT = 0
            End If
        End If
        ' The first pass over the payments computes the totals before any row is written, because
        ' each row prints its share of them. Example: rows (TotalPay 100, discount 0) and (200,
        ' 20) give TotalPaymentAmount 300 and TotalPayActual 280, and they turn the discount
        ' columns on.
        DisplayDiscount = False
        TotalPayActual = 0
        For i = 0 To PaymentResult.Rows.Count - 1
            TotalPaymentAmount = TotalPaymentAmount + PaymentResult.Rows(i)("TotalPay")
            TotalPayActual = TotalPayActual + (PaymentResult.Rows(i)("TotalPay") - PaymentResult.Rows(i)("TotalPayDiscount"))
            If PaymentResult.Rows(i)("TotalPayDiscount") > 0 Then
                DisplayDiscount = True
            End If
        Next
        ' numPayCol is the header colspan and must equal the number of cells in a payment row: 3
        ' base columns (type, amount, %), plus 1 for VAT, plus 3 for Disc/Actual/%. With both
        ' options on this gives 7.
        If VATDisplay = False Then
            If DisplayDiscount = True Then
                numPayCol = "6"
            Else
                numPayCol = "3"
            End If
        Else
            If DisplayDiscount = True Then
                numPayCol = "7"
            Else
                numPayCol = "4"
            End If
        End If
        ' The header order (type, VAT, amount, %, then the three discount columns) must match the
        ' cell order written for each payment row and for the total row below, or the columns
        ' shift.
        strHTML = strHTML & "<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        strHTML = strHTML & "<tr bgColor=""" & AdminBGColor & """>"
        strHTML = strHTML & "<td colspan=""" & numPayCol & """ align=""center"" class=""tdHeader"">Payment Summary</td>"
        strHTML = strHTML & "</tr>"
        strHTML = strHTML & "<tr bgColor=""" & AdminBGColor & """>"
        strHTML = strHTML & "<td align=""center"" class=""tdHeader"">Payment Type</td>"
        If VATDisplay = True Then
            strHTML = strHTML & "<td align=""center"" class=""tdHeader"">VAT</td>"
        End If
        strHTML = strHTML & "<td align=""center"" class=""tdHeader"">Amount</td>"
        strHTML = strHTML & "<td align=""center"" class=""tdHeader"">%</td>"
        If DisplayDiscount = True Then
            strHTML = strHTML & "<td align=""center"" class=""tdHeader"">Disc</td>"
            strHTML = strHTML & "<td align=""center"" class=""tdHeader"">Actual</td>"
            strHTML = strHTML & "<td align=""center"" class=""tdHeader"">%</td>"
        End If
        strHTML = strHTML & "</tr>"
        ' The second pass writes one row per payment type and accumulates the discount and VAT
        ' totals that the footer rows print.
        grandTotalPayDiscount = 0
        For i = 0 To PaymentResult.Rows.Count - 1
            ' Both branches set the same CSS class, so the test only matters for adding sale
            ' payments to PayRowIsSale.
            If PaymentResult.Rows(i)("IsSale") = 1 Then
                PayRowIsSale = PayRowIsSale + PaymentResult.Rows(i)("TotalPay")
                AlignColor = "smallText"
            Else
                AlignColor = "smallText"
            End If
            grandTotalPayDiscount = grandTotalPayDiscount + PaymentResult.Rows(i)("TotalPayDiscount")
            strHTML = strHTML & "<tr>"
            ' Every branch emits the same name cell, so the pay-type test changes nothing in the
            ' output unless one branch's markup is edited. VB And binds tighter than Or, so the
            ' IsSale = 1 test applies only to the PayTypeID >= 10 part and not to PayTypeID 7.
            If (PaymentResult.Rows(i)("PayTypeID") = 7 Or (PaymentResult.Rows(i)("PayTypeID") >= 10 And PaymentResult.Rows(i)("IsOtherReceipt") = 0) And PaymentResult.Rows(i)("IsSale") = 1) Then
                strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & PaymentResult.Rows(i)("PayTypeName") & "</td>"
            ElseIf PaymentResult.Rows(i)("PayTypeID") = 2 Then
                strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & PaymentResult.Rows(i)("PayTypeName") & "</td>"
            ElseIf PaymentResult.Rows(i)("PayTypeID") = 5 Then
                strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & PaymentResult.Rows(i)("PayTypeName") & "</td>"
            ElseIf PaymentResult.Rows(i)("PayTypeID") = 3 Then
                strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & PaymentResult.Rows(i)("PayTypeName") & "</td>"
            ElseIf PaymentResult.Rows(i)("PayTypeID") = 9 Then
                strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & PaymentResult.Rows(i)("PayTypeName") & "</td>"
            Else
                strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & PaymentResult.Rows(i)("PayTypeName") & "</td>"
            End If
            If VATDisplay = True Then
                ' Rows flagged IsVAT = 1 show a dash and are left out of grandVAT. Only the VAT of
                ' the other rows is summed, and that sum is later subtracted from grandTotalVAT in
                ' the sale-only and credit-money rows.
                If PaymentResult.Rows(i)("IsVAT") = 1 Then
                    strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & "-" & "</td>"
                Else
                    grandVAT = grandVAT + PaymentResult.Rows(i)("TotalVAT")
                    ' The "##,##0.00" pattern groups thousands and keeps two decimals, so 1234.5
                    ' prints as 1,234.50.
                    strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & Format(PaymentResult.Rows(i)("TotalVAT"), "##,##0.00") & "</td>"
                End If
            End If

            strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(PaymentResult.Rows(i)("TotalPay"), "##,##0.00") & "</td>"
            ' The row's share of the gross total: with the example totals above, a 200 payment
            ' prints 66.67%.
            strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format((PaymentResult.Rows(i)("TotalPay") / TotalPaymentAmount) * 100, "##,##0.00") & "%</td>"
            If DisplayDiscount = True Then
                If PaymentResult.Rows(i)("TotalPayDiscount") > 0 Then
                    strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(PaymentResult.Rows(i)("TotalPayDiscount"), "##,##0.00") & "</td>"
                Else
                    strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & "-" & "</td>"
                End If
                strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format((PaymentResult.Rows(i)("TotalPay") - PaymentResult.Rows(i)("TotalPayDiscount")), "##,##0.00") & "</td>"
                ' The row's share of the net total after prepaid discount: (200 - 20) * 100 / 280
                ' prints 64.29%.
                strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(((PaymentResult.Rows(i)("TotalPay") - PaymentResult.Rows(i)("TotalPayDiscount")) * 100) / TotalPayActual, "##,##0.00") & "%</td>"
            End If
            strHTML = strHTML & "</tr>"
        Next
        AlignColor = "smallText"
        strHTML = strHTML & "<tr bgColor=""" & GrayBGColor & """>"
        strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & "Total Payment" & "</td>"
        If VATDisplay = True Then
            ' The footer VAT is the caller's grandTotalVAT, not the sum of the row VAT cells, so
            ' the two differ when some rows are IsVAT = 1.
            strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(grandTotalVAT, "##,##0.00") & "</td>"
        End If
        strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(TotalPaymentAmount, "##,##0.00") & "</td>"
        ' The footer percentage is fixed text rather than a sum of the row shares, which after
        ' rounding can add up to slightly more or less than 100.
        strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & "100.00" & "%</td>"
        If DisplayDiscount = True Then
            strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(grandTotalPayDiscount, "##,##0.00") & "</td>"
            strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format((TotalPaymentAmount - grandTotalPayDiscount), "##,##0.00") & "</td>"
            strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & "100.00" & "%</td>"
        End If
        strHTML = strHTML & "</tr>"

        prefClass = New BackOfficeClass.Configuration.CPreferences
        ' Row 0 of the preferences for id 1 is read without a row-count check, so that table must
        ' return at least one row. Only when SummaryPrepaidInSaleReport is 1 are the difference
        ' row and the sale-only row added.
        prefPropertyInfo = prefClass.PropertyInfo(1, objCnn)
        If prefPropertyInfo.Rows(0)("SummaryPrepaidInSaleReport") = 1 Then
            ' Amount Diff shows payments minus the caller's after-VAT sale total. For example, 300
            ' paid against 280 sold prints 20.00. The row is skipped only when the two Doubles are
            ' exactly equal.
            If TotalPaymentAmount <> grandTotalAfterVAT Then
                strHTML = strHTML & "<tr>"
                strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & "Amount Diff" & "</td>"
                If VATDisplay = True Then
                    strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & "-" & "</td>"
                End If
                strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(TotalPaymentAmount - grandTotalAfterVAT, "##,##0.00") & "</td>"
                strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & "-" & "</td>"
                strHTML = strHTML & "</tr>"
            End If
            ' When some payments are non-sale rows, this row shows the sale-only amount and a VAT
            ' equal to grandTotalVAT minus the VAT summed in grandVAT.
            If TotalPaymentAmount <> PayRowIsSale Then
                strHTML = strHTML & "<tr bgColor=""#ebebeb"">"
                strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & "Total Payment (Not count prepaid payment)" & "</td>"
                If VATDisplay = True Then
                    strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(grandTotalVAT - grandVAT, "##,##0.00") & "</td>"
                End If
                strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(PayRowIsSale, "##,##0.00") & "</td>"
                strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & "-" & "</td>"
                strHTML = strHTML & "</tr>"
            End If
        End If
        AlignColor = "smallText"
        ' FinalSaleAmount starts as the after-VAT sale total and grows by the credit-money total
        ' only when that total is positive.
        FinalSaleAmount = grandTotalAfterVAT
        Dim TotalCreditMoney As Double = 0.0
        Dim CreditMoneyVAT As Double = 0.0
        If PayByCreditMoney.Rows.Count > 0 Then
            ' The first pass totals the credit money so the second pass can print each row's
            ' share. Rows with a NULL TotalPay are skipped in both passes, which keeps the shares
            ' consistent with the total.
            For i = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(i)("TotalPay")) Then
                    TotalCreditMoney = TotalCreditMoney + PayByCreditMoney.Rows(i)("TotalPay")
                End If
            Next
            For i = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(i)("TotalPay")) Then
                    ' CreditMoneyVAT sums the stored TotalVAT column for the summary row. The
                    ' per-row VAT cell below is recomputed from the company rate instead, so the
                    ' row cells and the summary can disagree.
                    CreditMoneyVAT = CreditMoneyVAT + PayByCreditMoney.Rows(i)("TotalVAT")
                    strHTML = strHTML & "<tr>"
                    If Not IsDBNull(PayByCreditMoney.Rows(i)("PayTypeName")) Then
                        PayTypeName = PayByCreditMoney.Rows(i)("PayTypeName")
                    Else
                        ' A NULL name comes from the outer join to paytype finding no type; such
                        ' rows get a fixed label instead.
                        PayTypeName = "Back Office"
                    End If
                    ' The link opens the credit-money report in a popup for this pay type and date
                    ' range. Single quotes in the dates are escaped with a backslash because the
                    ' dates sit inside a single-quoted JavaScript string in the href.
                    strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """><a class=""" & AlignColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=" & PayByCreditMoney.Rows(i)("PayTypeID").ToString & "&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & "Credit Money: Paid By " & PayTypeName & "</a></td>"
                    If VATDisplay = True Then
                        ' Backs VAT out of a VAT-inclusive amount. With a 7% rate, 107.00 paid
                        ' gives 107 × 7 / 107 = 7.00.
                        strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(PayByCreditMoney.Rows(i)("TotalPay") * (VAT / (VAT + 100)), "##,##0.00") & "</td>"
                    End If
                    strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(PayByCreditMoney.Rows(i)("TotalPay"), "##,##0.00") & "</td>"
                    strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(((PayByCreditMoney.Rows(i)("TotalPay") / TotalCreditMoney) * 100), "##,##0.00") & "%</td>"
                    strHTML = strHTML & "</tr>"
                End If
            Next
            ' The summary rows appear only for a positive total. A zero or negative sum still
            ' prints the per-type rows above but adds no summary and leaves FinalSaleAmount
            ' unchanged.
            If TotalCreditMoney > 0 Then
                strHTML = strHTML & "<tr bgColor=""#eeeeee"">"
                ' PayTypeID=-1 is passed to the credit-money report for the all-types view of the
                ' same date range.
                strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """><a class=""" & AlignColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=-1&StartDate=" & Replace(StartDate, "'", "\'") & "&EndDate=" & Replace(EndDate, "'", "\'") & "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & "Summary Credit Money" & "</a></td>"
                If VATDisplay = True Then
                    strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(CreditMoneyVAT, "##,##0.00") & "</td>"
                End If
                strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(TotalCreditMoney, "##,##0.00") & "</td>"
                strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & "100.00" & "%</td>"
                strHTML = strHTML & "</tr>"
                strHTML = strHTML & "<tr bgColor=""#ebebeb"">"
                strHTML = strHTML & "<td align=""right"" class=""" & AlignColor & """>" & "Total Payment (include credit money)" & "</td>"
                If VATDisplay = True Then
                    ' The combined VAT adds credit-money VAT to the sale VAT and subtracts
                    ' grandVAT, the same adjustment made in the sale-only row above.
                    strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(grandTotalVAT + CreditMoneyVAT - grandVAT, "##,##0.00") & "</td>"
                End If
                strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & Format(TotalPaymentAmount + TotalCreditMoney, "##,##0.00") & "</td>"
                strHTML = strHTML & "<td class=""" & AlignColor & """ align=""right"">" & "-" & "</td>"
                strHTML = strHTML & "</tr>"
                FinalSaleAmount = FinalSaleAmount + TotalCreditMoney
            End If
        End If
        strHTML = strHTML & "</table>"

        ' DiscountArray is indexed 0 to 6: index 0 is the total, and 1 to 6 are the price, member,
        ' staff, coupon, voucher and other discounts. It must have at least seven elements when
        ' statistics are on. The whole table is skipped when the total is 0, and each category row
        ' is skipped when its own value is 0.
        If ShowStatistics = True Then
            strHTML = strHTML & "<br><table><tr>"
            If DiscountArray(0) <> 0 Then
                strHTML = strHTML & "<td valign=""top"">"
                strHTML = strHTML & "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                strHTML = strHTML & "<tr>"
                strHTML = strHTML & "<td colspan=""3"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & "Discount Summary (% based on " & Format(grandTotalAfterVAT, "##,##0.00") & ")" & "</td>"
                strHTML = strHTML & "</tr>"
                strHTML = strHTML & "<tr>"
                strHTML = strHTML & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & "Name" & "</td>"
                strHTML = strHTML & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & "Discount" & "</td>"
                strHTML = strHTML & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & "%" & "</td>"
                strHTML = strHTML & "</tr>"
                If DiscountArray(1) <> 0 Then
                    strHTML = strHTML & "<tr>"
                    strHTML = strHTML & "<td align=""left"" class=""smallText"">" & "Price Discount" & "</td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(1), "##,##0.00") & " </td>"
                    ' Each percentage is taken of grandTotalAfterVAT, the base named in the
                    ' header. For example, 50.00 of discount on 1,000.00 prints 5.00%.
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format((DiscountArray(1) * 100) / grandTotalAfterVAT, "##,##0.00") & "%</td>"
                    strHTML = strHTML & "</tr>"
                End If
                If DiscountArray(2) <> 0 Then
                    strHTML = strHTML & "<tr>"
                    strHTML = strHTML & "<td align=""left"" class=""smallText"">" & "Member Discount" & "</td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(2), "##,##0.00") & " </td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format((DiscountArray(2) * 100) / grandTotalAfterVAT, "##,##0.00") & "%</td>"
                    strHTML = strHTML & "</tr>"
                End If
                If DiscountArray(3) <> 0 Then
                    strHTML = strHTML & "<tr>"
                    strHTML = strHTML & "<td align=""left"" class=""smallText"">" & "Staff Discount" & "</td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(3), "##,##0.00") & " </td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format((DiscountArray(3) * 100) / grandTotalAfterVAT, "##,##0.00") & "%</td>"
                    strHTML = strHTML & "</tr>"
                End If
                If DiscountArray(4) <> 0 Then
                    strHTML = strHTML & "<tr>"
                    strHTML = strHTML & "<td align=""left"" class=""smallText"">" & "Coupon Discount" & "</td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(4), "##,##0.00") & " </td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format((DiscountArray(4) * 100) / grandTotalAfterVAT, "##,##0.00") & "%</td>"
                    strHTML = strHTML & "</tr>"
                End If
                If DiscountArray(5) <> 0 Then
                    strHTML = strHTML & "<tr>"
                    strHTML = strHTML & "<td align=""left"" class=""smallText"">" & "Voucher Discount" & "</td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(5), "##,##0.00") & " </td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format((DiscountArray(5) * 100) / grandTotalAfterVAT, "##,##0.00") & "%</td>"
                    strHTML = strHTML & "</tr>"
                End If
                If DiscountArray(6) <> 0 Then
                    strHTML = strHTML & "<tr>"
                    strHTML = strHTML & "<td align=""left"" class=""smallText"">" & "Other Discount" & "</td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(6), "##,##0.00") & " </td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"">" & Format((DiscountArray(6) * 100) / grandTotalAfterVAT, "##,##0.00") & "%</td>"
                    strHTML = strHTML & "</tr>"
                End If
                ' This repeats the outer test, so the total row is always written whenever the
                ' discount table is.
                If DiscountArray(0) <> 0 Then
                    strHTML = strHTML & "<tr>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & "Total Discount" & "</td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & Format(DiscountArray(0), "##,##0.00") & " </td>"
                    strHTML = strHTML & "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & Format((DiscountArray(0) * 100) / grandTotalAfterVAT, "##,##0.00") & "%</td>"
                    strHTML = strHTML & "</tr>"
                End If
                strHTML = strHTML & "</table>"
                strHTML = strHTML & "</td>"
            End If
            strHTML = strHTML & "</tr></table>"
        End If
        Return strHTML
    End Function

    ''' <summary>
    ''' Lists the not-in-revenue type rows that at least one product type refers to. The comma join
    ''' yields one row per matching ProductType, so a type used by several product types appears
    ''' several times. Any exception falls back to a query that returns no rows, so the caller gets
    ''' an empty table with BankName's columns instead of the error.
    ''' </summary>
    Public Function NotInRevenueType(ByVal objCnn As MySqlConnection) As DataTable
        Dim dtProductTypeNotIn As DataTable
        Try
            dtProductTypeNotIn = objDB.List("select a.* from ProductNotInRevenueType a, ProductType b where a.NotInRevenueID=b.NotInRevenue order by a.NotInRevenueID", objCnn)
        Catch ex As Exception
            dtProductTypeNotIn = objDB.List("select * from bankname where 0=1", objCnn)
        End Try
        Return dtProductTypeNotIn
    End Function

    ''' <summary>
    ''' Lists the pay types used by transactions with TransactionStatusID 2 and a positive ReceiptID
    ''' in the range, with a count of payment rows per type. ShopID is a comma-separated list, and
    ''' StartDate and EndDate are inserted as SQL expressions, so they must already be quoted
    ''' literals. If any of the three is empty, the 0=1 criterion returns an empty table with the
    ''' same columns.
    ''' </summary>
    Public Function GetSalePayType(ByVal ShopID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim Criteria As String = ""
        If ShopID <> "" And StartDate <> "" And EndDate <> "" Then
            Criteria = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND ShopID IN (" & ShopID & ")"
        Else
            Criteria = " AND 0=1"
        End If
        Dim strSelectPay As String = "select count(*),PayTypeID,c.PayType AS PayTypeName,c.PrepaidDiscountPercent,c.IsVAT,c.IsSale,c.IsOtherReceipt from OrderTransaction a, PayDetail b, PayType c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID AND TransactionStatusID=2 AND ReceiptID>0 " & Criteria & " group by PayTypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by PayTypeID"
        Return objDB.List(strSelectPay, objCnn)
    End Function

End Class
