''' <summary>
''' Each test calls StReports as the web page does, on a fresh database holding data.sql and its
''' own rows, and checks the figures that come back.
''' </summary>
Public Class StReportsTests
    ''' <summary>
    ''' The whole-period summary for shop 1: 3 bills, 260 price less 10 discount gives 250 sale,
    ''' paid as 160 cash plus 90 credit card. Its VAT of 16.36 equals 250 × 7 / 107 rounded, as do
    ''' the day figures 12.43 for 190 and 3.93 for 60.
    ''' </summary>
    Private Const AllSummary As String = "Summary 3 260.00 10.00 0.00 250.00 250.00 16.36 160.00 90.00 250.00 -"
    ''' <summary>
    ''' PayTypeList, GraphData, GrandTotal, VATTotal and Html are filled by each Sales call (through
    ''' SaleReports' arguments) and read by the asserts that follow; every call overwrites them.
    ''' </summary>
    Private PayTypeList As DataTable
    Private GraphData As DataSet
    Private GrandTotal, VATTotal As Double
    Private Html As String

    ''' <summary>
    ''' Runs SaleReports over '2026-12-01' to '2026-12-03'. The end is exclusive, so only 1 and 2
    ''' December count. Html is flattened into text rows by TestDatabase.Rows. ViewOption 1 gives
    ''' rows by date, 0 by receipt, and 4 by month, as the tests below show.
    ''' </summary>
    Private Function Sales(ByVal Db As TestDatabase, Optional ByVal ViewOption As Integer = 1, Optional ByVal ReportByProduct As Boolean = False, Optional ByVal ReportByTime As Boolean = False,
                           Optional ByVal GroupByParam As Integer = 0, Optional ByVal ShopID As Integer = 1, Optional ByVal ExpandReceipt As Boolean = False, Optional ByVal ShowSummary As Boolean = True,
                           Optional ByVal TransactionID As Integer = 0) As List(Of String)
        Dim OutputString As String = ""
        ' A fresh DataSet on each call keeps graph rows from a previous call out of Graph().
        GraphData = New DataSet
        Html = New StReports().SaleReports(PayTypeList, OutputString, GrandTotal, VATTotal, GraphData, ShowSummary, "#eeeeee", "#99ccff", 1, ViewOption, False, ReportByProduct,
                                                         ReportByTime, GroupByParam, "'2026-12-01'", "'2026-12-03'", ShopID, TransactionID, 1, True, ExpandReceipt, False, Db.Connection)
        Return TestDatabase.Rows(Html)
    End Function

    Private Function Graph() As String
        ' Joins Description=Value1 of every row in the Data table with "|". For example,
        ' "1=190|2=60" means day 1 sold 190 and day 2 sold 60.
        Return String.Join("|", GraphData.Tables("Data").Rows.Cast(Of DataRow).Select(Function(Row) Row("Description") & "=" & Row("Value1")))
    End Function

    ' ShopID 0 is all shops: the pay types of every shop make the payment cells.
    <Theory>
    <InlineData(1)>
    <InlineData(0)>
    Public Sub ByDateHasDayRowsPaymentCellsSummaryAndCreditMoney(ByVal ShopID As Integer)
        ' Only the first two credit-money rows fall inside the period, so the received total is
        ' 500 + 300 = 800 and the 999 on 5 December is left out. Pay type 9 has no name and prints
        ' as "-".
        Using Db As New TestDatabase("INSERT INTO PayByCreditMoney (ShopID, PayDate, PayTypeID, PayAmount, PaymentVAT) VALUES (1, '2026-12-01', 1, 500, 0), (1, '2026-12-02', 9, 300, 19.63), (1, '2026-12-05', 1, 999, 0)")
            ' The payment summary splits VAT by pay type: Cash 160 × 7 / 107 = 10.47 and Credit
            ' Card 90 × 7 / 107 = 5.89, together 16.36.
            Dim Rows As List(Of String) = Sales(Db, ShopID:=ShopID)
            ' On 1 December there are 2 bills: 200 price less 10 discount is 190, of which 120 is
            ' cash and 70 is credit card.
            Assert.Equal({"01/12/2026 2 200.00 10.00 0.00 190.00 190.00 12.43 120.00 70.00 190.00 -",
                          "02/12/2026 1 60.00 0.00 0.00 60.00 60.00 3.93 40.00 20.00 60.00 -", AllSummary}, Rows.Take(3))
            Assert.Equal("1=190|2=60", Graph())
            ' PayTypeList holds the pay types used in the period, in PayTypeID order.
            Assert.Equal({"Cash", "Credit Card"}, PayTypeList.Rows.Cast(Of DataRow).Select(Function(Row) Row("PayTypeName")))
            ' The payment summary and the credit money received in the period, by pay type.
            Assert.Equal({"Cash 160.00 0.00 10.47", "Credit Card 90.00 0.00 5.89", "Total 250.00 0.00 16.36", "Credit Money Received",
                          "Cash 500.00 0.00", "- 300.00 19.63", "Total 800.00 19.63"}, Rows.Skip(5).Take(7))
        End Using
    End Sub

    ''' <summary>
    ''' ViewOption 4 gives one row per month. With ReportByTime, GroupByParam 1 groups by weekday (1
    ''' December 2026 is a Tuesday) and 0 groups by hour band. The bills at 10:40, 12:55 and 18:20
    ''' fall into the bands 10 - 11, 12 - 13 and 18 - 19; the voided bill is not among them.
    ''' </summary>
    <Theory>
    <InlineData(4, False, 0, "December 3 260.00 10.00 0.00 250.00 250.00 16.36 160.00 90.00 250.00 -", "December=250")>
    <InlineData(1, True, 1, "Tuesday 2 200.00 10.00 0.00 190.00 190.00 12.43 120.00 70.00 190.00 -|Wednesday 1 60.00 0.00 0.00 60.00 60.00 3.93 40.00 20.00 60.00 -", "Tuesday=190|Wednesday=60")>
    <InlineData(1, True, 0, "10 - 11 1 120.00 0.00 0.00 120.00 120.00 7.85 120.00 - 120.00 -|12 - 13 1 80.00 10.00 0.00 70.00 70.00 4.58 - 70.00 70.00 -|18 - 19 1 60.00 0.00 0.00 60.00 60.00 3.93 40.00 20.00 60.00 -", "10 - 11=120|12 - 13=70|18 - 19=60")>
    Public Sub ByMonthWeekdayAndHourGroupTheirRows(ByVal ViewOption As Integer, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal Expected As String, ByVal ExpectedGraph As String)
        Using Db As New TestDatabase()
            Dim Rows As List(Of String) = Sales(Db, ViewOption, ReportByTime:=ReportByTime, GroupByParam:=GroupByParam)
            Dim RowCount As Integer = Expected.Split("|"c).Length
            ' Taking exactly RowCount + 1 rows means an extra or missing group row would shift the
            ' summary and fail the match.
            Assert.Equal(Expected.Split("|"c).Append(AllSummary), Rows.Take(RowCount + 1))
            Assert.Equal(ExpectedGraph, Graph())
        End Using
    End Sub

    <Fact>
    Public Sub ByProductListsProductsUnderGroupAndDepartmentWithTotals()
        Using Db As New TestDatabase()
            ' Percentages are shares of the period. Rice qty 2 of 7 is 28.57%, its price 100 of
            ' 260 is 38.46%, and its sale 100 of 250 is 40%. Noodle's 80 less 10 discount gives
            ' 70, which is 28%.
            Assert.Equal({"Food :: Main", "1) F02 Noodle 80.00 1.0 14.29% 80.00 30.77% 10.00 70.00 28.00% V", "2) F01 Rice 50.00 2.0 28.57% 100.00 38.46% 0.00 100.00 40.00% V",
                          "Total for Main 3.0 42.86% 180.00 69.23% 10.00 170.00 68.00%", "Summary for Food group 3.0 42.86% 180.00 69.23% 10.00 170.00 68.00%",
                          "Drink :: Cold", "1) D01 Tea 20.00 4.0 57.14% 80.00 30.77% 0.00 80.00 32.00% V", "Total for Cold 4.0 57.14% 80.00 30.77% 0.00 80.00 32.00%",
                          "Summary for Drink group 4.0 57.14% 80.00 30.77% 0.00 80.00 32.00%", "Total Summary", "Total Qty Total Price Total Discount Service Charge Total Sale",
                          "7.0 260.00 10.00 0.00 250.00", "Summary by Payment Type"}, Sales(Db, ReportByProduct:=True).Take(13))
            Assert.Equal(250, GrandTotal, 2)
            Assert.Equal(16.36, VATTotal, 2)
            ' Without the summary the report ends in a Grand Total row: before VAT, VAT, sale.
            Dim Rows As List(Of String) = Sales(Db, ReportByProduct:=True, ShowSummary:=False)
            ' The before-VAT figure is the sale less its VAT: 250 − 16.36 = 233.64.
            Assert.Equal("Grand Total 233.64 16.36 250.00", Rows.Last())
            Assert.DoesNotContain("Total Summary", Rows)
        End Using
    End Sub

    <Fact>
    Public Sub DetailsShowABlockPerReceiptAndOneBillAlone()
        ' Service charge 5 plus 0.35 VAT on transactions 1 and 4 prints as 5.35. The extra detail
        ' line has OrderStatusID 3, so it shows as "(Voided)" with 0.00 in the total column.
        Using Db As New TestDatabase("UPDATE OrderTransaction SET ServiceCharge=5, ServiceChargeVAT=0.35 WHERE TransactionID IN (1, 4)",
                                     "INSERT INTO OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, Amount, Price, RetailPrice, OrderStatusID) VALUES (1, 1, 3, 1, 1, 50, 50, 3)",
                                     "INSERT INTO OrderDiscountDetail (TransactionID, ComputerID, OrderDetailID) VALUES (1, 1, 3)",
                                     "UPDATE PayDetail SET CreditCardNo='4111', ExpireMonth=12, ExpireYear=2028, BankName=1, CreditCardType=1 WHERE TransactionID=4 AND PayDetailID=2",
                                     "INSERT INTO BankName VALUES (1, 'KBank')", "INSERT INTO CreditCardType VALUES (1, 'Visa')",
                                     "UPDATE OrderTransaction SET MemberPriceGroupID=1 WHERE TransactionID=2", "INSERT INTO PromotionPriceGroup VALUES (1, 'Member 10%'), (2, 'Gift')",
                                     "INSERT INTO VoucherDetail VALUES (1, 5, 'GV')", "INSERT INTO PayByVoucher VALUES (2, 1, 1, 42, 2)",
                                     "INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) VALUES (11, 1, 1, 1, 'TX')",
                                     "INSERT INTO OrderTransactionFullTaxInvoice (TransactionID, ComputerID, ReceiptID, ReceiptMonth, ReceiptYear) VALUES (1, 1, 5, 12, 2026)")
            Dim Rows As List(Of String) = Sales(Db, 0, ExpandReceipt:=True)
            ' Receipt 1 sums to qty 2 + 1 + 1 = 4 and price 100 + 20 + 50 = 170, but its total is
            ' 120 because the voided line adds nothing. Grand Total is 120 + 5.35 = 125.35. The
            ' full-tax-invoice number TX2612/000005 follows the receipt number in brackets.
            Assert.Equal({"RC2612/000001 (TX2612/000005) : 01/12/2026 10:40:00", "1) F01 Rice 50.00 2.0 100.00 0.00 100.00 V", "2) D01 Tea 20.00 1.0 20.00 0.00 20.00 V",
                          "3) F01 Rice (Voided) 50.00 1.0 50.00 0.00 0.00 V", "Summary 4.00 170.00 0.00 120.00", "Service Charge 5.35 V", "Grand Total 125.35", "Vatable 120.00 V", "VAT 7.85",
                          "Paid By: Cash 120.00", "Received By Ann Lee"}, Rows.Take(11))
            ' The second receipt's block is located by its header; its payment and promotion lines
            ' sit six rows further down.
            Dim Second As Integer = Rows.IndexOf("RC2612/000002 : 01/12/2026 12:55:00 Member's Name: May Tan")
            ' The member price group and the voucher's price group are named together; voucher 42
            ' prints with header GV as GV/000042.
            Assert.Equal({"Paid By: Credit Card 70.00", "Promotion Info: Member 10% (May Tan) Gift (Voucher GV/000042)"}, Rows.Skip(Second + 6).Take(2))
            Assert.Contains("Received By Ann Lee : Voided By Bob Kim", Rows)
            Assert.Contains("class=""smallRedText"">RC2612/000003", Html)
            Dim Last As Integer = Rows.IndexOf("RC2612/000004 : 02/12/2026 18:20:00")
            ' Total Price 310 includes the voided line's 50. Service charge 10.70 is 2 × 5.35, and
            ' Total Sale 260.70 is 250 + 10.70. Vatable stays 250 because service charge is not
            ' added to it.
            Assert.Equal({"1) D01 Tea 20.00 3.0 60.00 0.00 60.00 V", "Summary 3.00 60.00 0.00 60.00", "Service Charge 5.35 V", "Grand Total 65.35", "Vatable 60.00 V", "VAT 3.93",
                          "Paid By: Cash 40.00", "Paid By: Credit Card (4111 12/2028 Bank:KBank Type:Visa) 20.00", "Received By Bob Kim", "Total Summary",
                          "Total Price Total Discount Service Charge (V) Total Sale Vatable (V) Total VAT", "310.00 10.00 10.70 260.70 250.00 16.36",
                          "Summary by Payment Type"}, Rows.Skip(Last + 1).Take(13))

            ' A non-zero TransactionID limits the detail report to that one bill.
            Rows = Sales(Db, 0, ExpandReceipt:=True, TransactionID:=2)
            Assert.Equal("RC2612/000002 : 01/12/2026 12:55:00 Member's Name: May Tan", Rows(0))
            Assert.DoesNotContain(Rows, Function(Row) Row.StartsWith("RC2612/000001"))
        End Using
    End Sub

    <Fact>
    Public Sub ByReceiptHasARowPerReceiptWithTheVoidedOneMarked()
        Using Db As New TestDatabase()
            ' The voided receipt 3 is listed with its own figures, but the Summary 260 is 120 + 80
            ' + 60 and leaves its 50 out.
            Assert.Equal({"RC2612/000001 120.00 0.00 0.00 120.00 120.00 7.85 120.00 - 120.00 -", "RC2612/000002 80.00 10.00 0.00 70.00 70.00 4.58 - 70.00 70.00 -",
                          "RC2612/000003 (Voided) 50.00 0.00 0.00 50.00 50.00 3.27 50.00 - 50.00 -", "RC2612/000004 60.00 0.00 0.00 60.00 60.00 3.93 40.00 20.00 60.00 -",
                          "Summary 260.00 10.00 0.00 250.00 250.00 16.36 160.00 90.00 250.00 -"}, Sales(Db, 0).Take(5))
            ' The voided receipt's number links to BillDetails2.aspx with its computer, shop and
            ' transaction IDs.
            Assert.Matches("class=""smallRedText""><a [^>]*'BillDetails2.aspx\?ComputerID=1&ShopID=1&TransactionID=3'", Html)
            Assert.Equal(2, PayTypeList.Rows.Count)
            ' There is one graph row per receipt, the voided one included.
            Assert.Equal(4, GraphData.Tables("Data").Rows.Count)
        End Using
    End Sub

    ' Each kind of discount is listed in its own bucket; retail-minus-price counts as price promotion.
    <Fact>
    Public Sub SummaryListsTheDiscountsByKind()
        ' Price Promotion 7 is the set 5 plus 22 − 20 on the tea line, where the retail price is
        ' above the sold price. Other Discount 7 is the percent 6 plus the amount 1. Total 33 = 7
        ' + 10 + 2 + 3 + 4 + 7.
        Using Db As New TestDatabase("UPDATE OrderDiscountDetail SET PricePromotionDiscount=5, StaffDiscount=2, CouponDiscount=3, VoucherDiscount=4, OtherPercentDiscount=6 WHERE TransactionID=1 AND OrderDetailID=1",
                                     "UPDATE OrderDiscountDetail SET TotalRetailPrice=22 WHERE TransactionID=1 AND OrderDetailID=2",
                                     "UPDATE OrderTransaction SET OtherAmountDiscount=1 WHERE TransactionID=4")
            Dim Rows As List(Of String) = Sales(Db, 0)
            ' Reading starts one row after the "Discount" heading.
            Assert.Equal({"Price Promotion 7.00", "Member Discount 10.00", "Staff Discount 2.00", "Coupon Discount 3.00", "Voucher Discount 4.00", "Other Discount 7.00", "Total Discount 33.00"},
                         Rows.Skip(Rows.IndexOf("Discount") + 1).Take(7))
        End Using
    End Sub

    Private Shared Function VATRows(ByVal Db As TestDatabase) As IEnumerable(Of String)
        ' Each row becomes one line: date, registration number, first and last receipt ID, header,
        ' vatable and VAT. An empty registration therefore leaves two spaces after the date.
        Return New StReports().SaleVATReports("'2026-12-01'", "'2026-12-03'", 1, 1, 0, Db.Connection).Rows.Cast(Of DataRow).Select(
            Function(Row) String.Join(" ", CDate(Row("SaleDate")).ToString("yyyy-MM-dd"), Row("RegistrationNumber"), Row("ReceiptID"), Row("MaxReceiptID"), Row("DocumentTypeHeader"),
                                      CDec(Row("TransactionVatable")).ToString("0.00"), CDec(Row("TransactionVAT")).ToString("0.00")))
    End Function

    <Fact>
    Public Sub VATReportGivesFirstAndLastReceiptPerDateAndPerComputer()
        Using Db As New TestDatabase()
            ' 2 December spans receipts 3 to 4 because the voided receipt 3 still sets the first
            ' number, while its 50 is left out of 60.00 and 3.93.
            Assert.Equal({"2026-12-01  1 2 RC 190.00 12.43", "2026-12-02  3 4 RC 60.00 3.93"}, VATRows(Db))
            ' A front system of type 1 counts each computer apart, with its registration number.
            For Each Sql As String In {"UPDATE Property SET FrontSystemType=1", "INSERT INTO ComputerName VALUES (2, 'REG-0002')",
                                       "INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) VALUES (8, 1, 2, 1, 'RB')",
                                       "INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, CloseComputerID, SaleDate, ReceiptID, ReceiptMonth, ReceiptYear, TransactionVATable, TransactionVAT) VALUES (1, 2, 1, 2, '2026-12-01', 7, 12, 2026, 30, 1.96)",
                                       "INSERT INTO PickTransactionDetail (TransactionID, ComputerID, CloseComputerID, SaleDate, ReceiptID, ReceiptMonth, ReceiptYear) VALUES (1, 2, 2, '2026-12-01', 7, 12, 2026)"}
                ' The statements run on the open database after setup, so the second VATRows call
                ' sees them.
                Db.Util.sqlExecute(Sql, Db.Connection)
            Next
            ' Computer 2 gets its own row, whose single receipt 7 is both first and last.
            Assert.Equal({"2026-12-01 REG-0001 1 2 RC 190.00 12.43", "2026-12-01 REG-0002 7 7 RB 30.00 1.96", "2026-12-02 REG-0001 3 4 RC 60.00 3.93"}, VATRows(Db))
        End Using
    End Sub

    <Fact>
    Public Sub NotInRevenueAndUsedPackageColumnsWhenEnabled()
        ' Product type 5 maps to not-in-revenue ID 1, so the 20 tea line shows as (20.00). The
        ' package commission of 30 is added back. The net is 190 − 20 + 30 = 200 for 1 December,
        ' 250 − 20 + 30 = 260 overall, and 120 − 20 + 30 = 130 for receipt 1.
        Using Db As New TestDatabase("UPDATE Property SET EnableNotInRevenue=1", "INSERT INTO ProductType VALUES (0, 0), (5, 1)", "INSERT INTO ProductNotInRevenueType VALUES (1)",
                                     "UPDATE OrderDetail SET ProductSetType=5 WHERE TransactionID=1 AND OrderDetailID=2",
                                     "INSERT INTO PackageHistory (TransactionID, ComputerID, OrderDetailID, CommissionPrice) VALUES (1, 1, 1, 30)")
            ' After the difference: not in revenue, used package, and the net received.
            Assert.Equal({"01/12/2026 2 200.00 10.00 0.00 190.00 190.00 12.43 120.00 70.00 190.00 - (20.00) 30.00 200.00",
                          "02/12/2026 1 60.00 0.00 0.00 60.00 60.00 3.93 40.00 20.00 60.00 - - - 60.00",
                          "Summary 3 260.00 10.00 0.00 250.00 250.00 16.36 160.00 90.00 250.00 - (20.00) 30.00 260.00"}, Sales(Db).Take(3))
            Assert.Equal("RC2612/000001 120.00 0.00 0.00 120.00 120.00 7.85 120.00 - 120.00 - (20.00) 30.00 130.00", Sales(Db, 0)(0))
        End Using
    End Sub

    ' With ImportDataToCopyTable the shop's sales are read from its copy tables (ordertransaction0001 ...).
    <Fact>
    Public Sub CopyTablesAreReadWhenDataIsImported()
        ' Setup statements run in order. Each sales table is renamed with the suffix 0001, which
        ' is ShopID 1 padded to four digits, and an empty table with the old name is created. A
        ' report still reading the unsuffixed names would therefore find no rows.
        Dim Moves As New List(Of String) From {"UPDATE Property SET ImportDataToCopyTable=1", "UPDATE OrderTransaction SET ServiceCharge=5, ServiceChargeVAT=0.35 WHERE TransactionID=4",
                                               "INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) VALUES (11, 1, 1, 1, 'TX')",
                                               "INSERT INTO OrderTransactionFullTaxInvoice (TransactionID, ComputerID, ReceiptID, ReceiptMonth, ReceiptYear) VALUES (1, 1, 5, 12, 2026)"}
        For Each Table As String In {"OrderTransaction", "OrderDetail", "OrderDiscountDetail", "PayDetail", "PayByCreditMoney", "OrderTransactionFullTaxInvoice"}
            Moves.Add("RENAME TABLE " & Table & " TO " & Table & "0001")
            Moves.Add("CREATE TABLE " & Table & " LIKE " & Table & "0001")
        Next
        Using Db As New TestDatabase(Moves.ToArray())
            Dim Rows As List(Of String) = Sales(Db, ReportByProduct:=True)
            Assert.Contains("2) F01 Rice 50.00 2.0 28.57% 100.00 38.46% 0.00 100.00 40.00% V", Rows)
            Assert.Contains("Total 250.00 0.00 16.36", Rows)
            ' The service charge of 5.35 on transaction 4 is read from the copy, making the total
            ' 250 + 5.35 = 255.35.
            Assert.Contains("7.0 260.00 10.00 5.35 255.35", Rows)
            Assert.Equal({"2026-12-01  1 2 RC 190.00 12.43", "2026-12-02  3 4 RC 60.00 3.93"}, VATRows(Db))
            ' Sales, pay types and payments of the other views come from the same copies.
            Assert.Equal({"01/12/2026 2 200.00 10.00 0.00 190.00 190.00 12.43 120.00 70.00 190.00 -", "02/12/2026 1 60.00 0.00 5.35 65.35 60.00 3.93 40.00 20.00 60.00 -5.35"}, Sales(Db).Take(2))
            ' The full-tax-invoice number also comes from the renamed copy table.
            Assert.Equal("RC2612/000001 (TX2612/000005) : 01/12/2026 10:40:00", Sales(Db, 0, ExpandReceipt:=True)(0))
        End Using
    End Sub
End Class
