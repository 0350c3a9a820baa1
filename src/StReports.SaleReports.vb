Imports POSMySQL.POSControl

Partial Public Class StReports
    ''' <summary>
    ''' Builds a sale report as HTML in one of several layouts: by product, per-receipt detail,
    ''' per-bill listing, by weekday or hour, or by date or month with session and zone keys. It
    ''' assembles shared WHERE fragments, fills per-connection temporary tables with per-bill
    ''' aggregates, and then passes the query results to SaleReportByProduct, SaleReportDetails or
    ''' SaleReportByDate. StartDate and EndDate are spliced into SQL as expressions, so they must be
    ''' quoted literals. PayTypeList is always refreshed through GetSalePayType; outputString and
    ''' grandTotal are set only on the product path.
    ''' </summary>
    Function SaleReports(ByVal ProductGroupIDList As String, ByVal ZoneID As String, ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
    ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, ByVal DisplayGraph As Boolean, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim Criteria As String = ""
        Dim Branch, NotInRevenueColumns, DummyTable As String
        Dim objAll As DataTable
        Dim objPre As BackOfficeClass.Configuration.CPreferences
        Dim i As Integer
        Dim PreFixTable As String
        Dim tmpDataTable, DummyTable1 As DataTable
        Dim ProductGroupCriteria As String
        Dim objTmpPre As DataTable
        Dim ShopIDList As String = ""
        ' This is the function's default result; the later paths either assign it or return
        ' directly.
        SaleReports = ""

        objPre = New BackOfficeClass.Configuration.CPreferences
        ' Preference row 0 drives both the branch-table suffix and the not-in-revenue switch
        ' below, so at least one row must exist.
        objTmpPre = objPre.PropertyInfo(1, objCnn)

        Dim SQL, SQL0, SQL1, ZeroPad, CriteriaZone, PayCriteria, DeptPayCriteria As String
        Dim Exp As Exception
        Dim objCat As BackOfficeClass.Configuration.CCategory
        Dim ZoneList As DataTable
        Dim ReportByOfferCoupon As Boolean
        Dim SelectCriteria, VATValue, VoucherKey, ProductNotIn As String
        Dim ProductLevelList As DataTable

        ' With ImportDataToCopyTable = 1 the report reads per-shop copy tables whose names end in
        ' the shop id left-padded to four digits. For example, ShopID 12 gives Branch "0012" and
        ' the table OrderTransaction0012. Ids of four or more digits get no padding. Otherwise
        ' Branch is empty and the base tables are used.
        If objTmpPre.Rows(0)("ImportDataToCopyTable") = 1 Then
            For i = 1 To 4 - Len(ShopID.ToString)
                ZeroPad &= "0"
            Next
            Branch = ZeroPad & ShopID.ToString
        Else
            Branch = ""
        End If

        'Check Enable Not In Revenue on General Preferences
        Dim enableNotIn As Boolean = False
        Try
            ' A missing or non-convertible preference value makes CBool throw, and the switch is
            ' then treated as disabled.
            enableNotIn = CBool(objTmpPre.Rows(0)("EnableNotInRevenue"))
        Catch Exp
            enableNotIn = False
        End Try

        'Get branchList
        If ShopID = 0 Then
            ' For ShopID 0 the list covers every product level returned by GetProductLevel(-999).
            ' It is built as ",1,2" and then prefixed with "0" to give "0,1,2". With no levels the
            ' list stays empty, which makes GetSalePayType return no rows.
            objCat = New BackOfficeClass.Configuration.CCategory
            tmpDataTable = objCat.GetProductLevel(-999, objCnn)
            For i = 0 To tmpDataTable.Rows.Count - 1
                ShopIDList &= "," & tmpDataTable.Rows(i)("ProductLevelID").ToString
            Next
            If ShopIDList <> "" Then
                ShopIDList = "0" & ShopIDList
            End If
        Else
            ShopIDList = ShopID.ToString
        End If

        'Filter by Transaction ID and Computer ID
        If TransactionID > 0 And ComputerID > 0 Then
            ' Asking for one transaction (both ids positive) replaces the DocType filter, so a
            ' single bill of any document type can be shown. Otherwise only DocType 8 bills are
            ' included.
            Criteria &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & _
            ComputerID.ToString & ")"
        Else
            'Get only sale bill (not others bill)
            Criteria &= " AND a.DocType=8"
        End If

        'SELECT ZONE CRITERIA
        CriteriaZone = ""
        ProductGroupCriteria = ""
        ' A blank ZoneID or "0" means all zones. Otherwise the zones are turned into their table
        ' ids: tables 4 and 9 give "0,4,9", where the leading 0 keeps the list from starting with
        ' a comma. Zones that have no tables add no filter at all.
        If Trim(ZoneID) <> "" And Trim(ZoneID) <> "0" Then
            ZoneList = objDB.List("select * from TableNo where ZoneID IN (" & ZoneID & ")", objCnn)
            If ZoneList.Rows.Count > 0 Then
                For i = 0 To ZoneList.Rows.Count - 1
                    CriteriaZone &= "," & ZoneList.Rows(i)("TableID").ToString
                Next
                CriteriaZone = "0" & CriteriaZone
                Criteria &= " AND a.TableID IN (" & CriteriaZone & ")"
            End If
        End If
        ' The product-group filter uses alias pg, which only the by-product query joins, so it is
        ' kept separate from Criteria and appended there alone.
        If Trim(ProductGroupIDList) <> "" And Trim(ProductGroupIDList) <> "0" Then
            ProductGroupCriteria &= " AND pg.ProductGroupID IN (" & ProductGroupIDList & ")"
        End If
        ' The shop filter is added only for a specific shop; with ShopID 0 the bill queries are
        ' not restricted by shop.
        If ShopID > 0 Then
            Criteria &= " AND a.ShopID IN (" & ShopIDList & ")"
            PayCriteria &= " AND ShopID IN (" & ShopIDList & ")"
            DeptPayCriteria &= " AND a.ShopID IN (" & ShopIDList & ")"
        End If
        ' The date range is added in three forms: bills filter on a.SaleDate, credit-money
        ' payments on an unqualified PayDate.
        If StartDate <> "" And EndDate <> "" Then
            Criteria &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            PayCriteria &= " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            DeptPayCriteria &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' With neither shop nor dates given, the credit-money query is forced to return no rows.
        If Trim(PayCriteria) = "" Then
            PayCriteria = " AND 0=1"
            DeptPayCriteria = " AND 0=1"
        End If

        ' This is the sort order for the receipt-detail query, keeping each receipt's lines and
        ' payments together.
        PreFixTable = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        ' Totals credit money per pay type (CreditMoneyStatusID 2), with a left join so payments
        ' whose type is missing still appear with a NULL name. Its TotalPay, TotalVAT, PayTypeID
        ' and PayTypeName columns are the ones SaleReportSummary reads from PayByCreditMoney.
        ' tmpDataTable carries this result to every renderer below.
        SQL = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName" & _
        " from paybycreditmoney" & Branch & " a" & _
        " left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & PayCriteria & " group by a.PayTypeID,b.PayType" & _
        " order by a.PayTypeID,b.PayType"
        tmpDataTable = objDB.List(SQL, objCnn)

        ' SQL1 starts as a query that returns no rows, and keeps that value on the branches that
        ' do not replace it.
        SQL1 = "select * from BankName where 0=1"
        ' PayTypeList takes the shop list rather than the Criteria string, so for ShopID 0 it
        ' covers every listed level, and it needs both dates to return anything.
        PayTypeList = GetSalePayType(ShopIDList, StartDate, EndDate, objCnn)

        DummyTable = ""
        NotInRevenueColumns = ""

        ' The product report and the expanded ViewOption 0 receipt listing both need each bill's
        ' sale subtotal per VAT type, stored in DummySaleReport as TotalProductSale. Later queries
        ' divide by it to spread bill-level VAT and bill discounts across lines. The insert is
        ' positional, so the TotalExcludePrice alias lands in TotalProductSale.
        If ReportByProduct = True Or (ReportByProduct = False And ViewOption = 0 And ExpandReceipt = True) Then
            SQL = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice" & _
            " FROM OrderTransaction" & Branch & " a, OrderDetail" & Branch & " b, OrderDiscountDetail" & Branch & _
            " c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
            " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) " & _
            Criteria & _
            " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"

            ' Temporary tables are private to the connection. Dropping first lets the same
            ' connection run the report again without a create error.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
            objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
            objDB.sqlExecute("insert into DummySaleReport " & SQL, objCnn)

            If ReportByProduct = True Then

                ' Per-product totals. For VATType 1 lines on a bill with VAT, SalePriceBeforeVAT
                ' removes the line's share of the included VAT (TransactionVAT −
                ' TransactionExcludeVAT − ServiceChargeVAT, each rounded to 2 places) and of
                ' OtherAmountDiscount. Example: SalePrice 60 of a 100 subtotal, included VAT 7, no
                ' service VAT, bill discount 10 gives 60 − 4.2 − 6 = 49.8, with ProductVAT 4.2.
                ' VATType 2 lines on a bill with no TransactionVAT instead add their share of the
                ' excluded VAT.
                SQL = "SELECT a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType," & _
                " p.ProductCode,p.ProductName, p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName" & _
                ",SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(c.TotalRetailPrice) AS TotalRetailPrice" & _
                ",SUM(f.TotalProductSale) AS TotalProductSale, SUM(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)) AS TransactionIncludeVAT, " & _
                " SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)," & _
                "(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0," & _
                "c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT," & _
                " SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)" & _
                "*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT," & _
                " SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount," & _
                " SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount," & _
                " SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount," & _
                " SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, SUM(IF(b.VATType=2,Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT" & _
                " FROM ordertransaction" & Branch & " a inner join orderdetail" & Branch & " b " & _
                "ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                "inner join orderdiscountdetail" & Branch & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID" & _
                " AND b.OrderDetailID=c.OrderDetailID inner join DummySaleReport f ON  a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType" & _
                " left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg" & _
                " ON pd.ProductGroupID=pg.ProductGroupID WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID=2 " & Criteria & ProductGroupCriteria & _
                "  GROUP BY a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType," & _
                " p.ProductCode,p.ProductName, p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName" & _
                " ORDER BY pd.ProductGroupID,p.ProductDeptID,p.ProductName"
                ' Payment totals per pay type for the same bills. TotalPayDiscount rounds Amount ×
                ' PrepaidDiscountPercent / 100 per payment row, so 200 at 10% gives 20.00. The
                ' columns match what SaleReportSummary reads from PaymentResult, and IsSale DESC
                ' puts sale rows first within a type.
                SQL0 = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction" & Branch & " a, paydetail" & Branch & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale, IsVAT, IsOtherReceipt order by b.PayTypeID,c.PayType,IsSale DESC"

                objAll = objDB.List(SQL, objCnn)
                outputString = ""
                ' outputString and grandTotal are reset before SaleReportByProduct fills them
                ' through its ByRef arguments.
                grandTotal = 0

                Call SaleReportByProduct(outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, objAll, objDB.List(SQL0, objCnn), tmpDataTable, objCnn)

                ' Returning here skips the temporary-table drops at the end, so DummySaleReport
                ' stays on the connection until the next run drops it or the connection closes.
                Return outputString

            Else
                ' Returns one row per order line, joined to every payment of its bill because
                ' PayDetail is matched on the bill only; a bill paid in two payments returns each
                ' line twice. The dt.LangID test in WHERE drops rows whose document type has no
                ' entry in LangID, even though the join is an outer join.
                SQL = "SELECT c.OtherPercentDiscount AS OPercentDiscount, d.Amount AS AmountPaid, Round(d.PaymentVAT,2) AS AmountPaidVAT,a.TransactionID AS TID, a.ComputerID AS CID, " & _
                "b.OrderDetailID AS OID, a.*,b.OrderDetailID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.Amount,b.VATType,b.StaffID AS ServiceStaffID,b.SubRoomID," & _
                "b.StartTime,b.DurationTime," & _
                "b.Price,b.RetailPrice,c.*,d.*,e.PayType,e.PayTypeCode,e.IsSale,e.IsVAT,e.IsOtherReceipt, CONCAT(s.StaffFirstName, ' ', s.StaffLastName) AS ReceivedBy, " & _
                "CONCAT(sv.StaffFirstName, ' ', sv.StaffLastName) AS VoidedBy, CONCAT(sd.StaffFirstName, ' ', sd.StaffLastName) AS StaffDiscountName, CONCAT(m.MemberFirstName, ' ', m.MemberLastName) AS MemberName,f.TotalProductSale," & _
                " Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2) AS TransactionIncludeVAT," & _
                " IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)," & _
                "(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0," & _
                "c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale))) AS SalePriceBeforeVAT," & _
                " IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)" & _
                "*c.SalePrice/f.TotalProductSale),0)) AS ProductVAT," & _
                " p.ProductCode,p.ProductName,bn.BankName AS CCBankName,cct.CreditCardType AS CCTypeName," & _
                " c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale AS CompensateOtherDiscount" & _
                ",DocumentTypeHeader,CouponDiscountID,CouponDiscountTypeID,MemberDiscountID,StaffDiscountID,MemberPriceGroupID,StaffPriceGroupID" & _
                ",ps.PromotionPriceName AS StaffPromotion,pm.PromotionPriceName AS MemberPromotion,t.TableName,t.TableNumber,t.TableID,obk.*" & _
                " FROM ordertransaction" & Branch & " a inner join orderdetail" & Branch & " b " & _
                "ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & _
                "left outer join orderdiscountdetail" & Branch & " c ON  b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID" & _
                " AND b.OrderDetailID=c.OrderDetailID left outer join Staffs s ON a.PaidStaffID=s.StaffID " & _
                "left outer join Members m ON a.MemberDiscountID=m.MemberID left outer join PayDetail" & Branch & " d ON a.TransactionID=d.TransactionID AND a.ComputerID=d.ComputerID left outer join PayType e ON d.PayTypeID=e.TypeID" & _
                " left outer join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType left outer join Products p ON b.ProductID=p.ProductID" & _
                " left outer join BankName bn ON d.BankName=bn.BankNameID left outer join CreditCardType cct ON d.CreditCardType=cct.CCTypeID left outer join Staffs sv ON a.VoidStaffID=sv.StaffID" & _
                " left outer join Staffs sd ON a.StaffDiscountID=sd.StaffID" & _
                " left outer join PromotionPriceGroup ps ON a.StaffPriceGroupID=ps.PriceGroupID" & _
                " left outer join PromotionPriceGroup pm ON a.MemberPriceGroupID=pm.PriceGroupID" & _
                " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID)" & _
                " left outer join TableNo t ON a.TableID=t.TableID" & _
                " left outer join OrderBookRecord obk ON b.OrderDetailID=obk.OrderDetailID AND b.ComputerID=obk.ComputerID AND b.TransactionID=obk.TransactionID" & _
                " WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND dt.LangID=" & LangID.ToString & Criteria & " ORDER BY " & PreFixTable

                objAll = objDB.List(SQL, objCnn)
                ' DummyPayment is created empty here with the payment columns; this method does
                ' not fill it.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayment", objCnn)
                objDB.sqlExecute("create temporary table DummyPayment (PayTypeID int, PayTypeName varchar(100), PayAmount decimal(18,4), PaymentVAT decimal(18,4), IsSale tinyint, IsVAT tinyint, PrepaidDiscountPercent decimal(5,2), IsOtherReceipt tinyint NOT NULL default '0' )", objCnn)

                Return SaleReportDetails(LangID, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, objAll, tmpDataTable, DisplaySummary, objCnn)
            End If
        End If

        'Report By Offer Coupon
        If ReportByProduct = False And ReportByTime = False And ViewOption = 0 And ExpandReceipt = False Then
            ' Reaching this point means neither product nor expanded-receipt output was chosen.
            ' The per-bill (offer coupon) listing is used for ViewOption 0 when not reporting by
            ' time.
            ReportByOfferCoupon = True
        Else
            ReportByOfferCoupon = False
        End If

        SelectCriteria = ""
        ' The per-bill listing keeps every TransactionStatusID; the time and date reports count
        ' only status 2.
        If ReportByOfferCoupon = False Then
            SelectCriteria = "  AND a.TransactionStatusID=2"
        End If
        ' DummySaleSummary holds one row per bill. The primary key on (TransactionID, ComputerID)
        ' holds because the insert groups by exactly those columns. RetailPrice counts only lines
        ' with ProductSetType >= 0, and the later summary queries join this table instead of
        ' repeating Criteria.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleSummary", objCnn)
        objDB.sqlExecute("create temporary table DummySaleSummary (TransactionID int, ComputerID int,Amount decimal(18,4),Price decimal(18,4),RetailPrice decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummySaleSummary ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)
        SQL = "select a.TransactionID,a.ComputerID,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS Price," & _
        "SUM(IF(b.ProductSetType >= 0, c.TotalRetailPrice, 0)) AS RetailPrice, SUM(c.SalePrice) " & _
        "AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount," & _
        "SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount," & _
        "SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
        " from OrderTransaction" & Branch & " a, OrderDetail" & Branch & " b, OrderDiscountDetail" & Branch & " c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID" & _
        " AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.ReceiptID > 0" & _
        " AND b.ProductSetType NOT IN (-1,-3) " & Criteria & SelectCriteria & " GROUP BY a.TransactionID,a.ComputerID"

        objDB.sqlExecute("insert into DummySaleSummary " & SQL, objCnn)

        ' When not-in-revenue is enabled, three per-bill side tables are built: the sale totals of
        ' product types flagged NotInRevenue 1, those flagged 2, and the commission value of
        ' packages used (PackageStatus 1). They are left-joined by bill, so bills without such
        ' items get NULL.
        If enableNotIn Then
            ProductNotIn = "a.TransactionID,a.ComputerID"
            VoucherKey = "a.TransactionID,a.ComputerID"
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue", objCnn)
            objDB.sqlExecute("create temporary table DummyProductRevenue (TransactionID int, ComputerID int, TotalNotInRevenue1 decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProductRevenue ADD INDEX DummyRevenueIndex (TransactionID,ComputerID)", objCnn)
            SQL = "select " & ProductNotIn & ",SUM(c.SalePrice) AS TotalNotInRevenue1" & _
            " FROM OrderTransaction" & Branch & " a, OrderDetail" & Branch & " b, OrderDiscountDetail" & Branch & " c, ProductType pt" & _
            " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
            " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.ProductSetType=pt.ProductTypeID" & _
            " AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=1 " & Criteria & _
            " group by " & VoucherKey
            objDB.sqlExecute("insert into DummyProductRevenue " & SQL, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1", objCnn)
            objDB.sqlExecute("create temporary table DummyProductRevenue1 (TransactionID int, ComputerID int, TotalNotInRevenue2 decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProductRevenue1 ADD INDEX DummyRevenueIndex1 (TransactionID,ComputerID)", objCnn)
            SQL = "select " & ProductNotIn & ",SUM(c.SalePrice) AS TotalNotInRevenue2" & _
            " FROM OrderTransaction" & Branch & " a, OrderDetail" & Branch & " b, OrderDiscountDetail" & Branch & " c, ProductType pt" & _
            " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
            " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.ProductSetType=pt.ProductTypeID" & _
            " AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=2 " & Criteria & _
            " group by " & VoucherKey
            objDB.sqlExecute("insert into DummyProductRevenue1 " & SQL, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage", objCnn)
            objDB.sqlExecute("create temporary table DummyUsedPackage (TransactionID int, ComputerID int, TotalUsedPackage decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyUsedPackage ADD INDEX DummyUsedPackageIndex (TransactionID,ComputerID)", objCnn)

            ' ShopIDList is placed inside IN (), so this lookup needs a non-empty list.
            ProductLevelList = objDB.List("select * from ProductLevel where ProductLevelID IN (" & ShopIDList & ")", objCnn)

            ' Sets the VAT mode for package value. It is "E" unless any selected shop shows
            ' VATable receipts (DisplayReceiptVATableType 1). In that case it is "V" and
            ' CommissionPriceVAT is added, so 100 plus 7 counts as 107 instead of 100.
            VATValue = "E"

            For i = 0 To ProductLevelList.Rows.Count - 1
                If ProductLevelList.Rows(i)("DisplayReceiptVATableType") = 1 Then
                    VATValue = "V"
                End If
            Next

            If VATValue = "E" Then
                SQL = "select " & ProductNotIn & ",SUM(c.CommissionPrice) AS TotalUsedPackage" & _
                " FROM OrderTransaction" & Branch & " a, OrderDetail" & Branch & " b, PackageHistory c" & _
                " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " & Criteria & _
                " group by " & VoucherKey
            Else
                SQL = "select " & ProductNotIn & ",SUM(c.CommissionPrice+c.CommissionPriceVAT) AS TotalUsedPackage" & _
                " FROM OrderTransaction" & Branch & " a, OrderDetail" & Branch & " b, PackageHistory c" & _
                " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " & Criteria & _
                " group by " & VoucherKey
            End If

            objDB.sqlExecute("insert into DummyUsedPackage " & SQL, objCnn)

            ' The per-bill query is already one row per bill, so it takes the side-table values
            ' directly; the grouped reports sum them.
            If ReportByOfferCoupon = True Then
                NotInRevenueColumns &= ",r.TotalNotInRevenue1,r1.TotalNotInRevenue2,TotalUsedPackage"
            Else
                NotInRevenueColumns &= ",SUM(r.TotalNotInRevenue1) AS TotalNotInRevenue1,SUM(r1.TotalNotInRevenue2) AS TotalNotInRevenue2,SUM(up.TotalUsedPackage) AS TotalUsedPackage"
            End If

            ' With the switch off, DummyTable and NotInRevenueColumns stay empty and the report
            ' queries simply leave out these joins and columns.
            DummyTable &= " left outer join DummyProductRevenue r ON a.TransactionID=r.TransactionID AND a.ComputerID=r.ComputerID" & _
            " left outer join DummyProductRevenue1 r1 ON a.TransactionID=r1.TransactionID AND a.ComputerID=r1.ComputerID" & _
            " left outer join DummyUsedPackage up ON a.TransactionID=up.TransactionID AND a.ComputerID=up.ComputerID "

        End If
        If ReportByOfferCoupon = True Then 'Report By Coupon Offer
            ' DummyDocType holds the DocumentTypeID 11 header in LangID, used to label a bill's
            ' full tax invoice record.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
            objDB.sqlExecute("create temporary table DummyDocType (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
            objDB.sqlExecute("insert into DummyDocType select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" & LangID.ToString, objCnn)

            ' Per-bill rows use "T=<TransactionID>:C=<ComputerID>" (e.g. "T=15:C=2") for both
            ' SaleDate and TransactionKey, the same key SQL1 builds, so each bill's payments can
            ' be matched to it. Bills come only from DummySaleSummary, which already applied
            ' Criteria. The dt.LangID test drops bills whose document type has no header in
            ' LangID.
            SQL = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS SaleDate,CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader" & _
            ",ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader" & _
            ",SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge" & _
            ",SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice" & _
            ", SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount" & _
            ",SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount" & _
            ",SUM(c.PricePromotionDiscount) AS PricePromotionDiscount,a.TableID,t.TableNumber,t.TableName,tz.ZoneID,tz.ZoneName" & _
            ",a.SessionID,ss.OpenSessionDateTime,ss.CloseSessionDateTime" & _
            NotInRevenueColumns & " FROM OrderTransaction" & Branch & " a inner join DummySaleSummary c" & _
            " ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID)" & _
            " left outer join OrderTransactionFullTaxInvoice" & Branch & " ft ON a.TransactionID=ft.TransactionID AND a.ComputerID=ft.ComputerID" & _
            " left outer join DummyDocType dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID" & _
            " left outer join TableNo t ON a.TableID=t.TableID" & _
            " left outer join TableZone tz ON t.ZoneID=tz.ZoneID" & _
            " left outer join Session ss ON a.CloseComputerID=ss.computerid and a.sessionid=ss.sessionid  " & DummyTable & _
            " where a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & " group by a.TransactionID,a.ComputerID,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType" & _
            " Order By a.DocType,tz.ZoneID,a.SessionID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

            ' Returns payments per bill and pay type with the same key. There is no status filter
            ' here, matching the per-bill listing.
            SQL1 = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS SaleDate,CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,b.PayTypeID," & _
            "c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT" & _
            " from ordertransaction" & Branch & " a, paydetail" & Branch & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID " & Criteria & _
            " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID" & _
            " order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"


        ElseIf ReportByTime = True Then 'Report By Time
            ' The weekday report labels each group with DAYNAME but groups and sorts by WEEKDAY,
            ' so rows run Monday (0) to Sunday (6) rather than alphabetically.
            If GroupByParam = 1 Then 'Group by Day Name
                SQL = "select DAYNAME(a.SaleDate) AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount" & _
                ",SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge" & _
                ",SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price" & _
                ",SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount" & _
                ",SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount" & _
                ",SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & NotInRevenueColumns & _
                " FROM (OrderTransaction" & Branch & " a, DummySaleSummary c) " & DummyTable & _
                " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID" & _
                " group by WEEKDAY(a.SaleDate) Order By WEEKDAY(a.SaleDate)"


                ' Payment rows per weekday, ordered by the same WEEKDAY value so they line up with
                ' the summary rows.
                SQL1 = "select DAYNAME(a.SaleDate) AS SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & Branch & " a, paydetail" & Branch & " b, paytype c" & _
                " where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,WEEKDAY(a.SaleDate) order by WEEKDAY(a.SaleDate),b.PayTypeID"
            Else 'Group by Hours
                ' The hour report groups by the hour of OpenTime (0 to 23), not by SaleDate, and
                ' the payments below use the same hour.
                SQL = "select HOUR(a.OpenTime) AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount" & _
                    ",SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge" & _
                    ",SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price" & _
                    ",SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount" & _
                    ",SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount" & _
                    ",SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & NotInRevenueColumns & _
                    " FROM (OrderTransaction" & Branch & " a, DummySaleSummary c) " & DummyTable & _
                    " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID" & _
                    " group by HOUR(a.OpenTime) Order By HOUR(a.OpenTime)"

                SQL1 = "select HOUR(a.OpenTime) AS SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & Branch & " a, paydetail" & Branch & " b, paytype c" & _
                " where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,HOUR(a.OpenTime) order by HOUR(a.OpenTime),b.PayTypeID"
            End If

        Else  'Report By Date
            ' Numbers the sessions within each day. Sessions are ordered by date and opening time,
            ' and the counter restarts at 1 whenever the date changes, so three sessions on one
            ' day get 1, 2, 3 and the next day starts at 1 again. The date string is unpadded but
            ' only compared for equality.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummySession", objCnn)
            objDB.sqlExecute("create temporary table DummySession (SessionID int, ComputerID int, SessionNumber smallint, PRIMARY KEY (SessionID,ComputerID))", objCnn)
            Dim ds As DataTable = objDB.List("select DAYOFMONTH(SessionDate) AS SDay, MONTH(SessionDate) AS MDay, YEAR(SessionDate) AS YDay, SessionID, ComputerID from Session where  SessionDate >= " & StartDate & " AND SessionDate < " & EndDate & " order by SessionDate,OpenSessionDateTime", objCnn)
            Dim d1, d2 As String
            Dim Num, x As Integer

            d1 = ""
            d2 = ""
            Num = 1
            For x = 0 To ds.Rows.Count - 1
                d2 = ds.Rows(x)("YDay").ToString + "-" + ds.Rows(x)("MDay").ToString + "-" + ds.Rows(x)("SDay").ToString
                If d2 <> d1 Then
                    Num = 1
                Else
                    Num += 1
                End If
                ' Inserts one row per session. The primary key on (SessionID, ComputerID) means a
                ' session returned twice would make the insert fail.
                objDB.sqlExecute("insert into DummySession (SessionID,ComputerID,SessionNumber) values (" + ds.Rows(x)("SessionID").ToString + "," + ds.Rows(x)("ComputerID").ToString + "," + Num.ToString + ")", objCnn)
                d1 = ds.Rows(x)("YDay").ToString + "-" + ds.Rows(x)("MDay").ToString + "-" + ds.Rows(x)("SDay").ToString
            Next
            ' ViewOption 4 groups by month. The key combines session number, month, year and zone,
            ' so summary rows and SQL1 payment rows for the same group share one string. Bills
            ' whose session is not in DummySession get a NULL session number, and CONCAT then
            ' yields a NULL key.
            If ViewOption = 4 Then 'Group by Month
                SQL = "select CONCAT('S=',ds.SessionNumber,':M=',MONTH(a.SaleDate),':Y=',YEAR(a.SaleDate),':Z=',tz.ZoneID) AS TransactionKey,DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,ds.SessionNumber AS SessionID,tz.ZoneID,tz.ZoneName,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount" & _
                ",SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge" & _
                ",SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price" & _
                ",SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount" & _
                ",SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount" & _
                ",SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & NotInRevenueColumns & _
                " FROM OrderTransaction" & Branch & " a inner join DummySaleSummary c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID " & DummyTable & _
                " left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID" & _
                " left outer join TableNo tb ON a.TableID=tb.TableID" & _
                " left outer join TableZone tz ON tb.ZoneID=tz.ZoneID" & _
                " left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID" & _
                " where 0=0" & _
                " group by tz.ZoneID,ds.SessionNumber,MONTH(a.SaleDate),YEAR(a.SaleDate),tz.ZoneName" & _
                " Order By tz.ZoneID,ds.SessionNumber,MONTH(a.SaleDate),YEAR(a.SaleDate)"

                SQL1 = "select CAST(CONCAT('S=',ds.SessionNumber,':M=',MONTH(a.SaleDate),':Y=',YEAR(a.SaleDate),':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey,DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,ds.SessionNumber AS SessionID,tz.ZoneID,tz.ZoneName,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & Branch & " a inner join paydetail" & Branch & " b ON a.transactionid=b.transactionid and a.computerid=b.computerid inner join paytype c ON b.PayTypeID=c.TypeID" & _
                " left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID" & _
                " where a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,tz.ZoneID,ds.SessionNumber,MONTH(a.SaleDate),YEAR(a.SaleDate),tz.ZoneName order by tz.ZoneID,ds.SessionNumber,MONTH(a.SaleDate),YEAR(a.SaleDate),b.PayTypeID"
            Else 'Group by Date
                ' Date grouping keys on session number, SaleDate and zone, as in
                ' "S=2:D=<SaleDate>:Z=5". The WHERE is only 0=0 because DummySaleSummary already
                ' holds the filtered bills.
                SQL = "select CAST(CONCAT('S=',ds.SessionNumber,':D=',a.SaleDate,':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey,a.SaleDate,tz.ZoneID,ds.SessionNumber AS SessionID,tz.ZoneName,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill" & _
                ",SUM(a.OtherAmountDiscount) AS OtherAmountDiscount" & _
                ",SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge" & _
                ",SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price" & _
                ",SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount" & _
                ",SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount" & _
                ",SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & NotInRevenueColumns & _
                " FROM OrderTransaction" & Branch & " a inner join DummySaleSummary c" & _
                " ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID " & DummyTable & _
                " left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID" & _
                " where 0=0" & _
                " Group by ds.SessionNumber,a.SaleDate,tz.ZoneID,tz.ZoneName" & _
                " Order By tz.ZoneID,ds.SessionNumber,a.SaleDate"

                ' SQL1 repeats the joins and the key, adding Criteria and status 2, so each
                ' payment group carries the same key as its summary row.
                SQL1 = "select CAST(CONCAT('S=',ds.SessionNumber,':D=',a.SaleDate,':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey,a.SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & Branch & " a inner join paydetail" & Branch & " b ON a.transactionid=b.transactionid and a.computerid=b.computerid inner join paytype c ON b.PayTypeID=c.TypeID" & _
                " left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID" & _
                " where a.TransactionStatusID=2 " & Criteria & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.SaleDate,tz.ZoneID,ds.SessionNumber order by tz.ZoneID,ds.SessionNumber,a.SaleDate,b.PayTypeID"
            End If
        End If


        ' Overall payment totals per pay type for status-2 bills, in the PaymentResult layout that
        ' SaleReportSummary reads.
        SQL0 = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt" & _
        " from ordertransaction" & Branch & " a, paydetail" & Branch & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & Criteria & _
        " group by b.PayTypeID,c.PayType,IsSale,IsVAT, IsOtherReceipt order by b.PayTypeID,c.PayType,IsSale DESC"

        ' objAll and DummyTable1 must be read before the drops below, since both queries join the
        ' temporary tables.
        objAll = objDB.List(SQL, objCnn)
        DummyTable1 = objDB.List(SQL1, objCnn)

        ' SaleReportByDate receives the grouped rows, the overall payment totals, credit money,
        ' the pay-type list and the per-group payments, with ReportByOfferCoupon passed along.
        SaleReports = SaleReportByDate(GraphData, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, objAll, objDB.List(SQL0, objCnn), tmpDataTable, PayTypeList, DummyTable1, DisplayGraph, ReportByOfferCoupon, objCnn)

        ' DROP IF EXISTS makes each drop harmless when that table was not created on this path.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleSummary", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySession", objCnn)

    End Function

End Class
