' Builds the HTML body of a sale report with one table row per dtTable entry, then a summary row,
' then the text returned by SaleReportSummary. Each entry is keyed by SaleDate, which may be a
' date, a number or a receipt key. For each row the method adds up the discounts and derives a
' grand total. It then lays out one payment cell per pay type, matched from PayTypeData by pay
' type and SaleDate, plus optional not-in-revenue, package, net and prepaid columns. The running
' totals, per-pay-type arrays and per-category arrays gathered in that loop feed the summary row,
' so the loop must finish before the summary is written. The same pass fills a "Data" table in
' GraphData with one description/value pair per row.
Partial Public Class StReports

    ''' <summary>
    ''' Returns report markup and fills GraphData as a side effect. dtTable holds one row per report
    ''' line, with the amount and discount columns read below. PayTypeList sets the order and count
    ''' of the payment columns. PayTypeData holds payment amounts keyed by PayTypeID and SaleDate.
    ''' DisplayReceipt switches between two layouts. Receipt rows show voided receipts without
    ''' totaling them, and add a table-name column in restaurant shops. Grouped rows add a
    ''' bill-count column. PaymentResult and PayByCreditMoney are only passed on to
    ''' SaleReportSummary.
    ''' </summary>
    Public Function SaleReportByDate(ByRef GraphData As System.Data.DataSet, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As System.Data.DataTable, ByVal PaymentResult As System.Data.DataTable, ByVal PayByCreditMoney As System.Data.DataTable, ByVal PayTypeList As System.Data.DataTable, ByVal PayTypeData As System.Data.DataTable, ByVal displaygraph As Boolean, ByVal DisplayReceipt As Boolean, ByVal objCnn As Odbc.OdbcConnection) As String

        ' Discount totals by kind. Index 1 holds price promotion plus the retail-minus-price
        ' markdown, 2 member, 3 staff, 4 coupon, 5 voucher, and 6 the three other-discount
        ' columns. Index 0 is set to the overall discount total just before SaleReportSummary
        ' receives the array.
        Dim DiscountGroup() As Double
        Dim ConvertDate, VATtype As String
        Dim RecordSummaryPercent As Double
        Dim displayDiscount As Boolean
        Dim objCat As New POSMySQL.POSControl.CCategory
        Dim Preference As New POSMySQL.POSControl.CPreferences
        Dim TotalPay, TGrandTotal, TServiceChargeNVat As Double
        Dim TTotalBill As Integer
        Dim TDiscount As Double
        Dim TGrandTotalDiscount1, PayTypeTotal, TRetailPrice, TServiceCharge, TServiceChargeVAT, TotalUsedPackageDiscount, TVAT, TTranVATable, TNetTotal As Double
        Dim ShowPrePaidSummary, ShowSummary As Boolean
        Dim Header As String
        Dim r, EachType, RowPayType, CateCol As Integer
        Dim InputData As System.Text.StringBuilder
        Dim PayTypeDiscountBySale As String
        ' Row 0 of the property preferences supplies the flags read below
        ' (SummaryPrepaidInSaleReport, EnableNotInRevenue, FrontSystemType). It is read without a
        ' count check, so the preference table must have at least one row.
        Dim dtPreference As DataTable = Preference.PropertyInfo(1, objCnn)
        InputData = New System.Text.StringBuilder
        Dim ResultTable As DataTable
        Dim SummaryByPayType() As Double
        Dim SummarySecondByPayType() As Double
        Dim OtherReceiptDocType As DataTable
        Dim OtherREV As String
        Dim Color As String
        Dim LineTotalPay, TotalPayDiscount, SummaryReceiveCreditMoney, GrandNotInRevenue, TNotInRevenue1 As Double
        ' Discount total of the current dtTable row, reset at the top of each row iteration.
        Dim Total1 As Double = 0
        ' PreviousTotal is the current row's grand total after discounts. TUsedPackageDiscount
        ' holds the current row's used-package amount for the net cell.
        Dim PreviousTotal, TUsedPackageDiscount As Double

        TRetailPrice = 0
        TDiscount = 0
        TServiceCharge = 0
        TServiceChargeVAT = 0
        TServiceChargeNVat = 0
        TVAT = 0
        TGrandTotal = 0
        TTotalBill = 0
        TNetTotal = 0
        LineTotalPay = 0
        SummaryReceiveCreditMoney = 0
        TotalPayDiscount = 0
        TotalPay = 0
        TGrandTotalDiscount1 = 0
        TTranVATable = 0

        ShowPrePaidSummary = False
        ShowSummary = False
        ReDim DiscountGroup(7)
        ' Both arrays get one slot per PayTypeList row, index-aligned with the payment columns. An
        ' empty list gives zero-length arrays (ReDim to -1) and no payment columns.
        ReDim SummaryByPayType(PayTypeList.Rows.Count - 1)
        ReDim SummarySecondByPayType(PayTypeList.Rows.Count - 1)
        ' The prepaid columns appear when at least one pay type has IsSale = 0 and
        ' SummaryPrepaidInSaleReport is 1. The net column appears when any pay type has a positive
        ' PrepaidDiscountPercent, or when not-in-revenue is enabled further down.
        For EachType = 0 To PayTypeList.Rows.Count - 1
            SummaryByPayType(EachType) = 0
            SummarySecondByPayType(EachType) = 0
            If PayTypeList.Rows(EachType).Item("IsSale") = 0 Then
                If dtPreference.Rows(0).Item("SummaryPrepaidInSaleReport") = 1 Then ShowPrePaidSummary = True
            End If

            If PayTypeList.Rows(EachType).Item("PrepaidDiscountPercent") > 0 Then ShowSummary = True
        Next

        Dim dt As DataTable

        ' DataSet.Tables.Add throws if GraphData already holds a table named Data, so each call
        ' needs a DataSet without one. Value1 is typed Double so the graph gets numbers, while
        ' Description stays a string.
        dt = GraphData.Tables.Add("Data")
        dt.Columns.Add("Description")
        dt.Columns.Add("Value1", GetType(System.Double))


        Dim DocTypeHeader, BillPayHeader As String, Data, FooterText As String

        FooterText = ""
        OtherREV = ""

        ' Shop settings come from the ProductLevel row for ShopID, and Rows(0) is read without a
        ' check, so the shop must exist. DisplayReceiptVATableType 2 selects the E layout, where
        ' service charge and VATable amounts are shown without their VAT. Any other value keeps
        ' the V layout.
        Dim shop As DataTable = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        VATtype = "V"
        If shop.Rows(0).Item("DisplayReceiptVATableType") = 2 Then VATtype = "E"
        Dim isRestaurant As Boolean = False
        ' ShopType 1 marks a restaurant, which adds a TableName column, but only in receipt mode.
        If shop.Rows(0).Item("ShopType") = 1 Then
            isRestaurant = True
        End If

        ' Receipt headers are looked up only in receipt mode. When FrontSystemType is not 1,
        ' OtherREV serves rows with DocType 35 and DocTypeHeader serves the remaining receipt
        ' rows. A null DocumentTypeHeader leaves DocTypeHeader unassigned.
        If DisplayReceipt = True Then
            ResultTable = objCat.GetDocType(1, 0, 8, 1, objCnn)

            If ResultTable.Rows.Count > 0 Then
                If Not IsDBNull(ResultTable.Rows.Item(0).Item("DocumentTypeHeader")) Then
                    DocTypeHeader = (ResultTable.Rows.Item(0).Item("DocumentTypeHeader"))
                End If
            End If

            '' Other Receipt Header
            OtherReceiptDocType = objCat.GetDocType(1, 0, 35, 1, objCnn)
            If OtherReceiptDocType.Rows.Count > 0 Then

                OtherREV = OtherReceiptDocType.Rows.Item(0).Item("DocumentTypeHeader")
            End If

        End If

        Dim isEnableNotInRevenue As Boolean = False
        ' Reading the preference inside Try turns a missing EnableNotInRevenue column, or a value
        ' that cannot convert to Boolean, into False. When the flag is on, the net summary column
        ' is forced on too, because that column subtracts the not-in-revenue amounts.
        Try
            isEnableNotInRevenue = dtPreference.Rows(0).Item("EnableNotInRevenue")
            If isEnableNotInRevenue = True Then
                ShowSummary = True
            End If
        Catch ex As Exception
            isEnableNotInRevenue = False
        End Try

        ' Each NotInRevenueType row adds one per-row column, read from dtTable's
        ' TotalNotInRevenue<ID> column. When the feature is on, dtTable must therefore carry one
        ' such column per ID. ArrNotInRevenue keeps the per-category totals for the summary row,
        ' index-aligned with dtNotInRevenue.
        Dim dtNotInRevenue As DataTable = Me.NotInRevenueType(objCnn)

        Dim ArrNotInRevenue() As Double
        ReDim ArrNotInRevenue(dtNotInRevenue.Rows.Count - 1)

        GrandNotInRevenue = 0

        For CateCol = 0 To dtNotInRevenue.Rows.Count - 1
            ArrNotInRevenue(CateCol) = 0
        Next

        TotalUsedPackageDiscount = 0
        TUsedPackageDiscount = 0

        ' Main pass over dtTable. Each row has its discounts summed and its grand total computed,
        ' adds a graph point, updates the running totals, and appends one HTML row. That row's
        ' cells must stay in the same order as the summary row written after the loop.
        For r = 0 To dtTable.Rows.Count - 1

            Total1 = 0

            ' In receipt mode only rows with TransactionStatusID 2 have their discounts summed,
            ' and other receipts keep Total1 at 0. In grouped mode every row is summed. Null
            ' discount columns are skipped, so a row with all nulls has Total1 = 0.
            If DisplayReceipt = True Then
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(r).Item("MemberDiscount")) Then
                        Total1 = Total1 + dtTable.Rows(r).Item("MemberDiscount")
                        DiscountGroup(2) = DiscountGroup(2) + dtTable.Rows(r).Item("MemberDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(r).Item("StaffDiscount")) Then
                        Total1 = Total1 + dtTable.Rows(r).Item("StaffDiscount")
                        DiscountGroup(3) = DiscountGroup(3) + dtTable.Rows(r).Item("StaffDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(r).Item("CouponDiscount")) Then
                        Total1 = Total1 + dtTable.Rows(r).Item("CouponDiscount")
                        DiscountGroup(4) = DiscountGroup(4) + dtTable.Rows(r).Item("CouponDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(r).Item("OtherPercentDiscount")) Then
                        Total1 = Total1 + dtTable.Rows(r).Item("OtherPercentDiscount")
                        DiscountGroup(6) = DiscountGroup(6) + dtTable.Rows(r).Item("OtherPercentDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(r).Item("EachProductOtherDiscount")) Then
                        Total1 = Total1 + dtTable.Rows(r).Item("EachProductOtherDiscount")
                        DiscountGroup(6) = DiscountGroup(6) + dtTable.Rows(r).Item("EachProductOtherDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(r).Item("VoucherDiscount")) Then
                        Total1 = Total1 + dtTable.Rows(r).Item("VoucherDiscount")
                        DiscountGroup(5) = DiscountGroup(5) + dtTable.Rows(r).Item("VoucherDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(r).Item("OtherAmountDiscount")) Then
                        Total1 = Total1 + dtTable.Rows(r).Item("OtherAmountDiscount")
                        DiscountGroup(6) = DiscountGroup(6) + dtTable.Rows(r).Item("OtherAmountDiscount")
                    End If

                    If Not IsDBNull(dtTable.Rows(r).Item("PricePromotionDiscount")) Then
                        Total1 = Total1 + dtTable.Rows(r).Item("PricePromotionDiscount")
                        DiscountGroup(1) = DiscountGroup(1) + dtTable.Rows(r).Item("PricePromotionDiscount")
                    End If

                    ' The retail-minus-price difference counts as a promotion discount. For
                    ' example, RetailPrice 500 and Price 450 add 50 to Total1 and to
                    ' DiscountGroup(1). Both columns must be non-null for the difference to be
                    ' taken.
                    If Not IsDBNull(dtTable.Rows(r).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(r).Item("Price")) Then
                        Total1 = Total1 + (dtTable.Rows(r).Item("RetailPrice") - dtTable.Rows(r).Item("Price"))
                        DiscountGroup(1) = DiscountGroup(1) + (dtTable.Rows(r).Item("RetailPrice") - dtTable.Rows(r).Item("Price"))
                    End If
                End If
            Else
                If Not IsDBNull(dtTable.Rows(r).Item("MemberDiscount")) Then
                    Total1 = Total1 + dtTable.Rows(r).Item("MemberDiscount")
                    DiscountGroup(2) = DiscountGroup(2) + dtTable.Rows(r).Item("MemberDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(r).Item("StaffDiscount")) Then
                    Total1 = Total1 + dtTable.Rows(r).Item("StaffDiscount")
                    DiscountGroup(3) = DiscountGroup(3) + dtTable.Rows(r).Item("StaffDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(r).Item("CouponDiscount")) Then
                    Total1 = Total1 + dtTable.Rows(r).Item("CouponDiscount")
                    DiscountGroup(4) = DiscountGroup(4) + dtTable.Rows(r).Item("CouponDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(r).Item("OtherPercentDiscount")) Then
                    Total1 = Total1 + dtTable.Rows(r).Item("OtherPercentDiscount")
                    DiscountGroup(6) = DiscountGroup(6) + dtTable.Rows(r).Item("OtherPercentDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(r).Item("EachProductOtherDiscount")) Then
                    Total1 = Total1 + dtTable.Rows(r).Item("EachProductOtherDiscount")
                    DiscountGroup(6) = DiscountGroup(6) + dtTable.Rows(r).Item("EachProductOtherDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(r).Item("VoucherDiscount")) Then
                    Total1 = Total1 + dtTable.Rows(r).Item("VoucherDiscount")
                    DiscountGroup(5) = DiscountGroup(5) + dtTable.Rows(r).Item("VoucherDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(r).Item("OtherAmountDiscount")) Then
                    Total1 = Total1 + dtTable.Rows(r).Item("OtherAmountDiscount")
                    DiscountGroup(6) = DiscountGroup(6) + dtTable.Rows(r).Item("OtherAmountDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(r).Item("PricePromotionDiscount")) Then
                    Total1 = Total1 + dtTable.Rows(r).Item("PricePromotionDiscount")
                    DiscountGroup(1) = DiscountGroup(1) + dtTable.Rows(r).Item("PricePromotionDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(r).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(r).Item("Price")) Then
                    Total1 = Total1 + (dtTable.Rows(r).Item("RetailPrice") - dtTable.Rows(r).Item("Price"))
                    DiscountGroup(1) = DiscountGroup(1) + (dtTable.Rows(r).Item("RetailPrice") - dtTable.Rows(r).Item("Price"))
                End If
            End If

            ' Row grand total = RetailPrice + TransactionExcludeVAT + ServiceCharge +
            ' ServiceChargeVAT - discounts, e.g. 1000 + 0 + 100 + 7 - 50 = 1057. Unlike the
            ' discount columns, these four are read without null checks, so dtTable must supply
            ' values for them.
            PreviousTotal = dtTable.Rows(r).Item("RetailPrice") + dtTable.Rows(r).Item("TransactionExcludeVAT") + dtTable.Rows(r).Item("ServiceCharge") + dtTable.Rows(r).Item("ServiceChargeVAT") - Total1

            Dim drNew As System.Data.DataRow
            drNew = dt.NewRow()

            ' SaleDate decides the row label. A date gives the day of month for the graph and a
            ' formatted date for the table. A number n gives "n - n+1", e.g. 14 becomes "14 - 15".
            ' A string holding both T= and C= is treated as a receipt key, and anything else is
            ' shown as is. The IndexOf checks use late binding on the Object value, which needs
            ' Option Strict Off.
            If IsDate(dtTable.Rows(r).Item("SaleDate")) Then
                drNew("Description") = Day(dtTable.Rows(r).Item("SaleDate"))
                ConvertDate = DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(r).Item("SaleDate")), "DateOnly")

            ElseIf IsNumeric(dtTable.Rows(r).Item("SaleDate")) Then
                Dim NewDay As Integer
                NewDay = dtTable.Rows(r).Item("SaleDate") + 1
                drNew("Description") = dtTable.Rows(r).Item("SaleDate").ToString & " - " & NewDay.ToString
                ConvertDate = dtTable.Rows(r).Item("SaleDate").ToString & " - " & NewDay.ToString
            Else
                If dtTable.Rows(r).Item("SaleDate").IndexOf("T=") >= 0 And dtTable.Rows(r).Item("SaleDate").IndexOf("C=") >= 0 Then

                    Header = ""
                    ' Header choice for the receipt number. DocType 37 always uses the row's own
                    ' DocumentTypeHeader, and so does any row when FrontSystemType is 1. Otherwise
                    ' DocType 35 uses the other-receipt header and everything else uses the
                    ' receipt header looked up above. A null row header leaves Header empty.
                    If dtTable.Rows(r).Item("DocType") = 37 Then
                        If Not IsDBNull(dtTable.Rows(r).Item("DocumentTypeHeader")) Then Header = dtTable.Rows(r).Item("DocumentTypeHeader")
                    Else
                        If dtPreference.Rows(0).Item("FrontSystemType") = 1 Then
                            If Not IsDBNull(dtTable.Rows(r).Item("DocumentTypeHeader")) Then Header = dtTable.Rows(r).Item("DocumentTypeHeader")
                        Else
                            If dtTable.Rows(r).Item("DocType") = 35 Then
                                Header = OtherREV
                            Else
                                Header = DocTypeHeader
                            End If
                        End If
                    End If

                    ' If any of the three receipt-number parts is null the label is "-", which
                    ' also suppresses the detail link below.
                    If IsDBNull(dtTable.Rows(r).Item("NewReceiptID")) Or IsDBNull(dtTable.Rows(r).Item("NewReceiptMonth")) Or IsDBNull(dtTable.Rows(r).Item("NewReceiptYear")) Then
                        Data = "-"

                    Else
                        Data = FormatDocNumber.GetReceiptHeader(Header, dtTable.Rows(r).Item("NewReceiptYear"), dtTable.Rows(r).Item("NewReceiptMonth"), dtTable.Rows(r).Item("NewReceiptID"))
                    End If
                    ' A non-null DocTypeHeader adds a second receipt number on a new line, built
                    ' from the FReceiptYear, FReceiptMonth and FReceiptID columns.
                    If Not IsDBNull(dtTable.Rows(r).Item("DocTypeHeader")) Then
                        FooterText = "<br>" & FormatDocNumber.GetReceiptHeader(dtTable.Rows(r).Item("DocTypeHeader"), dtTable.Rows(r).Item("FReceiptYear"), dtTable.Rows(r).Item("FReceiptMonth"), dtTable.Rows(r).Item("FReceiptID"))
                    Else
                        FooterText = ""
                    End If

                    ' A valid receipt number becomes a link that opens BillDetails2.aspx in a
                    ' popup, passing ShopID and the row's ComputerID and TransactionID. A receipt
                    ' row must therefore carry both ID columns.
                    If Data <> "-" Then
                        ConvertDate = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails2.aspx?ComputerID=" & dtTable.Rows(r).Item("ComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtTable.Rows(r).Item("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Data & "</a>" & BillPayHeader & FooterText


                    Else
                        ConvertDate = Data & BillPayHeader

                    End If

                    drNew("Description") = ConvertDate

                Else
                    drNew("Description") = dtTable.Rows(r).Item("SaleDate")
                    ConvertDate = dtTable.Rows(r).Item("SaleDate")
                End If
            End If

            ' The graph gets one point per dtTable row, voided receipts included, with the row
            ' grand total as its value.
            drNew("Value1") = PreviousTotal

            dt.Rows.Add(drNew)

            ' Only rows with TransactionStatusID 2 in receipt mode, or all rows in grouped mode,
            ' feed the running totals. TServiceChargeNVat collects grand total minus VAT. Other
            ' receipts are drawn in red with " (Voided)" appended to their label.
            If DisplayReceipt = True Then
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    Color = "smallText"

                    TRetailPrice = TRetailPrice + (dtTable.Rows(r).Item("RetailPrice") + dtTable.Rows(r).Item("TransactionExcludeVAT"))
                    TDiscount = TDiscount + Total1
                    TServiceCharge = TServiceCharge + (dtTable.Rows(r).Item("ServiceCharge") + dtTable.Rows(r).Item("ServiceChargeVAT"))
                    TServiceChargeVAT = TServiceChargeVAT + dtTable.Rows(r).Item("ServiceChargeVAT")
                    TServiceChargeNVat = TServiceChargeNVat + (PreviousTotal - dtTable.Rows(r).Item("TransactionVAT"))
                    TVAT = TVAT + dtTable.Rows(r).Item("TransactionVAT")
                    TGrandTotal = TGrandTotal + PreviousTotal
                    TTranVATable = TTranVATable + dtTable.Rows(r).Item("TransactionVATable")
                Else
                    Color = "smallRedText"
                    ConvertDate = ConvertDate & " (Voided)"
                End If


            Else
                Color = "smallText"
                TRetailPrice = TRetailPrice + (dtTable.Rows(r).Item("RetailPrice") + dtTable.Rows(r).Item("TransactionExcludeVAT"))
                TDiscount = TDiscount + Total1
                TServiceCharge = TServiceCharge + (dtTable.Rows(r).Item("ServiceCharge") + dtTable.Rows(r).Item("ServiceChargeVAT"))
                TServiceChargeVAT = TServiceChargeVAT + dtTable.Rows(r).Item("ServiceChargeVAT")
                TServiceChargeNVat = TServiceChargeNVat + (PreviousTotal - dtTable.Rows(r).Item("TransactionVAT"))
                TVAT = TVAT + dtTable.Rows(r).Item("TransactionVAT")
                TGrandTotal = TGrandTotal + PreviousTotal
                TTranVATable = TTranVATable + dtTable.Rows(r).Item("TransactionVATable")
            End If

            ' Cell order is: label, table name (receipt mode in restaurants), bill count (grouped
            ' mode), retail price, discount, service charge, grand total, VATable, VAT, and one
            ' cell per pay type. These are followed by paid total and difference, then the
            ' optional not-in-revenue, package, net and prepaid cells.
            InputData = InputData.Append("<tr bgColor=""white"">")
            InputData = InputData.Append("<td align=""left"" class=""" & Color & """>" & ConvertDate & "</td>")
            If DisplayReceipt And isRestaurant Then
                InputData = InputData.Append("<td align=""left"" class=""" & Color & """>" + dtTable.Rows(r).Item("TableName") + "</td>")
            End If
            If DisplayReceipt = False Then
                TTotalBill = TTotalBill + dtTable.Rows(r).Item("TotalBill")
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((dtTable.Rows(r).Item("TotalBill")), "##,##0") & "</td>")
            End If

            InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format(((dtTable.Rows(r).Item("RetailPrice")) + dtTable.Rows(r).Item("TransactionExcludeVAT")), "##,##0.00") & "</td>")
            InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((Total1), "##,##0.00") & "</td>")


            ' In the E layout the service charge is shown without its VAT. The VATable cell then
            ' shows TransactionVATable - TransactionVAT, e.g. 1070 - 70 = 1000.
            If VATtype = "V" Then InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((dtTable.Rows(r).Item("ServiceCharge") + dtTable.Rows(r).Item("ServiceChargeVAT")), "##,##0.00") & "</td>") Else InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((dtTable.Rows(r).Item("ServiceCharge")), "##,##0.00") & "</td>")
            InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((PreviousTotal), "##,##0.00") & "</td>")
            If VATtype = "V" Then
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((dtTable.Rows(r).Item("TransactionVATable")), "##,##0.00") & "</td>")
            Else
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((dtTable.Rows(r).Item("TransactionVATable") - dtTable.Rows(r).Item("TransactionVAT")), "##,##0.00") & "</td>")
            End If
            InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((dtTable.Rows(r).Item("TransactionVAT")), "##,##0.00") & "</td>")

            ' Per-row payment accumulators, reset for each row. LineTotalPay sums all matched
            ' payments, TotalPayDiscount sums their discounts, and SummaryReceiveCreditMoney sums
            ' the payments whose IsSale is not 1.
            LineTotalPay = 0
            SummaryReceiveCreditMoney = 0
            TotalPayDiscount = 0

            ' For each pay type in PayTypeList order, every PayTypeData row with the same
            ' PayTypeID and the same SaleDate text as this row adds a cell. A pay type with no
            ' match gets a "-" cell so the columns stay aligned. SaleDate is compared by ToString,
            ' so both tables must format the key identically.
            For EachType = 0 To PayTypeList.Rows.Count - 1
                displayDiscount = False

                For RowPayType = 0 To PayTypeData.Rows.Count - 1
                    If PayTypeData.Rows(RowPayType).Item("PayTypeID") = PayTypeList.Rows(EachType).Item("PayTypeID") And dtTable.Rows(r).Item("SaleDate").ToString = PayTypeData.Rows(RowPayType).Item("SaleDate").ToString Then

                        ' In grouped mode every matched payment goes into SummaryByPayType and
                        ' TotalPay. In receipt mode a voided receipt's payments still appear in
                        ' its cells and in LineTotalPay, but in red and left out of
                        ' SummaryByPayType and TotalPay.
                        If DisplayReceipt = False Then
                            Color = "smallText"
                            SummaryByPayType(EachType) = SummaryByPayType(EachType) + PayTypeData.Rows(RowPayType).Item("TotalPay")
                            SummarySecondByPayType(EachType) = SummarySecondByPayType(EachType) + PayTypeData.Rows(RowPayType).Item("TotalPayDiscount")
                            TotalPay = TotalPay + PayTypeData.Rows(RowPayType).Item("TotalPay")
                        Else
                            If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                                Color = "smallText"
                                SummaryByPayType(EachType) = SummaryByPayType(EachType) + PayTypeData.Rows(RowPayType).Item("TotalPay")
                                SummarySecondByPayType(EachType) = SummarySecondByPayType(EachType) + PayTypeData.Rows(RowPayType).Item("TotalPayDiscount")
                                TotalPay = TotalPay + PayTypeData.Rows(RowPayType).Item("TotalPay")
                            Else
                                Color = "smallRedText"
                            End If
                        End If


                        If PayTypeData.Rows(RowPayType).Item("IsSale") = 1 Then
                        Else
                            SummaryReceiveCreditMoney = SummaryReceiveCreditMoney + PayTypeData.Rows(RowPayType).Item("TotalPay")
                        End If

                        ' A payment with a positive discount is shown as "amount/discount", e.g.
                        ' "200.00/10.00". Otherwise only the amount is shown.
                        If PayTypeData.Rows(RowPayType).Item("TotalPayDiscount") > 0 Then
                            InputData = InputData.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & Color & """>" & Format((PayTypeData.Rows(RowPayType).Item("TotalPay")), "##,##0.00") & "/" & Format((PayTypeData.Rows(RowPayType).Item("TotalPayDiscount")), "##,##0.00") & "</td>")
                        Else
                            InputData = InputData.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & Color & """>" & Format((PayTypeData.Rows(RowPayType).Item("TotalPay")), "##,##0.00") & "</td>")
                        End If

                        TotalPayDiscount = TotalPayDiscount + PayTypeData.Rows(RowPayType).Item("TotalPayDiscount")
                        LineTotalPay = LineTotalPay + PayTypeData.Rows(RowPayType).Item("TotalPay")


                        displayDiscount = True
                    End If
                Next

                If displayDiscount = False Then
                    InputData = InputData.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">-</td>")
                End If
            Next

            InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((LineTotalPay), "##,##0.00") & "</td>")

            ' The difference cell shows paid minus grand total, e.g. 1100 paid against 1057 gives
            ' 43.00. It shows "-" when the two are equal, and for voided receipts in receipt mode.
            If (PreviousTotal <> LineTotalPay) Then
                If DisplayReceipt Then
                    If (dtTable.Rows(r).Item("TransactionStatusID") = 2) Then
                        InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((LineTotalPay - PreviousTotal), "##,##0.00") & "</td>")
                    Else
                        InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & "-" & "</td>")

                    End If
                Else
                    InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((LineTotalPay - PreviousTotal), "##,##0.00") & "</td>")
                End If
            Else
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & "-" & "</td>")

            End If


            ' Not-in-revenue amounts are shown in parentheses and summed per row into
            ' TNotInRevenue1 and per category into ArrNotInRevenue. The package cell sets
            ' TUsedPackageDiscount to this row's amount only; it stays 0 when the column is null.
            If isEnableNotInRevenue = True Then
                TNotInRevenue1 = 0
                TUsedPackageDiscount = 0

                For CateCol = 0 To dtNotInRevenue.Rows.Count - 1

                    If Not IsDBNull(dtTable.Rows(r).Item("TotalNotInRevenue" & dtNotInRevenue.Rows(CateCol).Item("NotInRevenueID").ToString)) Then
                        InputData = InputData.Append("<td align=""right"" class=""" & Color & """>(" & Format((dtTable.Rows(r).Item("TotalNotInRevenue" & dtNotInRevenue.Rows(CateCol).Item("NotInRevenueID").ToString)), "##,##0.00") & ")</td>")
                        TNotInRevenue1 = TNotInRevenue1 + dtTable.Rows(r).Item("TotalNotInRevenue" & dtNotInRevenue.Rows(CateCol).Item("NotInRevenueID").ToString)
                        ArrNotInRevenue(CateCol) = ArrNotInRevenue(CateCol) + dtTable.Rows(r).Item("TotalNotInRevenue" & dtNotInRevenue.Rows(CateCol).Item("NotInRevenueID").ToString)
                    Else
                        InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & "-" & "</td>")
                    End If

                Next CateCol

                If Not IsDBNull(dtTable.Rows(r).Item("TotalUsedPackage")) Then
                    InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((dtTable.Rows(r).Item("TotalUsedPackage")), "##,##0.00") & "</td>")
                    TUsedPackageDiscount = dtTable.Rows(r).Item("TotalUsedPackage")
                    TotalUsedPackageDiscount = TotalUsedPackageDiscount + dtTable.Rows(r).Item("TotalUsedPackage")
                Else
                    InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & "-" & "</td>")
                End If

            End If

            ' Net cell = paid - payment discounts - not-in-revenue + used package, e.g. 1100 - 10
            ' - 30 + 0 = 1060. When not-in-revenue is off, the last two terms stay 0.
            If ShowSummary = True Then
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((LineTotalPay - TotalPayDiscount - TNotInRevenue1 + TUsedPackageDiscount), "##,##0.00") & "</td>")
            End If

            ' Prepaid cells. The first shows the amount paid through pay types whose IsSale is not
            ' 1, in yellow, or "-" when not positive. The second shows the rest of the paid total,
            ' e.g. 1100 - 200 = 900.
            If ShowPrePaidSummary = True Then

                If SummaryReceiveCreditMoney > 0 Then
                    InputData = InputData.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & Color & """>" & Format((SummaryReceiveCreditMoney), "##,##0.00") & "</td>")
                Else
                    InputData = InputData.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & Color & """>" & "-" & "</td>")

                End If
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((LineTotalPay - SummaryReceiveCreditMoney), "##,##0.00") & "</td>")


            End If

            InputData = InputData.Append("</tr>")

        Next r

        ' Summary row, using the same column layout as the data rows and filled from the running
        ' totals. The label spans two columns when the TableName column is present.
        PayTypeTotal = 0

        InputData = InputData.Append("<tr bgColor=""#ebebeb"">")
        If DisplayReceipt And isRestaurant Then
            InputData = InputData.Append("<td align=""right"" colspan=""2"" class=""smallText"">" & "Summary" & "</td>")
        Else
            InputData = InputData.Append("<td align=""right"" class=""smallText"">" & "Summary" & "</td>")
        End If

        If DisplayReceipt = False Then InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TTotalBill), "##,##0") & "</td>")
        InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TRetailPrice), "##,##0.00") & "</td>")
        InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TDiscount), "##,##0.00") & "</td>")
        ' In the E layout the summary shows the service charge total minus its VAT, and the
        ' VATable total minus the VAT total, matching the per-row cells.
        If VATtype = "V" Then InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TServiceCharge), "##,##0.00") & "</td>") Else InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TServiceCharge - TServiceChargeVAT), "##,##0.00") & "</td>")
        InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TGrandTotal), "##,##0.00") & "</td>")
        If VATtype = "V" Then
            InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TTranVATable), "##,##0.00") & "</td>")
        Else
            InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TTranVATable - TVAT), "##,##0.00") & "</td>")
        End If
        InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TVAT), "##,##0.00") & "</td>")

        ' Per-pay-type totals. PayTypeTotal sums the totals of pay types whose IsSale is not 1,
        ' for the prepaid summary cell. TGrandTotalDiscount1 sums all payment discounts, for the
        ' net summary cell.
        For r = 0 To PayTypeList.Rows.Count - 1

            If PayTypeList.Rows(r).Item("IsSale") = 1 Then
                Color = "smallText"
            Else
                Color = "smallText"
                PayTypeTotal = PayTypeTotal + SummaryByPayType(r)
            End If
            TGrandTotalDiscount1 = TGrandTotalDiscount1 + SummarySecondByPayType(r)

            If SummarySecondByPayType(r) > 0 Then
                PayTypeDiscountBySale = "/" & Format((SummarySecondByPayType(r)), "##,##0.00")
            Else
                PayTypeDiscountBySale = ""
            End If
            ' Some totals link to detail popups. PayTypeID 7, or any ID of 10 or more with IsSale
            ' 1 and IsOtherReceipt 0, opens coupon_voucher.aspx. ID 2 opens the credit-card sale
            ' report, and 3, 5 and 9 open report_creditmoney.aspx with that ID. Dates pass through
            ' EncodeQueryValue so characters such as & or spaces do not break the query string.
            If PayTypeList.Rows(r).Item("PayTypeID") = 7 Or ((PayTypeList.Rows(r).Item("PayTypeID") >= 10) And (PayTypeList.Rows(r).Item("IsSale") = 1) And (PayTypeList.Rows(r).Item("IsOtherReceipt") = 0)) Then
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """><a class=""" & Color & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PayTypeList.Rows(r).Item("PayTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeQueryValue(StartDate) & "&EndDate=" & EncodeQueryValue(EndDate) & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format((SummaryByPayType(r)), "##,##0.00") & PayTypeDiscountBySale & "</a></td>")
            ElseIf PayTypeList.Rows(r).Item("PayTypeID") = 2 Then
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """><a class=""" & Color & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeQueryValue(StartDate) & "&EndDate=" & EncodeQueryValue(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format((SummaryByPayType(r)), "##,##0.00") & PayTypeDiscountBySale & "</a></td>")

            ElseIf PayTypeList.Rows(r).Item("PayTypeID") = 5 Then
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """><a class=""" & Color & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeQueryValue(StartDate) & "&EndDate=" & EncodeQueryValue(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format((SummaryByPayType(r)), "##,##0.00") & PayTypeDiscountBySale & "</a></td>")
            ElseIf PayTypeList.Rows(r).Item("PayTypeID") = 3 Then
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """><a class=""" & Color & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeQueryValue(StartDate) & "&EndDate=" & EncodeQueryValue(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format((SummaryByPayType(r)), "##,##0.00") & PayTypeDiscountBySale & "</a></td>")
            ElseIf PayTypeList.Rows(r).Item("PayTypeID") = 9 Then
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """><a class=""" & Color & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeQueryValue(StartDate) & "&EndDate=" & EncodeQueryValue(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format((SummaryByPayType(r)), "##,##0.00") & PayTypeDiscountBySale & "</a></td>")
            Else
                InputData = InputData.Append("<td align=""right"" class=""" & Color & """>" & Format((SummaryByPayType(r)), "##,##0.00") & PayTypeDiscountBySale & "</td>")
            End If

        Next

        InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TotalPay), "##,##0.00") & "</td>")

        ' Overall difference is total paid minus grand total. It shows "-" only when the two
        ' Double sums are exactly equal.
        If (TGrandTotal = TotalPay) Then
            InputData = InputData.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
        Else
            InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TotalPay - TGrandTotal), "##,##0.00") & "</td>")
        End If

        If isEnableNotInRevenue = True Then

            ' Category totals appear in parentheses when positive and are added into
            ' GrandNotInRevenue, with only the first category linking to
            ' report_packagesummary.aspx. Categories whose total is zero or negative show "-" and
            ' are left out of GrandNotInRevenue.
            For CateCol = 0 To dtNotInRevenue.Rows.Count - 1

                If ArrNotInRevenue(CateCol) > 0 Then

                    If (CateCol = 0) Then
                        InputData = InputData.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_packagesummary.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeQueryValue(StartDate) & "&EndDate=" & EncodeQueryValue(EndDate) & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">(" & Format((ArrNotInRevenue(CateCol)), "##,##0.00") & ")</a></td>")

                    Else
                        InputData = InputData.Append("<td align=""right"" class=""smallText"">(" & Format((ArrNotInRevenue(CateCol)), "##,##0.00") & ")</td>")
                    End If

                    GrandNotInRevenue = GrandNotInRevenue + ArrNotInRevenue(CateCol)

                Else
                    InputData = InputData.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
                End If

            Next CateCol

            ' The used-package total links to report_service_package.aspx when it is positive.
            If TotalUsedPackageDiscount > 0 Then
                InputData = InputData.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_service_package.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & EncodeQueryValue(StartDate) & "&EndDate=" & EncodeQueryValue(EndDate) & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format((TotalUsedPackageDiscount), "##,##0.00") & "</a></td>")
            Else
                InputData = InputData.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
            End If

        End If

        ' Overall net = total paid - payment discounts - not-in-revenue total + used-package
        ' total, mirroring the per-row net cell.
        If ShowSummary = True Then InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TotalPay - TGrandTotalDiscount1 - GrandNotInRevenue + TotalUsedPackageDiscount), "##,##0.00") & "</td>")

        If ShowPrePaidSummary = True Then
            If PayTypeTotal > 0 Then
                InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((PayTypeTotal), "##,##0.00") & "</td>")
            Else
                InputData = InputData.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
            End If

            ' Remainder after prepaid is TotalPay - PayTypeTotal, e.g. 5000 - 800 = 4200.
            InputData = InputData.Append("<td align=""right"" class=""smallText"">" & Format((TotalPay - PayTypeTotal), "##,##0.00") & "</td>")


        End If


        InputData = InputData.Append("</tr>")


        ' The returned markup starts with table rows and closes the table here, so it must follow
        ' an opening table tag and a header with the same column order.
        InputData = InputData.Append("</table>")

        ' Index 0 carries the total discount of all counted rows, which equals the sum of indexes
        ' 1 to 6 over those same rows.
        DiscountGroup(0) = TDiscount

        ' SaleReportSummary output is appended after the closing table tag. It receives the VAT
        ' total, the grand total and the discount breakdown gathered in the loop.
        InputData = InputData.Append(SaleReportSummary(RecordSummaryPercent, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, TVAT, TGrandTotal, TNetTotal, PaymentResult, PayByCreditMoney, DiscountGroup, True, False, objCnn))

        Return InputData.ToString
    End Function

    ''' <summary>
    ''' Percent-encodes a query-string value with Uri.EscapeDataString, e.g. "a b&amp;c" becomes
    ''' "a%20b%26c". Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function EncodeQueryValue(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Uri.EscapeDataString(Value)
    End Function


End Class
