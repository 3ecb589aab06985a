Imports System.Data.Odbc
Imports POSMySQL
Partial Public Class StReports
    ''' <summary>
    ''' Builds a sales report by composing SQL from the filters, filling scratch tables through
    ''' objCnn, and passing the listed rows to one renderer. ReportByProduct True goes to
    ''' SaleReportByProduct. Otherwise ViewOption 0 with ExpandReceipt True goes to
    ''' SaleReportDetails, and every other case goes to SaleReportByDate. PayTypeList is always set.
    ''' outputString and grandTotal are reset only on the product path. Each scratch table has a
    ''' fixed name and is dropped and recreated on each call, so calls must not overlap on one
    ''' database.
    ''' </summary>
    Public Function SaleReports(ByRef PayTypeList As System.Data.DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As System.Data.DataSet, _
                                ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                ByVal LangID As Integer, _
                                ByVal ViewOption As Integer, _
                                ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, _
                                ByVal ReportByTime As Boolean, _
                                ByVal GroupByParam As Integer, _
                                ByVal StartDate As String, ByVal EndDate As String, _
                                ByVal ShopID As Integer, _
                                ByVal TransactionID As Integer, ByVal ComputerID As Integer, _
                                ByVal DisplaySummary As Boolean, _
                                ByVal ExpandReceipt As Boolean, _
                                ByVal DisplayGraph As Boolean, _
                                ByVal objCnn As OdbcConnection) As String

        ' Criteria for the queries that alias OrderTransaction as a. The pieces are appended in
        ' order: transaction or doc type, then shop, then date range.
        Dim StrSearchCriteria As String = ""
        ' Unaliased criteria for the credit-money query, which filters on PayDate instead of
        ' SaleDate.
        Dim StrPaySearchCriteria As String = ""
        Dim OutletName As String
        Dim objPref As POSMySQL.POSControl.CPreferences
        Dim dtbPref As DataTable
        Dim ZeroCount As Integer
        Dim QueryDesc As String = ""
        Dim strQueryCommand As String
        Dim StrSaleSearchCriteria As String = ""
        Dim ShopString As String

        strQueryCommand = ""

        ' Only row 0 of the table returned by PropertyInfo(1, objCnn) is read. Two settings come
        ' from it: the table-name suffix and the not-in-revenue switch.
        objPref = New POSMySQL.POSControl.CPreferences()
        dtbPref = objPref.PropertyInfo(1, objCnn)
        ' When this setting is 1, every outlet table name gets the shop id left-padded with zeros
        ' to four digits. ShopID 7 gives "0007", so OrderTransaction becomes OrderTransaction0007.
        ' ShopID 12345 makes the loop run zero times and stays "12345".
        If dtbPref.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            ShopString = ""
            For ZeroCount = 1 To (4 - Len(ShopID.ToString()))
                ShopString += "0"
            Next
            OutletName = ShopString & ShopID.ToString()
        Else
            ' An empty suffix makes the queries read the shared tables, such as OrderTransaction
            ' and PayDetail.
            OutletName = ""
        End If

        Dim EnableNotInRevenue As Boolean = False
        Dim ex As Exception
        Try
            ' Any failure while reading or converting the setting, such as a missing column or a
            ' DBNull value, is caught and leaves the not-in-revenue tables switched off.
            EnableNotInRevenue = dtbPref.Rows(0).Item("EnableNotInRevenue")
        Catch ex
            EnableNotInRevenue = False
        End Try

        ' With no shop given, QueryDesc becomes "0" followed by every product level id in the list
        ' returned for -999. For example, levels 3 and 5 give "0,3,5". An empty list leaves
        ' QueryDesc as "".
        If ShopID = 0 Then
            Dim objCategory As POSMySQL.POSControl.CCategory = New POSMySQL.POSControl.CCategory
            Dim ProductLevelList As DataTable
            Dim LevelCount As Integer

            ProductLevelList = objCategory.GetProductLevel(-999, objCnn)
            For LevelCount = 0 To ProductLevelList.Rows.Count - 1
                QueryDesc = QueryDesc + "," + ProductLevelList.Rows(LevelCount).Item("ProductLevelID").ToString()
            Next
            If QueryDesc <> "" Then
                QueryDesc = "0" + QueryDesc
            End If
        Else
            QueryDesc = ShopID.ToString()
        End If

        ' Both ids must be positive to select a single bill. Otherwise the report covers every
        ' transaction of doc type 8 and is narrowed by shop and dates below.
        If TransactionID > 0 And ComputerID > 0 Then
            StrSearchCriteria += " AND ( a.TransactionID = " + TransactionID.ToString() + " AND a.ComputerID = " + ComputerID.ToString() + ")"
        Else
            StrSearchCriteria += " AND a.DocType=8"
        End If

        ' Only a positive ShopID adds a shop filter. For 0 or a negative value the report spans
        ' all shops, and the QueryDesc built above is not applied here.
        If ShopID > 0 Then
            StrSearchCriteria = StrSearchCriteria + " AND a.ShopID IN (" + QueryDesc + ")"
            StrPaySearchCriteria += " AND ShopID IN (" + QueryDesc + ")"
            StrSaleSearchCriteria += " AND a.ShopID IN (" + QueryDesc + ")"
        End If

        ' The dates are pasted into the SQL as they are, so the caller must pass ready SQL date
        ' literals. The range is half-open, with EndDate excluded, so one whole day needs EndDate
        ' set to the following day.
        If StartDate <> "" And EndDate <> "" Then
            StrSearchCriteria = StrSearchCriteria + " AND (a.SaleDate >= " + StartDate + " AND a.SaleDate < " + EndDate + ")"
            StrPaySearchCriteria += " AND (PayDate >= " + StartDate + " AND PayDate < " + EndDate + ")"
            StrSaleSearchCriteria += " AND (a.SaleDate >= " + StartDate + " AND a.SaleDate < " + EndDate + ")"
        End If

        ' If neither a shop nor a date filter was added, "AND 0=1" makes the credit-money query
        ' return no rows. This avoids summing every credit payment ever made.
        If Trim(StrPaySearchCriteria) = "" Then
            StrPaySearchCriteria = " AND 0=1"
            StrSaleSearchCriteria = " AND 0=1"
        End If

        Dim strSortField As String

        ' Used only by the receipt detail query. Rows are ordered by the numbering taken from
        ' PickTransactionDetail, then by order line and pay type, so the lines and payments of one
        ' receipt sit together.
        strSortField = " aa.DocType,aa.ReceiptYear,aa.ReceiptMonth,aa.ReceiptID,b.OrderDetailID,d.PayTypeID"

        Dim strSQL As String
        ' Credit money with status 2 is summed per pay type. The left join keeps pay types that
        ' have no PayType row, with a NULL name. dTableMovePayment is passed to whichever renderer
        ' runs.
        strSQL = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" + OutletName + " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " + StrPaySearchCriteria + " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
        Dim dTableMovePayment As DataTable = objDB.List(strSQL, objCnn)

        Dim strSQL1 As String

        ' A query that returns no rows. Every path that lists strSQL1 assigns it again first.
        strSQL1 = "select * from BankName where 0=1"

        Dim dTable As DataTable

        ' Filled on every path before branching, so the caller gets the pay type list even when
        ' the report itself comes from the product or detail renderer.
        PayTypeList = GetSalePayType(QueryDesc, StartDate, EndDate, objCnn, OutletName)

        Dim strJoinOutSideOrgID As String = ""
        Dim strSQL4OutSideOrgID As String = ""

        ' The product report and the expanded receipt view both need DummySaleReport. It holds one
        ' row per transaction and VAT type, with TotalProductSale set to the sum of SalePrice.
        ' That sum is the denominator used to spread transaction-level amounts over each line.
        If ReportByProduct = True Or (ReportByProduct = False And ViewOption = 0 And ExpandReceipt = True) Then

            strSQL = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction" + OutletName + " a, OrderDetail" + OutletName + " b, OrderDiscountDetail" + OutletName + " c, PickTransactionDetail aa WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) " + StrSearchCriteria + " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"
            ' Dropping first lets the create succeed even when a previous call left the table
            ' behind.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
            objDB.sqlExecute("create table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
            objDB.sqlExecute("insert into DummySaleReport " + strSQL, objCnn)

            If ReportByProduct = True Then
                ' Transaction-level VAT and OtherAmountDiscount are prorated by
                ' c.SalePrice/f.TotalProductSale. Example: a VATType 1 line has SalePrice 60 out
                ' of 100, VAT 7, no exclude VAT or service-charge VAT, and OtherAmountDiscount 10.
                ' Then ProductVAT is 4.2, CompensateOtherDiscount is 6, and SalePriceBeforeVAT is
                ' 60-4.2-6 = 49.8. Only transactions with status 2 are counted.
                strSQL = "SELECT a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName, p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(c.TotalRetailPrice) AS TotalRetailPrice,SUM(f.TotalProductSale) AS TotalProductSale, SUM(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)) AS TransactionIncludeVAT, " + _
                    " SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT," + _
                    " SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount," + _
                    " SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount," + _
                    " SUM(IF(b.VATType=2,Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT" + _
                    " FROM (ordertransaction" + OutletName + " a, orderdetail" + OutletName + " b , orderdiscountdetail" + OutletName + " c , DummySaleReport f, PickTransactionDetail aa) " + _
                    " left outer join Products p ON b.ProductID=p.ProductID" + _
                    " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" + _
                    " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" + _
                    " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID=2 " + _
                    StrSearchCriteria + _
                    "  GROUP BY a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName, p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName" + _
                    " ORDER BY pd.ProductGroupID,p.ProductDeptID,p.ProductName"

                ' Payments by pay type for the same completed transactions. Rows are ordered so
                ' that, within a pay type, IsSale 1 comes before 0.
                strSQL1 = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction" + OutletName + " a, paydetail" + OutletName + " b, paytype c, PickTransactionDetail aa where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID and a.TransactionStatusID=2 " + StrSearchCriteria + " group by b.PayTypeID,c.PayType,IsSale, IsVAT, IsOtherReceipt order by b.PayTypeID,c.PayType,IsSale DESC"
                dTable = objDB.List(strSQL, objCnn)
                ' Reset before the renderer runs, so the caller's ByRef values never carry over
                ' totals from an earlier report.
                outputString = ""
                grandTotal = 0.0
                SaleReportByProduct(outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dTable, objDB.List(strSQL1, objCnn), dTableMovePayment, objCnn, OutletName)
                ' The product path returns here, so none of the scratch-table drops at the end run
                ' for it.
                Return outputString
            Else
                ' There is one row per order line and payment. Because PayDetail is left-joined
                ' per transaction, a bill paid two ways lists each line twice, and a bill with no
                ' payment still lists its lines. dt.LangID is tested in WHERE, so only receipts
                ' whose DocumentType has a row in LangID appear.
                strSQL = "SELECT aa.ReceiptID As NewReceiptID,aa.ReceiptMonth AS NewReceiptMonth,aa.ReceiptYear AS NewReceiptYear,c.OtherPercentDiscount AS OPercentDiscount, d.Amount AS AmountPaid, Round(d.PaymentVAT,2) AS AmountPaidVAT," + _
                        "a.TransactionID AS TID, a.ComputerID AS CID, b.OrderDetailID AS OID, a.*,b.OrderDetailID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.Amount,b.VATType,b.StaffID AS ServiceStaffID,b.SubRoomID,b.StartTime,b.DurationTime,b.Price,b.RetailPrice," + _
                        "c.*,d.*,e.PayType,e.PayTypeCode,e.IsSale,e.IsVAT,e.IsOtherReceipt, " + _
                        "CONCAT(s.StaffFirstName, ' ', s.StaffLastName) AS ReceivedBy, " + _
                        "CONCAT(sv.StaffFirstName, ' ', sv.StaffLastName) AS VoidedBy, " + _
                        "CONCAT(sd.StaffFirstName, ' ', sd.StaffLastName) AS StaffDiscountName, " + _
                        "CONCAT(m.MemberFirstName, ' ', m.MemberLastName) AS MemberName," + _
                        "f.TotalProductSale, Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2) AS TransactionIncludeVAT, " + _
                        "IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale))) AS SalePriceBeforeVAT, " + _
                        "IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale),0)) AS ProductVAT, p.ProductCode,p.ProductName," + _
                        "bn.BankName AS CCBankName,cct.CreditCardType AS CCTypeName, c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale AS CompensateOtherDiscount,DocumentTypeHeader,CouponDiscountID,CouponDiscountTypeID,MemberDiscountID,StaffDiscountID,MemberPriceGroupID,StaffPriceGroupID,ps.PromotionPriceName AS StaffPromotion,pm.PromotionPriceName AS MemberPromotion,t.TableName,t.TableNumber,t.TableID,obk.* FROM (ordertransaction" + OutletName + " a, PickTransactionDetail aa, orderdetail" + OutletName + " b) left outer join orderdiscountdetail" + OutletName + " c ON  b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID left outer join Staffs s ON a.PaidStaffID=s.StaffID left outer join Members m ON a.MemberDiscountID=m.MemberID left outer join PayDetail" + OutletName + " d ON a.TransactionID=d.TransactionID AND a.ComputerID=d.ComputerID left outer join PayType e ON d.PayTypeID=e.TypeID left outer join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType left outer join Products p ON b.ProductID=p.ProductID left outer join BankName bn ON d.BankName=bn.BankNameID " + _
                        "left outer join CreditCardType cct ON d.CreditCardType=cct.CCTypeID left outer join Staffs sv ON a.VoidStaffID=sv.StaffID left outer join Staffs sd ON a.StaffDiscountID=sd.StaffID left outer join PromotionPriceGroup ps ON a.StaffPriceGroupID=ps.PriceGroupID left outer join PromotionPriceGroup pm ON a.MemberPriceGroupID=pm.PriceGroupID left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) left outer join TableNo t ON a.TableID=t.TableID" + _
                        " left outer join OrderBookRecord obk ON b.OrderDetailID=obk.OrderDetailID AND b.ComputerID=obk.ComputerID AND b.TransactionID=obk.TransactionID" + _
                        " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND dt.LangID=" + LangID.ToString() + StrSearchCriteria + " ORDER BY " + strSortField

                dTable = objDB.List(strSQL, objCnn)

                ' DummyPayment is recreated empty on every detail call, just before
                ' SaleReportDetails runs. This function never fills it.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayment", objCnn)
                objDB.sqlExecute("create table DummyPayment (PayTypeID int, PayTypeName varchar(100), PayAmount decimal(18,4), PaymentVAT decimal(18,4), IsSale tinyint, IsVAT tinyint, PrepaidDiscountPercent decimal(5,2), IsOtherReceipt tinyint NOT NULL default '0' )", objCnn)

                ' The detail path returns here as well, so the scratch-table drops at the end run
                ' only for the date, time and receipt views.
                Return SaleReportDetails(LangID, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dTable, dTableMovePayment, DisplaySummary, objCnn, OutletName)
            End If
        End If

        Dim ReportByReceipt As Boolean = False

        ' Receipt mode is the plain list of bills: no product or time grouping, ViewOption 0, and
        ' not expanded.
        If ReportByProduct = False And ReportByTime = False And ViewOption = 0 And ExpandReceipt = False Then
            ReportByReceipt = True
        End If

        Dim strDocStatus As String
        strDocStatus = ""

        ' Grouped views count only status 2 transactions. Receipt mode keeps every status, so each
        ' bill can be listed along with its status.
        If ReportByReceipt = False Then
            strDocStatus = "  AND a.TransactionStatusID=2"
        End If

        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleSummary", objCnn)
        ' The sums are taken per transaction first, and the primary key holds one row per bill.
        ' Joining this table to OrderTransaction, which has one row per bill, keeps
        ' SUM(a.TransactionVAT) from being repeated per line. For example, a bill with three lines
        ' and VAT 7 would otherwise add 21.
        objDB.sqlExecute("create table DummySaleSummary (TransactionID int, ComputerID int,Amount decimal(18,4),Price decimal(18,4),RetailPrice decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummySaleSummary ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)
        ' RetailPrice counts only lines with ProductSetType >= 0. Lines of set type -1 and -3 are
        ' left out of every sum.
        strSQL = "select a.TransactionID,a.ComputerID,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS Price,SUM(IF(b.ProductSetType >= 0, c.TotalRetailPrice, 0)) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount from OrderTransaction" + OutletName + " a, OrderDetail" + OutletName + " b, OrderDiscountDetail" + OutletName + " c, PickTransactionDetail aa where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) " + StrSearchCriteria + strDocStatus + " GROUP BY a.TransactionID,a.ComputerID"
        objDB.sqlExecute("insert into DummySaleSummary " + strSQL, objCnn)


        '******** UPDATE REVENUE *******
        If EnableNotInRevenue = True Then
            ' Both the key columns selected and the grouping are per transaction. This matches the
            ' join keys of the three tables built below.
            Dim strJoinField As String
            Dim strGroup As String

            strJoinField = "a.TransactionID,a.ComputerID"
            strGroup = "a.TransactionID,a.ComputerID"

            '******** Revenue *******
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue", objCnn)
            ' Sums SalePrice of lines whose product type has NotInRevenue 1. The table built next
            ' does the same for NotInRevenue 2. The index on the transaction key serves the later
            ' left joins.
            objDB.sqlExecute("create table DummyProductRevenue (TransactionID int, ComputerID int, TotalNotInRevenue1 decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProductRevenue ADD INDEX DummyRevenueIndex (TransactionID,ComputerID)", objCnn)
            strSQL = "select " + strJoinField + ",SUM(c.SalePrice) AS TotalNotInRevenue1 FROM OrderTransaction" + OutletName + " a, OrderDetail" + OutletName + " b, OrderDiscountDetail" + OutletName + " c, PickTransactionDetail aa, ProductType pt where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.ProductSetType=pt.ProductTypeID AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=1 " + StrSearchCriteria + " group by " + strGroup
            objDB.sqlExecute("insert into DummyProductRevenue " + strSQL, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1", objCnn)
            objDB.sqlExecute("create table DummyProductRevenue1 (TransactionID int, ComputerID int, TotalNotInRevenue2 decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProductRevenue1 ADD INDEX DummyRevenueIndex1 (TransactionID,ComputerID)", objCnn)
            strSQL = "select " + strJoinField + ",SUM(c.SalePrice) AS TotalNotInRevenue2 FROM OrderTransaction" + OutletName + " a, OrderDetail" + OutletName + " b, OrderDiscountDetail" + OutletName + " c, PickTransactionDetail aa, ProductType pt where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.ProductSetType=pt.ProductTypeID AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND pt.NotInRevenue=2 " + StrSearchCriteria + " group by " + strGroup
            objDB.sqlExecute("insert into DummyProductRevenue1 " + strSQL, objCnn)


            '******** UsedPackage *******
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage", objCnn)
            objDB.sqlExecute("create table DummyUsedPackage (TransactionID int, ComputerID int, TotalUsedPackage decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyUsedPackage ADD INDEX DummyUsedPackageIndex (TransactionID,ComputerID)", objCnn)

            Dim UsedPackageTable As DataTable
            Dim DisplayUsedPackageVAT As String = "E"
            Dim levelCount As Integer
            ' If any selected product level has DisplayReceiptVATableType 1, package commission is
            ' summed with its VAT. Otherwise it is summed without VAT.
            UsedPackageTable = objDB.List("select * from ProductLevel where ProductLevelID IN (" + QueryDesc + ")", objCnn)
            For levelCount = 0 To UsedPackageTable.Rows.Count - 1
                If UsedPackageTable.Rows(levelCount).Item("DisplayReceiptVATableType") = 1 Then
                    DisplayUsedPackageVAT = "V"
                End If
            Next

            If DisplayUsedPackageVAT = "E" Then
                strSQL = "select " + strJoinField + ",SUM(c.CommissionPrice) AS TotalUsedPackage FROM OrderTransaction" + OutletName + " a, OrderDetail" + OutletName + " b, PickTransactionDetail aa, PackageHistory c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " + StrSearchCriteria + " group by " + strGroup
            Else
                strSQL = "select " + strJoinField + ",SUM(c.CommissionPrice+c.CommissionPriceVAT) AS TotalUsedPackage FROM OrderTransaction" + OutletName + " a, OrderDetail" + OutletName + " b, PackageHistory c, PickTransactionDetail aa where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.ReceiptID > 0 AND a.TransactionStatusID=2 AND c.PackageStatus=1 " + StrSearchCriteria + " group by " + strGroup
            End If
            objDB.sqlExecute("insert into DummyUsedPackage " + strSQL, objCnn)

            ' Receipt mode already groups one row per transaction, so these columns are taken as
            ' they are. The grouped views sum them across transactions.
            If ReportByReceipt = True Then
                strSQL4OutSideOrgID += ",r.TotalNotInRevenue1,r1.TotalNotInRevenue2,TotalUsedPackage"
            Else
                strSQL4OutSideOrgID += ",SUM(r.TotalNotInRevenue1) AS TotalNotInRevenue1,SUM(r1.TotalNotInRevenue2) AS TotalNotInRevenue2,SUM(up.TotalUsedPackage) AS TotalUsedPackage"
            End If

            ' Left joins keep bills that have no such products or packages. Their columns come
            ' back NULL rather than zero.
            strJoinOutSideOrgID += " left outer join DummyProductRevenue r ON a.TransactionID=r.TransactionID AND a.ComputerID=r.ComputerID left outer join DummyProductRevenue1 r1 ON a.TransactionID=r1.TransactionID AND a.ComputerID=r1.ComputerID left outer join DummyUsedPackage up ON a.TransactionID=up.TransactionID AND a.ComputerID=up.ComputerID "
        End If

        If ReportByReceipt = True Then
            '****************** DOCUMENT'S LAYOUT *********************
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
            ' Holds the headers of document type 11 in LangID. They label the full tax invoice
            ' linked to a bill.
            objDB.sqlExecute("create table DummyDocType (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
            objDB.sqlExecute("insert into DummyDocType select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType" + " where DocumentTypeID=11 AND langid=" + LangID.ToString(), objCnn)

            ' SaleDate holds a key here, such as T=15:C=2, so this query exposes the same column
            ' name as the date views. All statuses are included, because strDocStatus is empty in
            ' receipt mode.
            strSQL = "select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,aa.ReceiptID As NewReceiptID,aa.ReceiptMonth AS NewReceiptMonth,aa.ReceiptYear AS NewReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount,a.TableID,t.TableNumber,t.TableName" + strSQL4OutSideOrgID + " FROM (OrderTransaction" + OutletName + " a, DummySaleSummary c, PickTransactionDetail aa) left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) left outer join OrderTransactionFullTaxInvoice" + OutletName + " ft ON a.TransactionID=ft.TransactionID AND a.ComputerID=ft.ComputerID left outer join DummyDocType dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID left outer join TableNo t ON a.TableID=t.TableID  " + strJoinOutSideOrgID + " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID  AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.ReceiptID > 0 AND dt.LangID=" + LangID.ToString() + " group by a.TransactionID,a.ComputerID,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType Order By aa.DocType,aa.ReceiptYear,aa.ReceiptMonth,aa.ReceiptID"

            ' Payments per bill and pay type, with no status filter, matching the receipt query
            ' above.
            strSQL1 = "select CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS SaleDate,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" + OutletName + " a, paydetail" + OutletName + " b, paytype c, PickTransactionDetail aa where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID " + StrSearchCriteria + " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        Else
            If ReportByTime = True Then
                ' GroupByParam 1 groups by weekday, labelled by DAYNAME and ordered by WEEKDAY.
                ' Any other value groups by the hour of OpenTime, from 0 to 23.
                If GroupByParam = 1 Then
                    strSQL = "select DAYNAME(a.SaleDate) AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" + strSQL4OutSideOrgID + " FROM (OrderTransaction" + OutletName + " a, DummySaleSummary c) " + _
                    strJoinOutSideOrgID + _
                    " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID group by WEEKDAY(a.SaleDate) Order By WEEKDAY(a.SaleDate)"
                    strSQL1 = "select DAYNAME(a.SaleDate) AS SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" + OutletName + " a, paydetail" + OutletName + " b, paytype c, PickTransactionDetail aa where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID " + StrSearchCriteria + " group by b.PayTypeID,c.PayType,IsSale,IsVAT,WEEKDAY(a.SaleDate) order by WEEKDAY(a.SaleDate),b.PayTypeID"
                Else
                    strSQL = "select HOUR(a.OpenTime) AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" + strSQL4OutSideOrgID + " FROM (OrderTransaction" + OutletName + " a, DummySaleSummary c) " + _
                    strJoinOutSideOrgID + _
                    " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID group by HOUR(a.OpenTime) Order By HOUR(a.OpenTime)"
                    strSQL1 = "select HOUR(a.OpenTime) AS SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" + OutletName + " a, paydetail" + OutletName + " b, paytype c, PickTransactionDetail aa where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID " + StrSearchCriteria + " group by b.PayTypeID,c.PayType,IsSale,IsVAT,HOUR(a.OpenTime) order by HOUR(a.OpenTime),b.PayTypeID"
                End If
            Else
                ' ViewOption 4 groups by MONTH alone, so the same month in two years within the
                ' range falls into one row, labelled with the month name.
                If ViewOption = 4 Then
                    strSQL = "select DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" + strSQL4OutSideOrgID + " FROM (OrderTransaction" + OutletName + " a, DummySaleSummary c) " + _
                    strJoinOutSideOrgID + _
                    " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID group by MONTH(a.SaleDate) Order By MONTH(a.SaleDate)"
                    strSQL1 = "select DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" + OutletName + " a, paydetail" + OutletName + " b, paytype c, PickTransactionDetail aa where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID " + StrSearchCriteria + " group by b.PayTypeID,c.PayType,IsSale,IsVAT,MONTH(a.SaleDate) order by MONTH(a.SaleDate),b.PayTypeID"
                Else
                    ' Every other view gives one row per SaleDate value.
                    strSQL = "select a.SaleDate,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" + strSQL4OutSideOrgID + " FROM (OrderTransaction" + OutletName + " a, DummySaleSummary c) " + _
                    strJoinOutSideOrgID + _
                    " where a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID Group by a.SaleDate Order By a.SaleDate"
                    strSQL1 = "select a.SaleDate,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" + OutletName + " a, paydetail" + OutletName + " b, paytype c, PickTransactionDetail aa where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID " + StrSearchCriteria + " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.SaleDate order by a.SaleDate,b.PayTypeID"
                End If
            End If
        End If


        ' Pay type totals over the whole filtered range for completed bills. The renderer receives
        ' them alongside the per-group payment rows in dTable.
        strQueryCommand = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction" + OutletName + " a, paydetail" + OutletName + " b, paytype c, PickTransactionDetail aa where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID " + StrSearchCriteria + " group by b.PayTypeID,c.PayType,IsSale,IsVAT, IsOtherReceipt order by b.PayTypeID,c.PayType,IsSale DESC"

        Dim dTable4 As DataTable
        ' dTable4 holds the sale rows per group or bill. dTable holds the matching payment rows
        ' from strSQL1.
        dTable4 = objDB.List(strSQL, objCnn)
        dTable = objDB.List(strSQL1, objCnn)

        Dim outputSale As String = ""

        outputSale = SaleReportByDate(GraphData, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dTable4, objDB.List(strQueryCommand, objCnn), dTableMovePayment, PayTypeList, dTable, DisplayGraph, ReportByReceipt, objCnn)
        ' Dropping with IF EXISTS covers tables that this path did not create. DummyDocType exists
        ' only in receipt mode, and the revenue and package tables only when EnableNotInRevenue is
        ' True.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleSummary", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage", objCnn)
        Return outputSale

    End Function
End Class
