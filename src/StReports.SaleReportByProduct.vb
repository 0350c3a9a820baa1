' Builds an HTML sale-by-product report from the line-item rows in dtTable. It writes one row per
' item, in department blocks nested inside product-group blocks, and adds a subtotal row at each
' department and group break and a grand total row at the end. Breaks are found only by comparing
' each row with the one before it, so rows must arrive sorted so that each group/department pair
' is contiguous. A ProductLevel lookup decides whether shown prices add the excluded VAT ("V") or
' not ("E"). The markup ends with a closing table tag, so the caller must already have opened the
' table and its header row. Results go back through ResultString, grandTotal and VATTotal.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.Text

Partial Public Class StReports
#Region "sale report"
    ''' <summary>
    ''' dtTable must hold the ID, name, price, discount, VAT and status columns read below.
    ''' ProductSettype, TransactionStatusID and VATType are compared without DBNull checks. Only
    ''' rows with TransactionStatusID 2 add to the quantity, price, discount, VAT and net totals.
    ''' The net of other rows is collected as a void amount. objDB must already be set on the class,
    ''' because the shop lookup goes through it.
    ''' </summary>
    Public Function SaleReportByProduct(ByRef ResultString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal objCnn As MySqlConnection) As String
        ' Append returns the same builder, so the reassignments in x = x.Append(...) keep working
        ' on one buffer.
        Dim x As New StringBuilder
        Dim n, iRow As Integer
        Dim SaleSummaryRowColor As String
        ' The discount detail has eight slots, one per discount kind. Slot 1 is price promotion, 2
        ' member, 3 staff, 4 coupon, 5 voucher, and 6 gathers other-percent, each-product-other
        ' and compensate discounts. Slot 0 is filled only in the summary step, with the whole
        ' discount.
        Dim arrGrandTotalDiscDetail() As Double
        Dim iProdGroupID, iDeptID, PreviousProdGroup, PreviousDeptID As Integer
        Dim RowDiscount As Double
        Dim LinePrice As Double
        Dim RowQty, UnitPrice, LineDiscount As Double
        Dim VATTypeMark As String
        Dim FinalSaleAmount As Double

        ' The per-department sums are reset at every block header. At each department break they
        ' are folded into the per-group sums, which are reset only when the group changes. The
        ' AllGroup and GrandTotal sums run over the whole table.
        Dim SumTotalDiscountPricePerDept, SumTotalDiscountPercentPerDept, SumTotalValuePerDept As Double
        Dim SumTotalPricePerDeptAfterVAT, SumTotalPricePerDeptNoDiscount, SumTotalQtyPerDept As Double
        Dim SumTotalPricePerGroupBeforeVAT, SumTotalDiscountValuePerGroup, SumTotalDiscountPercentPerGroup As Double
        Dim SumTotalValuePerGroup, SumTotalVATPerGroup, SumTotalPricePerGroupAfterVAT As Double
        Dim SumTotalPricePerGroupNoDiscount, SumTotalQtyPerGroup As Double
        Dim GrandTotalQty, GrandTotalPricePerGroupAfterVAT, GrandTotalPricePerGroupExcludeVAT, GrandTotalPricePerGroupIncludeVAT As Double
        Dim GrandTotalExcludeVAT, GrandTotalIncludeVAT, GrandTotalServiceCharge As Double
        Dim TotalPriceBeforeVATAllGroup, TotalLineDiscountAllGroup, TotalDiscountPricePerDeptAllGroup As Double
        Dim TotalValueAllGroup, TotalVATAllGroup, GrandTotalPricePerGroupBeforeVAT As Double
        Dim TotalPriceIncludeVATAllGroup, TotalServiceCHarge, TotalQtyAllGroup As Double
        Dim GrandTotalVoid As Double
        Dim ServiceCHargeVAT As Double

        Dim SumTotalPricePerDeptBeforeVAT As Double = 0
        SumTotalDiscountPricePerDept = 0
        SumTotalDiscountPercentPerDept = 0
        SumTotalValuePerDept = 0
        Dim SumTotalVATPerDept As Double = 0
        SumTotalPricePerDeptAfterVAT = 0
        SumTotalPricePerDeptNoDiscount = 0
        SumTotalQtyPerDept = 0

        SumTotalPricePerGroupBeforeVAT = 0
        SumTotalDiscountValuePerGroup = 0
        SumTotalDiscountPercentPerGroup = 0
        SumTotalValuePerGroup = 0
        SumTotalVATPerGroup = 0
        SumTotalPricePerGroupAfterVAT = 0
        SumTotalPricePerGroupNoDiscount = 0
        SumTotalQtyPerGroup = 0

        GrandTotalQty = 0
        GrandTotalPricePerGroupAfterVAT = 0
        GrandTotalPricePerGroupExcludeVAT = 0
        GrandTotalPricePerGroupIncludeVAT = 0
        Dim GrandTotalBeforeVAT As Double = 0
        GrandTotalExcludeVAT = 0
        GrandTotalIncludeVAT = 0
        GrandTotalServiceCharge = 0

        TotalPriceBeforeVATAllGroup = 0
        TotalLineDiscountAllGroup = 0
        TotalDiscountPricePerDeptAllGroup = 0
        TotalValueAllGroup = 0
        TotalVATAllGroup = 0
        GrandTotalPricePerGroupBeforeVAT = 0
        TotalPriceIncludeVATAllGroup = 0
        TotalServiceCHarge = 0
        TotalQtyAllGroup = 0

        ' The bound 7 gives eight elements, indices 0 to 7, all starting at 0.
        arrGrandTotalDiscDetail = New Double(7) {}
        GrandTotalVoid = 0
        LinePrice = 0

        SaleSummaryRowColor = "white"

        ' This CSS class is used for every body and subtotal cell.
        Dim c_td As String = "smallText"

        ' n numbers the rows inside the current department block and goes back to 1 at each new
        ' block header.
        n = 1

        ' The shop filter is only used by the service charge query. A ShopID of 0 or less leaves
        ' it empty, so every shop is counted.
        Dim ShopCriteria As String = ""
        If ShopID > 0 Then
            ShopCriteria = " AND a.ShopID = " + ShopID.ToString
        End If
        ServiceCHargeVAT = 0
        ' This runs after ShopCriteria is built, so a ShopID of 0 still means no filter in SQL,
        ' while the ProductLevel lookup and the summary call use level 1.
        If ShopID = 0 Then
            ShopID = 1
        End If
        ' A DisplayReceiptVATableType of 2 on the level switches the report to "E" mode, where
        ' line prices are TotalRetailPrice alone. Any other value keeps "V", where
        ' ProductExcludeVAT is added.
        Dim dtShopData As DataTable = objDB.List("select * from ProductLevel where ProductLevelID=" + ShopID.ToString, objCnn)
        Dim DisplayReceiptVATableType As String = "V"
        If dtShopData.Rows.Count > 0 Then
            If dtShopData.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
                DisplayReceiptVATableType = "E"
            End If
        Else
            ' When no level matches the ID, the first non-deleted shop level decides the mode. If
            ' none exists either, the mode stays "V".
            dtShopData = objDB.List("select * from ProductLevel where IsShop=1 AND Deleted=0", objCnn)
            If dtShopData.Rows.Count > 0 Then
                If dtShopData.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
                    DisplayReceiptVATableType = "E"
                End If
            End If
        End If
        ' PreviousDeptID starts at 0, but that has no effect, because the group test already
        ' differs on the first row.
        PreviousProdGroup = -1
        For iRow = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(iRow).Item("ProductGroupID")) Then
                iProdGroupID = dtTable.Rows(iRow).Item("ProductGroupID")
            Else
                iProdGroupID = 0
            End If
            If Not IsDBNull(dtTable.Rows(iRow).Item("ProductDeptID")) Then
                iDeptID = dtTable.Rows(iRow).Item("ProductDeptID")
            Else
                iDeptID = 0
            End If
            ' This is a break when the group or the department changes. Null IDs count as 0,
            ' the same as at the end of each row, so rows with null and zero IDs fall into the
            ' same block. PreviousProdGroup starts at -1, so the first row always opens a block.
            If Not (PreviousProdGroup = iProdGroupID And PreviousDeptID = iDeptID) Then
                ' The block being closed belongs to the previous row, so its department name comes
                ' from iRow - 1. Folding the department sums into the group sums here, before the
                ' group test, means a group summary always includes the department that closes
                ' with it.
                If iRow <> 0 Then
                    x = x.Append("<tr bgColor=""" + SaleSummaryRowColor + """>")
                    x = x.Append("<td colspan=""4"" align=""right"" class=""" + c_td + """>Total for " + dtTable.Rows(iRow - 1).Item("ProductDeptName") + "</td>")
                    x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalQtyPerDept, "##,##0.0") + "</td>")
                    x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalPricePerDeptBeforeVAT, "##,##0.00") + "</td>")
                    x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalDiscountPricePerDept + SumTotalDiscountPercentPerDept, "##,##0.00") + "</td>")
                    x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalPricePerDeptAfterVAT, "##,##0.00") + "</td>")
                    x = x.Append("<td></td></tr>")

                    ' The group keeps line discounts (retail minus charged price) and the summed
                    ' discount columns in separate sums, and adds them only when printing.
                    SumTotalDiscountValuePerGroup = SumTotalDiscountValuePerGroup + SumTotalDiscountPricePerDept
                    SumTotalDiscountPercentPerGroup = SumTotalDiscountPercentPerGroup + SumTotalDiscountPercentPerDept
                    SumTotalValuePerGroup = SumTotalValuePerGroup + SumTotalValuePerDept
                    SumTotalVATPerGroup = SumTotalVATPerGroup + SumTotalVATPerDept
                    SumTotalPricePerGroupAfterVAT = SumTotalPricePerGroupAfterVAT + SumTotalPricePerDeptAfterVAT
                    SumTotalPricePerGroupBeforeVAT = SumTotalPricePerGroupBeforeVAT + SumTotalPricePerDeptBeforeVAT
                    SumTotalQtyPerGroup = SumTotalQtyPerGroup + SumTotalQtyPerDept
                End If
                ' A group change prints the finished group's summary and clears the group sums. A
                ' department-only change skips this, so the group sums keep growing.
                If PreviousProdGroup <> iProdGroupID Then
                    If iRow <> 0 Then
                        x = x.Append("<tr bgColor=""" + GrayBGColor + """>")
                        x = x.Append("<td colspan=""4"" align=""right"" class=""" + c_td + """>Summary for " + dtTable.Rows(iRow - 1).Item("ProductGroupName") + " group</td>")
                        x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalQtyPerGroup, "##,##0.0") + "</td>")
                        x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalPricePerGroupBeforeVAT, "##,##0.00") + "</td>")
                        x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalDiscountValuePerGroup + SumTotalDiscountPercentPerGroup, "##,##0.00") + "</td>")
                        x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalPricePerGroupAfterVAT, "##,##0.00") + "</td>")
                        x = x.Append("<td></td></tr>")
                    End If
                    SumTotalDiscountValuePerGroup = 0
                    SumTotalDiscountPercentPerGroup = 0
                    SumTotalValuePerGroup = 0
                    SumTotalVATPerGroup = 0
                    SumTotalPricePerGroupAfterVAT = 0
                    SumTotalPricePerGroupBeforeVAT = 0
                    SumTotalQtyPerGroup = 0
                End If

                ' The header spans nine columns: row number, code, name, unit price, qty, line
                ' price, discount, net and VAT mark. The subtotal rows cover the same width with a
                ' four-column label cell.
                x = x.Append("<tr><td colspan=""9"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(iRow).Item("ProductGroupName") + " :: " + dtTable.Rows(iRow).Item("ProductDeptName") + "</td></tr>")
                n = 1
                SumTotalDiscountPricePerDept = 0
                SumTotalDiscountPercentPerDept = 0
                SumTotalValuePerDept = 0
                SumTotalVATPerDept = 0
                SumTotalPricePerDeptAfterVAT = 0
                SumTotalPricePerDeptBeforeVAT = 0
                SumTotalQtyPerDept = 0
            End If
            x = x.Append("<tr bgColor=""" + SaleSummaryRowColor + """>")
            x = x.Append("<td align=""right"" class=""" + c_td + """>" + n.ToString + ")</td>")
            If Not IsDBNull(dtTable.Rows(iRow).Item("ProductCode")) Then
                x = x.Append("<td align=""left"" class=""" + c_td + """>" & dtTable.Rows(iRow).Item("ProductCode") & "</td>")
            Else
                x = x.Append("<td align=""left"" class=""" + c_td + """>-</td>")
            End If

            Dim ProductSetTypeMark As String

            ' A negative ProductSettype marks a set row with "**". Its price, line discount and
            ' net are zeroed or skipped below, but its quantity and its discount columns are still
            ' counted when its status is 2.
            If dtTable.Rows(iRow).Item("ProductSettype") < 0 Then
                ProductSetTypeMark = "**"
            Else
                ProductSetTypeMark = ""
            End If
            If Not IsDBNull(dtTable.Rows(iRow).Item("ProductName")) Then
                x = x.Append("<td align=""left"" class=""" + c_td + """>" & (dtTable.Rows(iRow).Item("ProductName") + ProductSetTypeMark) & "</td>")
            ElseIf Not IsDBNull(dtTable.Rows(iRow).Item("OtherFoodName")) Then
                x = x.Append("<td align=""left"" class=""" + c_td + """>" & dtTable.Rows(iRow).Item("OtherFoodName") & "</td>")
            Else
                x = x.Append("<td align=""left"" class=""" + c_td + """>-</td>")
            End If
            If Not IsDBNull(dtTable.Rows(iRow).Item("Amount")) Then
                ' Amount is shown for every row but counted in the totals only when the status is
                ' 2. A null Amount becomes 0, which also keeps the unit price at 0.
                RowQty = dtTable.Rows(iRow).Item("Amount")
                If dtTable.Rows(iRow).Item("TransactionStatusID") = 2 Then
                    SumTotalQtyPerDept = SumTotalQtyPerDept + RowQty
                    TotalQtyAllGroup = TotalQtyAllGroup + RowQty
                End If
            Else
                RowQty = 0
            End If
            If Not IsDBNull(dtTable.Rows(iRow).Item("TotalRetailPrice")) And (Not IsDBNull(dtTable.Rows(iRow).Item("ProductExcludeVAT"))) Then
                If dtTable.Rows(iRow).Item("ProductSettype") < 0 Then
                    LinePrice = 0
                Else
                    ' For example, a TotalRetailPrice of 100 with a ProductExcludeVAT of 7 shows
                    ' 107.00 in "V" mode and 100.00 in "E" mode.
                    If DisplayReceiptVATableType = "V" Then
                        LinePrice = dtTable.Rows(iRow).Item("TotalRetailPrice") + dtTable.Rows(iRow).Item("ProductExcludeVAT")
                    Else
                        LinePrice = dtTable.Rows(iRow).Item("TotalRetailPrice")
                    End If
                End If
                ' This gives the unit price as the line price divided by the row's Amount, for
                ' example 300 / 3 = 100.00. An Amount of zero or null gives 0.00.
                UnitPrice = If(RowQty <> 0, LinePrice / RowQty, 0)
                x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(UnitPrice, "##,##0.00") + "</td>")
                ' Only a positive quantity is printed. A zero or negative Amount shows "-",
                ' although the negative value is still added to the totals.
                If RowQty > 0 Then
                    x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(RowQty, "##,##0.0") + "</td>")
                Else
                    x = x.Append("<td align=""right"" class=""" + c_td + """>-</td>")
                End If
                x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(LinePrice, "##,##0.00") + "</td>")
                ' The before-VAT price totals repeat the same V/E rule as LinePrice, but only for
                ' status-2, non-set rows. As a result, the Grand Total price can be smaller than
                ' the sum of the shown line prices.
                If dtTable.Rows(iRow).Item("TransactionStatusID") = 2 And dtTable.Rows(iRow).Item("ProductSettype") >= 0 Then
                    If DisplayReceiptVATableType = "V" Then
                        SumTotalPricePerDeptBeforeVAT = SumTotalPricePerDeptBeforeVAT + (dtTable.Rows(iRow).Item("TotalRetailPrice") + dtTable.Rows(iRow).Item("ProductExcludeVAT"))
                        TotalPriceBeforeVATAllGroup = TotalPriceBeforeVATAllGroup + (dtTable.Rows(iRow).Item("TotalRetailPrice") + dtTable.Rows(iRow).Item("ProductExcludeVAT"))
                    Else
                        SumTotalPricePerDeptBeforeVAT = SumTotalPricePerDeptBeforeVAT + dtTable.Rows(iRow).Item("TotalRetailPrice")
                        TotalPriceBeforeVATAllGroup = TotalPriceBeforeVATAllGroup + dtTable.Rows(iRow).Item("TotalRetailPrice")
                    End If
                End If
            Else
                ' When the retail price or the excluded VAT is null, the row shows 0.00 and
                ' adds nothing to the price totals; its price counts as 0 in its net sale too.
                LinePrice = 0
                x = x.Append("<td align=""right"" class=""" + c_td + """>0.00</td>")
                If RowQty > 0 Then
                    x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(RowQty, "##,##0.0") + "</td>")
                Else
                    x = x.Append("<td align=""right"" class=""" + c_td + """>-</td>")
                End If
                x = x.Append("<td align=""right"" class=""" + c_td + """>0.00</td>")
                UnitPrice = 0
            End If
            If (Not IsDBNull(dtTable.Rows(iRow).Item("TotalRetailPrice"))) And (Not IsDBNull(dtTable.Rows(iRow).Item("TotalPrice"))) And dtTable.Rows(iRow).Item("ProductSettype") >= 0 Then
                ' For example, a TotalRetailPrice of 120 and a TotalPrice of 100 give a line
                ' discount of 20. It is shown for any status but summed only for status 2.
                LineDiscount = dtTable.Rows(iRow).Item("TotalRetailPrice") - dtTable.Rows(iRow).Item("TotalPrice")
                If dtTable.Rows(iRow).Item("TransactionStatusID") = 2 Then
                    SumTotalDiscountPricePerDept = SumTotalDiscountPricePerDept + (dtTable.Rows(iRow).Item("TotalRetailPrice") - dtTable.Rows(iRow).Item("TotalPrice"))
                    TotalLineDiscountAllGroup = TotalLineDiscountAllGroup + (dtTable.Rows(iRow).Item("TotalRetailPrice") - dtTable.Rows(iRow).Item("TotalPrice"))
                End If
            Else
                LineDiscount = 0
            End If
            ' The discount columns of a status-2 row are summed into one value, and each
            ' column is also added to its arrGrandTotalDiscDetail slot. Any other row's sum is 0.
            RowDiscount = 0
            If dtTable.Rows(iRow).Item("TransactionStatusID") = 2 Then
                If Not IsDBNull(dtTable.Rows(iRow).Item("MemberDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(iRow).Item("MemberDiscount")
                    arrGrandTotalDiscDetail(2) = arrGrandTotalDiscDetail(2) + dtTable.Rows(iRow).Item("MemberDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(iRow).Item("StaffDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(iRow).Item("StaffDiscount")
                    arrGrandTotalDiscDetail(3) = arrGrandTotalDiscDetail(3) + dtTable.Rows(iRow).Item("StaffDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(iRow).Item("CouponDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(iRow).Item("CouponDiscount")
                    arrGrandTotalDiscDetail(4) = arrGrandTotalDiscDetail(4) + dtTable.Rows(iRow).Item("CouponDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(iRow).Item("OtherPercentDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(iRow).Item("OtherPercentDiscount")
                    arrGrandTotalDiscDetail(6) = arrGrandTotalDiscDetail(6) + dtTable.Rows(iRow).Item("OtherPercentDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(iRow).Item("EachProductOtherDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(iRow).Item("EachProductOtherDiscount")
                    arrGrandTotalDiscDetail(6) = arrGrandTotalDiscDetail(6) + dtTable.Rows(iRow).Item("EachProductOtherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(iRow).Item("VoucherDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(iRow).Item("VoucherDiscount")
                    arrGrandTotalDiscDetail(5) = arrGrandTotalDiscDetail(5) + dtTable.Rows(iRow).Item("VoucherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(iRow).Item("CompensateOtherDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(iRow).Item("CompensateOtherDiscount")
                    arrGrandTotalDiscDetail(6) = arrGrandTotalDiscDetail(6) + dtTable.Rows(iRow).Item("CompensateOtherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(iRow).Item("PricePromotionDiscount")) Then
                    RowDiscount = RowDiscount + dtTable.Rows(iRow).Item("PricePromotionDiscount")
                    arrGrandTotalDiscDetail(1) = arrGrandTotalDiscDetail(1) + dtTable.Rows(iRow).Item("PricePromotionDiscount")
                End If
                SumTotalDiscountPercentPerDept = SumTotalDiscountPercentPerDept + RowDiscount
                TotalDiscountPricePerDeptAllGroup = TotalDiscountPricePerDeptAllGroup + RowDiscount
            End If

            ' This discount cell shows the line discount plus the summed discount columns. For
            ' rows whose status is not 2 it shows only the line discount.
            x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(RowDiscount + LineDiscount, "##,##0.00") + "</td>")

            ' SalePriceBeforeVAT and ProductVAT are not shown per row. They only build totals, and
            ' the VAT total leaves through VATTotal.
            If Not IsDBNull(dtTable.Rows(iRow).Item("SalePriceBeforeVAT")) Then
                If dtTable.Rows(iRow).Item("TransactionStatusID") = 2 Then
                    SumTotalValuePerDept = SumTotalValuePerDept + dtTable.Rows(iRow).Item("SalePriceBeforeVAT")
                    TotalValueAllGroup = TotalValueAllGroup + dtTable.Rows(iRow).Item("SalePriceBeforeVAT")
                End If

            End If
            If Not IsDBNull(dtTable.Rows(iRow).Item("ProductVAT")) Then
                If dtTable.Rows(iRow).Item("TransactionStatusID") = 2 Then
                    SumTotalVATPerDept = SumTotalVATPerDept + dtTable.Rows(iRow).Item("ProductVAT")
                    TotalVATAllGroup = TotalVATAllGroup + dtTable.Rows(iRow).Item("ProductVAT")
                End If
            End If

            ' For example, a "V" line of 107 with a line discount of 20 and a member discount of
            ' 10 gives a net of 77.00.
            x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(LinePrice - RowDiscount - LineDiscount, "##,##0.00") + "</td>")

            ' Net from status-2 rows goes into the department and grand net totals. Net from
            ' any other status goes into GrandTotalVoid instead.
            If dtTable.Rows(iRow).Item("ProductSettype") >= 0 Then
                If dtTable.Rows(iRow).Item("TransactionStatusID") = 2 Then
                    SumTotalPricePerDeptAfterVAT += LinePrice - RowDiscount - LineDiscount
                    GrandTotalPricePerGroupBeforeVAT += LinePrice - RowDiscount - LineDiscount
                Else
                    GrandTotalVoid += LinePrice - RowDiscount - LineDiscount
                End If
            End If

            ' VATType 0 gives "N", 1 gives "V", and any other value gives "E".
            If dtTable.Rows(iRow).Item("VATType") = 0 Then
                VATTypeMark = "N"
            ElseIf dtTable.Rows(iRow).Item("VATType") = 1 Then
                VATTypeMark = "V"
            Else
                VATTypeMark = "E"
            End If
            x = x.Append("<td align=""center"" class=""" + c_td + """>" + VATTypeMark + "</td>")
            x = x.Append("</tr>")
            n = n + 1
            ' The previous IDs are stored with the same null-to-0 rule used at the break test, so
            ' the next row compares like with like.
            If Not IsDBNull(dtTable.Rows(iRow).Item("ProductGroupID")) Then
                PreviousProdGroup = dtTable.Rows(iRow).Item("ProductGroupID")
            Else
                PreviousProdGroup = 0
            End If
            If Not IsDBNull(dtTable.Rows(iRow).Item("ProductDeptID")) Then
                PreviousDeptID = dtTable.Rows(iRow).Item("ProductDeptID")
            Else
                PreviousDeptID = 0
            End If
        Next

        ' n is set to 1 and only ever grows, so the closing rows are always written. After the
        ' loop, iRow equals the row count, so iRow - 1 is the last row. With an empty table the
        ' label is blank and the sums print as zero.
        If n > 0 Then
            x = x.Append("<tr bgColor=""" + SaleSummaryRowColor + """>")
            If iRow > 0 Then
                x = x.Append("<td colspan=""4"" align=""right"" class=""" + c_td + """>Total for " + dtTable.Rows(iRow - 1).Item("ProductDeptName") + "</td>")
            Else
                x = x.Append("<td colspan=""4"" align=""right"" class=""" + c_td + """></td>")
            End If
            x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalQtyPerDept, "##,##0.0") + "</td>")
            x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalPricePerDeptBeforeVAT, "##,##0.00") + "</td>")
            x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalDiscountPricePerDept + SumTotalDiscountPercentPerDept, "##,##0.00") + "</td>")
            x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalPricePerDeptAfterVAT, "##,##0.00") + "</td>")
            x = x.Append("<td></td></tr>")
            ' The last department was never folded into the group sums inside the loop, so its
            ' sums are added here. For example, 50 from earlier departments plus 30 from the open
            ' one prints 80.
            If dtTable.Rows.Count > 0 Then
                x = x.Append("<tr bgColor=""" + GrayBGColor + """>")
                x = x.Append("<td colspan=""4"" align=""right"" class=""" + c_td + """>Summary for " + dtTable.Rows(iRow - 1).Item("ProductGroupName") + " group</td>")
                x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalQtyPerDept + SumTotalQtyPerGroup, "##,##0.0") + "</td>")
                x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalPricePerGroupBeforeVAT + SumTotalPricePerDeptBeforeVAT, "##,##0.00") + "</td>")
                x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalDiscountValuePerGroup + SumTotalDiscountPricePerDept + SumTotalDiscountPercentPerGroup + SumTotalDiscountPercentPerDept, "##,##0.00") + "</td>")
                x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(SumTotalPricePerGroupAfterVAT + SumTotalPricePerDeptAfterVAT, "##,##0.00") + "</td>")
                x = x.Append("<td></td></tr>")
            End If

            ' The grand row uses the whole-table sums. Its net column is the net of status-2 rows
            ' only, so void rows are left out.
            If dtTable.Rows.Count > 0 Then
                x = x.Append("<tr bgColor=""" + GrayBGColor + """>")
                x = x.Append("<td colspan=""4"" align=""right"" class=""" + c_td + """>Grand Total</td>")
                x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(TotalQtyAllGroup, "##,##0.0") + "</td>")
                x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(TotalPriceBeforeVATAllGroup, "##,##0.00") + "</td>")
                x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(TotalLineDiscountAllGroup + TotalDiscountPricePerDeptAllGroup, "##,##0.00") + "</td>")
                x = x.Append("<td align=""right"" class=""" + c_td + """>" + Format(GrandTotalPricePerGroupBeforeVAT, "##,##0.00") + "</td>")
                x = x.Append("<td></td></tr>")
            End If
        End If

        ' VATTotal gets the VAT of the rows alone, before any service charge VAT is added.
        VATTotal = TotalVATAllGroup
        x = x.Append("</table>")

        '***** Show Total *********'
        ShowSummary = False
        If ShowSummary Then
            ' StartDate and EndDate are pasted into the SQL as they are, so they must already be
            ' valid SQL date expressions. For transactions with TransactionVAT 0, the service
            ' charge VAT is folded into ServiceCharge and reported as 0 VAT.
            Dim dtServiceCharge As DataTable = objDB.List("select SUM(IF(a.TransactionVAT = 0,a.ServiceCharge+a.ServiceChargeVAT,a.ServiceCharge)) AS ServiceCharge, SUM(IF(a.TransactionVAT=0,0,a.ServiceChargeVAT)) AS ServiceChargeVAT from  ordertransaction a WHERE TransactionStatusID=2 AND ReceiptID > 0 AND SaleDate >= " + StartDate + " AND SaleDate < " + EndDate + ShopCriteria, objCnn)
            If Not IsDBNull(dtServiceCharge.Rows(0).Item("ServiceCharge")) Then
                ' The service charge, including its VAT, is added to the net total. The VAT part
                ' goes to the VAT total, and the charge alone goes to the before-VAT value.
                TotalServiceCHarge = dtServiceCharge.Rows(0).Item("ServiceCharge") + dtServiceCharge.Rows(0).Item("ServiceChargeVAT")
                ServiceCHargeVAT = dtServiceCharge.Rows(0).Item("ServiceChargeVAT")
                TotalVATAllGroup = TotalVATAllGroup + dtServiceCharge.Rows(0).Item("ServiceChargeVAT")
                GrandTotalPricePerGroupBeforeVAT = GrandTotalPricePerGroupBeforeVAT + (dtServiceCharge.Rows(0).Item("ServiceCharge") + dtServiceCharge.Rows(0).Item("ServiceChargeVAT"))
                TotalValueAllGroup = TotalValueAllGroup + dtServiceCharge.Rows(0).Item("ServiceCharge")
            Else
                TotalServiceCHarge = 0
            End If
            x = x.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
            x = x.Append("<tr><td colspan=""9"" align=""left"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>Total Summary</td></tr>")
            x = x.Append("<tr bgColor=""white"">")
            x = x.Append("<td align=""center"" class=""smallText"">Total Qty</td>")
            x = x.Append("<td align=""center"" class=""smallText"">Total Price</td>")
            x = x.Append("<td align=""center"" class=""smallText"">Total Discount</td>")
            x = x.Append("<td align=""center"" class=""smallText"">Service Charge</td>")
            x = x.Append("<td align=""center"" class=""smallText"">Total Sale</td>")
            x = x.Append("</tr>")
            x = x.Append("<tr bgColor=""white"">")
            x = x.Append("<td align=""right"" class=""smallText"">" + Format(TotalQtyAllGroup, "##,##0.0") + "</td>")
            x = x.Append("<td align=""right"" class=""smallText"">" + Format(TotalPriceBeforeVATAllGroup, "##,##0.00") + "</td>")
            x = x.Append("<td align=""right"" class=""smallText"">" + Format(TotalLineDiscountAllGroup + TotalDiscountPricePerDeptAllGroup, "##,##0.00") + "</td>")
            ' In "E" mode the service charge is shown without its VAT, matching the way line
            ' prices leave out the excluded VAT.
            If DisplayReceiptVATableType = "V" Then
                x = x.Append("<td align=""right"" class=""smallText"">" + Format(TotalServiceCHarge, "##,##0.00") + "</td>")
            Else
                x = x.Append("<td align=""right"" class=""smallText"">" + Format(TotalServiceCHarge - ServiceCHargeVAT, "##,##0.00") + "</td>")
            End If
            x = x.Append("<td align=""right"" class=""smallText"">" + Format(GrandTotalPricePerGroupBeforeVAT, "##,##0.00") + "</td>")
            x = x.Append("</tr>")
            x = x.Append("</table>")

            ' Slot 0 gets the whole discount. The line discounts are added to slot 1 along with
            ' the price promotion discounts.
            arrGrandTotalDiscDetail(0) = TotalLineDiscountAllGroup + TotalDiscountPricePerDeptAllGroup
            arrGrandTotalDiscDetail(1) = arrGrandTotalDiscDetail(1) + TotalLineDiscountAllGroup

            'start summary groups'
            Dim SummaryHTML As String
            ' The summary HTML is built by SaleReportSummary from the totals, the void amount, the
            ' payment tables and the discount detail array, and is appended after this report's
            ' tables.
            SummaryHTML = SaleReportSummary(FinalSaleAmount, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, TotalVATAllGroup, GrandTotalPricePerGroupBeforeVAT, GrandTotalVoid, PaymentResult, PayByCreditMoney, arrGrandTotalDiscDetail, True, False, objCnn)
            x = x.Append(SummaryHTML)
        End If
        ' grandTotal is the net of status-2 rows, plus the service charge only when the summary
        ' step has run.
        grandTotal = GrandTotalPricePerGroupBeforeVAT
        ResultString = x.ToString
    End Function
#End Region

End Class
