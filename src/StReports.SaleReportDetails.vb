' Builds an HTML sale detail report by walking the rows of dtTable in order, one row per order
' line and payment pair. For each transaction it writes a header row, then one item row per order
' line. When the transaction changes, it writes a footer with summary, service charge, grand
' total, vatable, VAT, the buffered payment rows, promotion info and the staff who received or
' voided the receipt. Transaction totals are cleared at each header, while report-wide totals
' gather only status 2 receipts and feed a Total Summary table. Status 2 payments are also
' inserted into DummyPayment; when DisplaySummary is set, they are grouped by pay type, passed
' with the discount breakdown to SaleReportSummary, and the table is then dropped. Text taken from
' the rows passes through EncodeReportText before it enters the HTML.
Imports System.Text
Imports System.Data
Imports System.Math
Imports POSMySQL.POSControl

Partial Public Class StReports

    ''' <summary>
    ''' Returns the whole report as one HTML string built in the StringBuilder ct. Rows of one
    ''' transaction must sit next to each other in dtTable, because a transaction is closed as soon
    ''' as its TID or CID changes. A transaction split across the table would get two headers and
    ''' two footers. PayByCreditMoney, ViewOption, StartDate and EndDate are not read here; they are
    ''' passed on to SaleReportSummary only when DisplaySummary is true.
    ''' </summary>
    Public Function SaleReportDetails(ByVal LangID As Integer, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PayByCreditMoney As DataTable, ByVal DisplaySummary As Boolean, ByVal objCnn As Odbc.OdbcConnection, Optional ByVal OutletName As String = "") As String
        Dim DocHeader As String
        Dim BGColorDT As String
        Dim PayDetailID, ComputerID, TransactionID As String
        Dim count, ItemNumber As Integer
        Dim ReceiptID As String
        Dim DiscountGroup() As Double
        Dim NumRec2 As Integer
        Dim RecDate As Date
        Dim ShopTransactionID, ShopComputerID, ShopOrderID As Integer
        Dim ProductSalePrice, SalePriceVAT As Double
        Dim SalePriceDesc As String
        Dim SummaryTotal As Double
        Dim i As Integer
        Dim dtt As DataTable
        Dim dtt2 As DataTable
        Dim objCat As CCategory
        Dim objPrefer As CPreferences
        Dim TotalTransactionPrice As Double
        Dim TotalTransactionDiscount As Double
        Dim TotalTransactionOtherDiscount As Double
        Dim TotalBeforeVAT As Double
        Dim TotalTransactionVAT As Double
        Dim GrandTotalTransactionAmount As Double
        Dim TotalOrderAmount As Double
        Dim SumTotalPrice As Double
        Dim SumTotalDiscount As Double
        Dim SumTotalSale As Double
        Dim SumTotalVAT As Double
        Dim SumTotalVatable As Double
        Dim SumPriceBeforeVAT As Double
        Dim SumProductVAT As Double
        Dim SumProductPrice As Double
        Dim SumProductDiscount As Double
        Dim VoidSumTotalDiscount As Double
        Dim VoidSumTotalSale As Double
        Dim VoidSumTotalVAT As Double
        Dim VoidSumTotalVatable As Double
        Dim VoidTotalBeforeVAT As Double
        Dim VoidTotalServiceCharge As Double
        Dim VoidTotalServiceChargeVAT As Double
        Dim VoidTotalTransactionDiscount As Double
        Dim VatType As String
        Dim ProductVatType As String
        Dim ClassDT As String
        Dim ReceiptHeader As String
        Dim ReceiptNumber As String
        Dim objPaidBy, objPaidByCurrent As String
        Dim ct As StringBuilder = New StringBuilder
        Dim strPaidBy As String
        Dim ProductPrice As Double
        Dim ProductDiscount As Double
        Dim dt As DataTable
        Dim DocHeaderTaxInvoice As String
        Dim PayDetailIDList, ComputerIDList, TransactionIDList As String
        Dim dtt3 As DataTable
        Dim objInsert As String
        Dim PaidByHtml As String
        Dim TransactionName As String
        Dim dtNew2 As DataTable
        Dim DtSummaryShop As DataTable
        Dim dtNew3 As DataTable
        Dim receiptDocHeader As String
        Dim htmlText As String

        ' Total* and GrandTotalTransactionAmount belong to the current transaction and are cleared
        ' at each header. The Sum* and Void* totals run across the whole report. The Void* totals
        ' take amounts only from rows whose TransactionStatusID is 2, and they feed the Total
        ' Summary table and SaleReportSummary.
        TotalTransactionPrice = 0
        TotalTransactionDiscount = 0
        TotalTransactionOtherDiscount = 0
        TotalBeforeVAT = 0
        TotalTransactionVAT = 0
        GrandTotalTransactionAmount = 0
        SumTotalPrice = 0
        SumTotalDiscount = 0
        SumTotalSale = 0
        SumPriceBeforeVAT = 0
        SumProductVAT = 0
        SumTotalVatable = 0
        SumTotalVAT = 0
        TotalOrderAmount = 0
        SumProductPrice = 0
        SumProductDiscount = 0
        VoidSumTotalDiscount = 0
        VoidTotalBeforeVAT = 0
        VoidSumTotalVAT = 0
        VoidSumTotalSale = 0
        VoidTotalServiceCharge = 0
        VoidTotalServiceChargeVAT = 0
        VoidSumTotalVatable = 0
        ' Eight zeroed slots, 0 to 7. Slots 1 to 6 collect status 2 discounts by kind: 1 price
        ' promotion, 2 member, 3 staff, 4 coupon, 5 voucher, and 6 the other three kinds. Slot 0
        ' is filled with the overall discount just before the summary call.
        ReDim DiscountGroup(7)
        ProductPrice = 0

        BGColorDT = GrayBGColor
        objCat = New CCategory
        objPrefer = New CPreferences
        ' Row 0 of the property info is read later for FrontSystemType. That value decides whether
        ' a receipt prefix comes from the data row itself or from the document type lookups below.
        dt = objPrefer.PropertyInfo(1, objCnn)
        ' Header of document type 8, used as the default receipt prefix. If the lookup has no row
        ' or a null header, DocHeader stays unassigned and GetReceiptHeader receives Nothing for
        ' such receipts.
        dtt2 = objCat.GetDocType(1, 0, 8, LangID, objCnn)
        If dtt2.Rows.Count > 0 Then
            If Not IsDBNull(dtt2.Rows(0).Item("DocumentTypeHeader")) Then
                DocHeader = dtt2.Rows(0).Item("DocumentTypeHeader")
            End If
        End If
        ' Header for DocType 35 receipts. It stays empty when this document type has no row or header.
        Dim dt4 As DataTable = objCat.GetDocType(1, 0, 35, LangID, objCnn)
        Dim StrOtherReceipt As String = ""
        If dt4.Rows.Count > 0 Then
            If Not IsDBNull(dt4.Rows(0).Item("DocumentTypeHeader")) Then
                StrOtherReceipt = dt4.Rows(0).Item("DocumentTypeHeader")
            End If
        End If
        ' Any ShopID of zero or below falls back to 1. IsNumeric is always true for an Integer
        ' argument, so only the range check decides.
        If Not IsNumeric(ShopID) Or ShopID <= 0 Then
            ShopID = 1
        End If

        ' Row 0 is read without a row count check, so a ProductLevel row must exist for the
        ' resulting ShopID or the next line throws. DisplayReceiptVATableType 2 sets "E", which
        ' switches the money columns and totals to VAT-exclusive figures. Any other value keeps
        ' "V", the VAT-inclusive figures.
        DtSummaryShop = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        VatType = "V"
        If DtSummaryShop.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
            'Exclude VAT
            VatType = "E"
        End If

        ' Comma-delimited lists of the payment keys already written for the current transaction.
        ' The leading and trailing commas make a search for ",1," match a whole entry, so ID 1 is
        ' not found inside ",12,".
        PayDetailIDList = ","
        ComputerIDList = ","
        TransactionIDList = ","
        ' Header of document type 11, used for full tax invoice numbers. When it is empty, the
        ' per-transaction lookup in the full tax invoice table is skipped.
        dtNew3 = objDB.List("SELECT * FROM DocumentType WHERE DocumentTypeID=11 AND LangID=" & LangID.ToString, objCnn)
        If dtNew3.Rows.Count > 0 Then
            If Not IsDBNull(dtNew3.Rows(0).Item("DocumentTypeHeader")) Then
                receiptDocHeader = dtNew3.Rows(0).Item("DocumentTypeHeader")
            Else
                receiptDocHeader = ""
            End If
        Else
            receiptDocHeader = ""
        End If

        ' The previous row's keys, held in ShopTransactionID, ShopComputerID and ShopOrderID,
        ' decide what each row adds. A new TID/CID pair closes the previous transaction and opens
        ' a new one. A new OID within the same pair adds an item row. A repeat of all three keys
        ' adds only a possible payment line. For example, rows (T5,C1,O1,pay A), (T5,C1,O1,pay B)
        ' and (T5,C1,O2,pay A) give two item rows and two payment rows. The keys start at 0 before
        ' the first row.
        For count = 0 To dtTable.Rows.Count - 1
            If Not (ShopTransactionID = dtTable.Rows(count).Item("TID") And _
                    ShopComputerID = dtTable.Rows(count).Item("CID") And _
                    ShopOrderID = dtTable.Rows(count).Item("OID")) Then

                If Not (ShopTransactionID = dtTable.Rows(count).Item("TID") And _
                        ShopComputerID = dtTable.Rows(count).Item("CID")) Then

                    ' The first row has no earlier transaction to close. Every footer value below
                    ' reads Rows(count - 1), the last row of the closing transaction. So
                    ' transaction-level columns such as ServiceCharge, TransactionVAT,
                    ' TransactionVatable, promotions and staff names are taken from that one row.
                    If Not count = 0 Then
                        ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
                        ' The Summary row is written before any service charge is added, so it
                        ' covers the item lines only. The Grand Total row further down includes
                        ' the charge. Its class is whatever the last item or payment row left in
                        ' ClassDT.
                        ct.Append("<td colspan=""4"" align=""right"" class=""" & ClassDT & """>Summary</td>")
                        ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalOrderAmount, "##,##0.00") & "</td>")
                        If VatType = "V" Then
                            'Include VAT
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalTransactionPrice, "##,##0.00") & "</td>") 'Without Discount
                            ' The discount column adds the per-line discount kinds to the
                            ' retail-minus-price reductions gathered for this transaction. It is
                            ' the same figure in both VAT modes.
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalTransactionOtherDiscount + TotalTransactionDiscount, "##,##0.00") & "</td>")
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(GrandTotalTransactionAmount, "##,##0.00") & "</td>") 'After Discount
                        Else
                            'Exclude VAT
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalTransactionPrice - TotalTransactionVAT, "##,##0.00") & "</td>") 'Without Discount
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalTransactionOtherDiscount + TotalTransactionDiscount, "##,##0.00") & "</td>")
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalBeforeVAT, "##,##0.00") & "</td>") 'After Discount
                        End If
                        ct.Append("<td></td></tr>") '<td></td></tr>

                        ' Add Service charge
                        If dtTable.Rows(count - 1).Item("ServiceCharge") > 0 Then
                            ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
                            ct.Append("<td colspan=""7"" align=""right"" class=""" & ClassDT & """>Service Charge</td>")
                            If VatType = "V" Then
                                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"), "##,##0.00") & "</td>")
                            Else
                                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count - 1).Item("ServiceCharge"), "##,##0.00") & "</td>")
                            End If
                            ct.Append("<td align=""center"" class=""" & ClassDT & """>" & VatType & "</td></tr>")

                            ' Only a status 2 receipt adds its service charge to the totals.
                            If dtTable.Rows(count - 1).Item("TransactionStatusID") = 2 Then
                                ' With TransactionVAT 0, the gross charge (charge plus its VAT)
                                ' goes only into the grand, sale and service charge totals.
                                ' Otherwise the net charge also goes to TotalBeforeVAT and its VAT
                                ' to TotalTransactionVAT. For example, a charge of 10.00 with VAT
                                ' 0.70 on a taxed receipt adds 10.00 before VAT, 0.70 VAT and
                                ' 10.70 to the grand total.
                                If dtTable.Rows(count - 1).Item("TransactionVAT") = 0 Then
                                    GrandTotalTransactionAmount = GrandTotalTransactionAmount + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))
                                    VoidSumTotalSale = VoidSumTotalSale + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))
                                    VoidTotalServiceCharge = VoidTotalServiceCharge + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))
                                    VoidTotalServiceChargeVAT = VoidTotalServiceChargeVAT + dtTable.Rows(count - 1).Item("ServiceChargeVAT")
                                Else
                                    TotalBeforeVAT = TotalBeforeVAT + dtTable.Rows(count - 1).Item("ServiceCharge")
                                    TotalTransactionVAT = TotalTransactionVAT + dtTable.Rows(count - 1).Item("ServiceChargeVAT")
                                    GrandTotalTransactionAmount = GrandTotalTransactionAmount + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))

                                    VoidTotalBeforeVAT = VoidTotalBeforeVAT + dtTable.Rows(count - 1).Item("ServiceCharge")
                                    VoidSumTotalVAT = VoidSumTotalVAT + dtTable.Rows(count - 1).Item("ServiceChargeVAT")
                                    VoidSumTotalSale = VoidSumTotalSale + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))
                                    VoidTotalServiceCharge = VoidTotalServiceCharge + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))
                                    VoidTotalServiceChargeVAT = VoidTotalServiceChargeVAT + dtTable.Rows(count - 1).Item("ServiceChargeVAT")
                                End If
                            End If
                        End If

                        ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
                        ct.Append("<td colspan=""7"" align=""right"" class=""" & ClassDT & """>Grand Total</td>") 'Grand Total

                        ' The Grand Total is the VAT-inclusive sum in "V" mode and the before-VAT
                        ' sum in "E" mode. For status 2 receipts, both already include the service
                        ' charge added just above.
                        If VatType = "V" Then
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(GrandTotalTransactionAmount, "##,##0.00") & "</td>")
                        Else
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalBeforeVAT, "##,##0.00") & "</td>")
                        End If
                        ct.Append("<td></td></tr>") '<td></td></tr>

                        ' Vatable is a transaction-level column, so it is added once here, per
                        ' closed transaction, rather than per item row.
                        If dtTable.Rows(count - 1).Item("TransactionStatusID") = 2 Then
                            VoidSumTotalVatable = VoidSumTotalVatable + dtTable.Rows(count - 1).Item("TransactionVatable")
                        End If

                        ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
                        ct.Append("<td colspan=""6"" align=""right"" class=""text""></td>")
                        ct.Append("<td colspan=""3"" align=""left"" class=""text""><hr size=""0""></td>")
                        ct.Append("</tr>")

                        ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
                        ct.Append("<td colspan=""7"" align=""right"" class=""" & ClassDT & """>Vatable</td>") 'Vatable
                        ' In "E" mode the vatable figure drops the transaction VAT. For example, a
                        ' vatable 107.00 with VAT 7.00 shows 100.00.
                        If VatType = "V" Then
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count - 1).Item("TransactionVatable"), "##,##0.00") & "</td>")
                        Else
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count - 1).Item("TransactionVatable") - dtTable.Rows(count - 1).Item("TransactionVAT"), "##,##0.00") & "</td>")
                        End If
                        ct.Append("<td align=""center"" class=""" & ClassDT & """>" & VatType & "</td></tr>")


                        ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
                        ct.Append("<td colspan=""7"" align=""right"" class=""" & ClassDT & """>VAT</td>") 'VAT amount
                        ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count - 1).Item("TransactionVAT"), "##,##0.00") & "</td>")
                        ct.Append("<td></td></tr>") '<td></td></tr>


                        ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
                        ct.Append("<td colspan=""6"" align=""right"" class=""text""></td>")
                        ct.Append("<td colspan=""3"" align=""left"" class=""text""><hr size=""0""></td>")
                        ct.Append("</tr>")

                        ' Payment rows were collected in PaidByHtml while this transaction's rows
                        ' were read. They are written here, below the VAT row.
                        ct.Append(PaidByHtml)

                        strPaidBy = ""
                        ' Promotion info is gathered only when the transaction has a non-zero
                        ' other-discount total. It lists the member promotion, then the staff
                        ' promotion, then the vouchers and coupons paid for the transaction.
                        ' Groups are separated by <br>, and vouchers by commas.
                        If TotalTransactionOtherDiscount <> 0 Then
                            If Not IsDBNull(dtTable.Rows(count - 1).Item("MemberPromotion")) Then
                                strPaidBy = strPaidBy + (EncodeReportText(dtTable.Rows(count - 1).Item("MemberPromotion")) & " (" & EncodeReportText(dtTable.Rows(count - 1).Item("MemberName")) & ")")
                            End If
                            If Not IsDBNull(dtTable.Rows(count - 1).Item("StaffPromotion")) Then
                                If Trim(strPaidBy) <> "" Then
                                    strPaidBy = strPaidBy + "<br>"
                                End If
                                strPaidBy = strPaidBy + (EncodeReportText(dtTable.Rows(count - 1).Item("StaffPromotion")) & " (" & EncodeReportText(dtTable.Rows(count - 1).Item("StaffDiscountName")) & ")")
                            End If
                            ' ShopTransactionID and ShopComputerID still hold the previous row's
                            ' keys at this point, because they are updated only at the end of the
                            ' loop body. So this query targets the transaction being closed, not
                            ' the one starting.
                            dtt3 = objDB.List("select a.*,b.VoucherHeader,b.TypeID,c.PromotionPriceName from PayByVoucher a, voucherdetail b, PromotionPriceGroup c where a.VoucherTypeID=b.VoucherTypeID AND a.PriceGroupID=c.PriceGroupID AND a.TransactionID=" & ShopTransactionID.ToString & " AND a.ComputerID=" & ShopComputerID.ToString, objCnn)
                            If dtt3.Rows.Count > 0 Then
                                If Trim(strPaidBy) <> "" Then
                                    strPaidBy = strPaidBy + "<br>"
                                End If
                                For i = 0 To dtt3.Rows.Count - 1
                                    ' Adding 1000000 and keeping the right six characters pads the
                                    ' ID with zeros: VoucherID 42 gives 1000042 and then "000042".
                                    ' An ID of a million or more keeps only its last six digits,
                                    ' so 1234567 gives 2234567 and "234567".
                                    NumRec2 = dtt3.Rows(i).Item("VoucherID") + 1000000
                                    ReceiptID = EncodeReportText(dtt3.Rows(i).Item("VoucherHeader")) & "/" & Right(NumRec2.ToString, 6)
                                    If i > 0 Then
                                        strPaidBy = strPaidBy + ","
                                    End If
                                    ' TypeID 4 is labelled as a coupon; every other TypeID is
                                    ' labelled as a voucher.
                                    If dtt3.Rows(i).Item("TypeID") = 4 Then
                                        strPaidBy = strPaidBy + (EncodeReportText(dtt3.Rows(i).Item("PromotionPriceName")) & " (Coupon " & ReceiptID & ")")
                                    Else
                                        strPaidBy = strPaidBy + (EncodeReportText(dtt3.Rows(i).Item("PromotionPriceName")) & " (Voucher " & ReceiptID & ")")
                                    End If
                                Next
                            End If
                        End If
                        ' The promotion row is written only when at least one of the three sources
                        ' produced text.
                        If Trim(strPaidBy) <> "" Then
                            ct.Append("<tr bgColor=""" & BGColorDT & """><td></td>") '<tr>
                            ct.Append("<td colspan=""10"" align=""left"" class=""" & ClassDT & """> Promotion Info: " + strPaidBy + "</td></tr>")
                        End If

                        ' The received and voided line is appended even when both names are null,
                        ' which leaves an empty row under the transaction.
                        objPaidBy = ""
                        If Not IsDBNull(dtTable.Rows(count - 1).Item("ReceivedBy")) Then
                            objPaidBy = objPaidBy & "Received By " & EncodeReportText(Trim(dtTable.Rows(count - 1).Item("ReceivedBy")))
                        End If
                        If Not IsDBNull(dtTable.Rows(count - 1).Item("VoidedBy")) Then
                            objPaidBy = objPaidBy & " : Voided By " & EncodeReportText(Trim(dtTable.Rows(count - 1).Item("VoidedBy")))
                        End If
                        ct.Append("<tr bgColor=""" & BGColorDT & """><td></td>") '<tr>
                        ct.Append("<td colspan=""10"" align=""left"" class=""" & ClassDT & """>" + objPaidBy + "</td></tr>")

                        ' Report-wide running sums, added once for each transaction closed inside
                        ' the loop. Each takes the transaction value named on its line, as
                        ' assigned here.
                        SumTotalPrice = SumTotalPrice + TotalTransactionPrice
                        SumTotalDiscount = SumTotalDiscount + TotalTransactionDiscount
                        SumTotalSale = SumTotalSale + TotalTransactionOtherDiscount
                        SumTotalVAT = SumTotalVAT + dtTable.Rows(count - 1).Item("ServiceCharge")
                        SumTotalVatable = SumTotalVatable + GrandTotalTransactionAmount
                        SumPriceBeforeVAT = SumPriceBeforeVAT + TotalBeforeVAT
                        SumProductVAT = SumProductVAT + TotalTransactionVAT

                    End If

                    If BGColorDT = "white" Then
                        BGColorDT = "white"
                    Else
                        BGColorDT = "white"
                    End If

                    ' Class for the transaction header: status 2 gets normal text, any other
                    ' status red text.
                    If dtTable.Rows(count).Item("TransactionStatusID") = 2 Then
                        ClassDT = "smallText"
                    Else
                        ClassDT = "smallRedText"
                    End If

                    ReceiptHeader = ""
                    ' Receipt prefix choice. DocType 37 uses the row's own DocumentTypeHeader.
                    ' Otherwise FrontSystemType 1 also uses the row's header. In the remaining
                    ' cases, DocType 35 uses the type 35 header and anything else the type 8
                    ' header. A null row header leaves the prefix "".
                    If dtTable.Rows(count).Item("DocType") = 37 Then
                        If Not IsDBNull(dtTable.Rows(count).Item("DocumentTypeHeader")) Then
                            ReceiptHeader = dtTable.Rows(count).Item("DocumentTypeHeader")
                        End If
                    Else
                        If dt.Rows(0).Item("FrontSystemType") = 1 Then
                            If Not IsDBNull(dtTable.Rows(count).Item("DocumentTypeHeader")) Then
                                ReceiptHeader = dtTable.Rows(count).Item("DocumentTypeHeader")
                            End If
                        Else
                            If dtTable.Rows(count).Item("DocType") = 35 Then
                                ReceiptHeader = StrOtherReceipt
                            Else
                                ReceiptHeader = DocHeader
                            End If
                        End If
                    End If

                    ' A receipt with any of its three number parts null shows "-" instead of a
                    ' formatted number.
                    If IsDBNull(dtTable.Rows(count).Item("NewReceiptID")) Or IsDBNull(dtTable.Rows(count).Item("NewReceiptMonth")) Or IsDBNull(dtTable.Rows(count).Item("NewReceiptYear")) Then
                        ReceiptNumber = "-"
                    Else
                        ReceiptNumber = FormatDocNumber.GetReceiptHeader(ReceiptHeader, dtTable.Rows(count).Item("NewReceiptYear"), dtTable.Rows(count).Item("NewReceiptMonth"), dtTable.Rows(count).Item("NewReceiptID"))
                    End If

                    If receiptDocHeader <> "" Then
                        ' OutletName is appended to the table name, so the default "" reads the
                        ' full tax invoice table without a suffix. Only the first matching row is
                        ' used. It gives a tax invoice number shown in parentheses after the
                        ' receipt number.
                        dtNew2 = objDB.List("select * from ordertransactionfulltaxinvoice" & OutletName & " a where a.TransactionID=" & dtTable.Rows(count).Item("TransactionID").ToString & " AND a.ComputerID=" & dtTable.Rows(count).Item("ComputerID").ToString, objCnn)
                        If dtNew2.Rows.Count > 0 Then
                            DocHeaderTaxInvoice = " (" & FormatDocNumber.GetReceiptHeader(receiptDocHeader, dtNew2.Rows(0).Item("ReceiptYear"), dtNew2.Rows(0).Item("ReceiptMonth"), dtNew2.Rows(0).Item("ReceiptID")) & ") "
                        Else
                            DocHeaderTaxInvoice = ""
                        End If
                    Else
                        DocHeaderTaxInvoice = ""
                    End If

                    ' A separator line goes between transactions, never above the first one.
                    If Not count = 0 Then
                        ct.Append("<tr><td colspan=""11"" height=""15""><hr size=""0""></td></tr>")
                    End If

                    ' A member name takes priority over the customer name stored on the
                    ' transaction; with neither, the name cell stays empty.
                    If Not IsDBNull(dtTable.Rows(count).Item("MemberName")) Then
                        TransactionName = " Member's Name: " & EncodeReportText(dtTable.Rows(count).Item("MemberName"))
                    ElseIf Not IsDBNull(dtTable.Rows(count).Item("TransactionName")) Then
                        TransactionName = " Customer's Name: " & EncodeReportText(dtTable.Rows(count).Item("TransactionName"))
                    Else
                        TransactionName = ""
                    End If

                    ' The header row spans 11 columns: an empty cell, then the receipt number with
                    ' its optional tax invoice number and paid time over 4 columns, then the name
                    ' over 5, then an empty cell.
                    ct.Append("<tr bgColor=""" & BGColorDT & """><td></td><td colspan=""4"" class=""" & ClassDT & """>" & ReceiptNumber & DocHeaderTaxInvoice & " : " & DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(count).Item("PaidTime")), "DateAndTime") & "</td><td colspan=""5"" align=""right"" class=""" & ClassDT & """>" & TransactionName & "</td><td></td></tr>")

                    ' Per-transaction state is cleared only after the previous footer has used it.
                    ' Clearing the key lists and PaidByHtml here lets the same payment keys be
                    ' written again under a new transaction.
                    ItemNumber = 1
                    TotalTransactionDiscount = 0
                    TotalTransactionOtherDiscount = 0
                    TotalBeforeVAT = 0
                    TotalTransactionVAT = 0
                    GrandTotalTransactionAmount = 0
                    TotalOrderAmount = 0
                    TotalTransactionPrice = 0
                    PayDetailIDList = ","
                    ComputerIDList = ","
                    TransactionIDList = ","
                    PaidByHtml = ""
                End If

                ' Class for item rows. A line on a status 2 receipt is red only when its
                ' OrderStatusID is 3. Every line on a receipt with another status is red.
                If dtTable.Rows(count).Item("TransactionStatusID") = 2 Then
                    If dtTable.Rows(count).Item("OrderStatusID") = 3 Then
                        ClassDT = "smallRedText"
                    Else
                        ClassDT = "smallText"
                    End If
                Else
                    ClassDT = "smallRedText"
                End If

                ct.Append("<tr bgColor=""" & BGColorDT & """>")

                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & ItemNumber.ToString & ")</td>")

                If Not IsDBNull(dtTable.Rows(count).Item("ProductCode")) Then
                    ct.Append("<td align=""left"" class=""" & ClassDT & """>" & EncodeReportText(dtTable.Rows(count).Item("ProductCode")) & "</td>")
                Else
                    ct.Append("<td align=""left"" class=""" & ClassDT & """>" & "-</td>")
                End If

                ' Rows with a negative ProductSettype get a "**" marker and show zero prices.
                ' OrderStatusID 3 adds " (Voided)". Both markers appear only when ProductName is
                ' present, not on the OtherFoodName fallback.
                If dtTable.Rows(count).Item("ProductSettype") < 0 Then
                    SalePriceDesc = "**"
                Else
                    SalePriceDesc = ""
                End If
                If dtTable.Rows(count).Item("OrderStatusID") = 3 Then
                    SalePriceDesc = SalePriceDesc & " (Voided)"
                End If
                If Not IsDBNull(dtTable.Rows(count).Item("ProductName")) Then
                    ct.Append("<td align=""left"" class=""" & ClassDT & """>" & EncodeReportText(dtTable.Rows(count).Item("ProductName")) & SalePriceDesc & "</td>")
                Else
                    If Not IsDBNull(dtTable.Rows(count).Item("OtherFoodName")) Then
                        ct.Append("<td align=""left"" class=""" & ClassDT & """>" & EncodeReportText(dtTable.Rows(count).Item("OtherFoodName")) & "</td>")
                    Else
                        ct.Append("<td align=""left"" class=""" & ClassDT & """>" & "-</td>")
                    End If
                End If

                ' The quantity counts toward TotalOrderAmount whenever RetailPrice and Amount are
                ' both present, including "**" rows. The price totals skip those rows. Without
                ' both fields, the row shows three zero cells and adds nothing.
                If Not IsDBNull(dtTable.Rows(count).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(count).Item("Amount")) Then
                    TotalOrderAmount = TotalOrderAmount + dtTable.Rows(count).Item("Amount")

                    If dtTable.Rows(count).Item("ProductSettype") < 0 Then
                        ProductPrice = 0

                        ct.Append("<td align=""right"" class=""" & ClassDT & """>" & "0.00</td>")
                        ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count).Item("Amount"), "##,##0.0") & "</td>") 'Quantity
                        ct.Append("<td align=""right"" class=""" & ClassDT & """>" & "0.00</td>")

                    Else
                        ' VATType 2 prices exclude VAT, so ProductVAT is added to build the price
                        ' used in "V" mode and in TotalTransactionPrice. For example, RetailPrice
                        ' 100.00, ProductVAT 7.00 and Amount 2 show 107.00 and 214.00. In "E" mode
                        ' the cells show the bare RetailPrice instead.
                        If dtTable.Rows(count).Item("VATType") = 2 Then
                            If Not IsDBNull(dtTable.Rows(count).Item("ProductVAT")) Then
                                'Exclude VAT
                                ProductPrice = dtTable.Rows(count).Item("RetailPrice") + dtTable.Rows(count).Item("ProductVAT")
                            Else
                                'Exclude VAT
                                ProductPrice = dtTable.Rows(count).Item("RetailPrice")
                            End If
                        Else
                            ProductPrice = dtTable.Rows(count).Item("RetailPrice")
                        End If

                        If VatType = "V" Then
                            'Include VAT
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(ProductPrice, "##,##0.00") & "</td>")
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count).Item("Amount"), "##,##0.0") & "</td>") 'Quantity
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(ProductPrice * dtTable.Rows(count).Item("Amount"), "##,##0.00") & "</td>")
                        Else
                            'Exclude VAT
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count).Item("RetailPrice"), "##,##0.00") & "</td>")
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count).Item("Amount"), "##,##0.0") & "</td>") 'Quantity
                            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count).Item("RetailPrice") * dtTable.Rows(count).Item("Amount"), "##,##0.00") & "</td>")
                        End If

                        ' TotalTransactionPrice takes every line, whatever its status.
                        ' SumProductPrice takes only status 2 lines and feeds the Total Summary
                        ' table.
                        TotalTransactionPrice = TotalTransactionPrice + ProductPrice * dtTable.Rows(count).Item("Amount")
                        If dtTable.Rows(count).Item("TransactionStatusID") = 2 Then
                            SumProductPrice = SumProductPrice + ProductPrice * dtTable.Rows(count).Item("Amount")
                        End If
                    End If
                Else
                    ct.Append("<td align=""right"" class=""" & ClassDT & """>" & "0.00</td>")
                    ct.Append("<td align=""right"" class=""" & ClassDT & """>" & "0.00</td>")
                    ct.Append("<td align=""right"" class=""" & ClassDT & """>" & "0.00</td>")
                End If

                ProductSalePrice = 0
                ' The retail-minus-price difference is the line's price reduction. For example,
                ' RetailPrice 100.00 and Price 90.00 add 10.00 to the transaction discount. "**"
                ' rows add nothing.
                If Not IsDBNull(dtTable.Rows(count).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(count).Item("Price")) Then
                    If dtTable.Rows(count).Item("ProductSettype") < 0 Then
                    Else
                        ProductSalePrice = dtTable.Rows(count).Item("RetailPrice") - dtTable.Rows(count).Item("Price")
                        TotalTransactionDiscount = TotalTransactionDiscount + (dtTable.Rows(count).Item("RetailPrice") - dtTable.Rows(count).Item("Price"))

                        If dtTable.Rows(count).Item("TransactionStatusID") = 2 Then
                            SumProductDiscount = SumProductDiscount + (dtTable.Rows(count).Item("RetailPrice") - dtTable.Rows(count).Item("Price"))
                        End If
                    End If
                Else
                End If
                ProductDiscount = 0
                ' On status 2 receipts, each discount kind is also added to its DiscountGroup slot
                ' and the line total to VoidSumTotalDiscount. Other receipts only sum the kinds
                ' for the discount cell and the transaction footer. Null columns are skipped, so a
                ' line with no discounts gets 0.
                If dtTable.Rows(count).Item("TransactionStatusID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(count).Item("MemberDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("MemberDiscount")
                        DiscountGroup(2) = DiscountGroup(2) + dtTable.Rows(count).Item("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("StaffDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("StaffDiscount")
                        DiscountGroup(3) = DiscountGroup(3) + dtTable.Rows(count).Item("StaffDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("CouponDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("CouponDiscount")
                        DiscountGroup(4) = DiscountGroup(4) + dtTable.Rows(count).Item("CouponDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("OPercentDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("OPercentDiscount")
                        DiscountGroup(6) = DiscountGroup(6) + dtTable.Rows(count).Item("OPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("EachProductOtherDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("EachProductOtherDiscount")
                        DiscountGroup(6) = DiscountGroup(6) + dtTable.Rows(count).Item("EachProductOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("VoucherDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("VoucherDiscount")
                        DiscountGroup(5) = DiscountGroup(5) + dtTable.Rows(count).Item("VoucherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("CompensateOtherDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("CompensateOtherDiscount")
                        DiscountGroup(6) = DiscountGroup(6) + dtTable.Rows(count).Item("CompensateOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("PricePromotionDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("PricePromotionDiscount")
                        DiscountGroup(1) = DiscountGroup(1) + dtTable.Rows(count).Item("PricePromotionDiscount")
                    End If

                    TotalTransactionOtherDiscount = TotalTransactionOtherDiscount + ProductDiscount
                    VoidSumTotalDiscount = VoidSumTotalDiscount + ProductDiscount
                Else
                    If Not IsDBNull(dtTable.Rows(count).Item("MemberDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("MemberDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("StaffDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("StaffDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("CouponDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("CouponDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("OPercentDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("OPercentDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("EachProductOtherDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("EachProductOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("VoucherDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("VoucherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("CompensateOtherDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("CompensateOtherDiscount")
                    End If
                    If Not IsDBNull(dtTable.Rows(count).Item("PricePromotionDiscount")) Then
                        ProductDiscount = ProductDiscount + dtTable.Rows(count).Item("PricePromotionDiscount")
                    End If
                    TotalTransactionOtherDiscount = TotalTransactionOtherDiscount + ProductDiscount
                End If

                ' The discount cell combines both sources. A 10.00 price reduction and a 5.00
                ' member discount show 15.00.
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(ProductDiscount + ProductSalePrice, "##,##0.00") & "</td>")  'Discount Amount
                If Not IsDBNull(dtTable.Rows(count).Item("SalePriceBeforeVAT")) Then
                    If Not IsDBNull(dtTable.Rows(count).Item("ProductVAT")) Then
                        ' SalePriceVAT holds the part of ProductVAT beyond two decimals; for
                        ' example, 7.0049 gives 0.0049. Math.Round with two digits rounds halves
                        ' to even.
                        SalePriceVAT = dtTable.Rows(count).Item("ProductVAT") - Math.Round(dtTable.Rows(count).Item("ProductVAT"), 2)
                    Else
                        SalePriceVAT = 0
                    End If
                    ' TotalBeforeVAT takes every line for the transaction footer.
                    ' VoidTotalBeforeVAT takes only status 2 lines, and its final value decides
                    ' whether the Total Summary table is written.
                    TotalBeforeVAT = TotalBeforeVAT + dtTable.Rows(count).Item("SalePriceBeforeVAT")
                    If dtTable.Rows(count).Item("TransactionStatusID") = 2 Then
                        VoidTotalBeforeVAT = VoidTotalBeforeVAT + dtTable.Rows(count).Item("SalePriceBeforeVAT")
                    End If

                Else
                End If

                If Not IsDBNull(dtTable.Rows(count).Item("ProductVAT")) Then
                    TotalTransactionVAT = TotalTransactionVAT + dtTable.Rows(count).Item("ProductVAT")
                    If dtTable.Rows(count).Item("TransactionStatusID") = 2 Then
                        VoidSumTotalVAT = VoidSumTotalVAT + dtTable.Rows(count).Item("ProductVAT")
                    End If
                Else
                End If

                ' The net cell needs both fields. Otherwise it shows "0" and the line adds nothing
                ' to the grand or sale totals.
                If Not IsDBNull(dtTable.Rows(count).Item("SalePriceBeforeVAT")) And Not IsDBNull(dtTable.Rows(count).Item("ProductVAT")) Then

                    If VatType = "V" Then
                        ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count).Item("SalePriceBeforeVAT") + dtTable.Rows(count).Item("ProductVAT"), "##,##0.00") & "</td>")
                    Else
                        ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count).Item("SalePriceBeforeVAT"), "##,##0.00") & "</td>")
                    End If
                    GrandTotalTransactionAmount = GrandTotalTransactionAmount + (dtTable.Rows(count).Item("SalePriceBeforeVAT") + dtTable.Rows(count).Item("ProductVAT"))
                    If dtTable.Rows(count).Item("TransactionStatusID") = 2 Then
                        VoidSumTotalSale = VoidSumTotalSale + (dtTable.Rows(count).Item("SalePriceBeforeVAT") + dtTable.Rows(count).Item("ProductVAT"))
                    End If

                Else
                    ct.Append("<td align=""right"" class=""" & ClassDT & """>" & "0</td>")
                End If

                ' Per-line VAT marker: 0 is N, 1 is V, and any other value is E.
                If dtTable.Rows(count).Item("VATType") = 0 Then
                    ProductVatType = "N"
                ElseIf dtTable.Rows(count).Item("VATType") = 1 Then
                    ProductVatType = "V"
                Else
                    ProductVatType = "E"
                End If
                ct.Append("<td align=""center"" class=""" & ClassDT & """>" & ProductVatType & "</td>")

                ct.Append("</tr>")
                ItemNumber = ItemNumber + 1
            End If

            ' A payment line is skipped only when its PayDetailID, ComputerID and TransactionID
            ' each already appear in the current transaction's lists. The three lists are searched
            ' separately, not as one combined key.
            PayDetailID = "," & dtTable.Rows(count).Item("PayDetailID").ToString & ","
            ComputerID = "," & dtTable.Rows(count).Item("ComputerID").ToString & ","
            TransactionID = "," & dtTable.Rows(count).Item("TransactionID").ToString & ","
            If Not (PayDetailIDList.IndexOf(PayDetailID) = -1) And Not (ComputerIDList.IndexOf(ComputerID) = -1) And Not (TransactionIDList.IndexOf(TransactionID) = -1) Then
            Else

                objPaidByCurrent = ""
                ' PayTypeID 2 shows card details only when the card number, a non-zero expiry
                ' month and year, the bank and the card type are all present. Other pay types show
                ' PaidByName in parentheses when it is not blank.
                If dtTable.Rows(count).Item("PayTypeID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(count).Item("CreditCardNo")) And Not dtTable.Rows(count).Item("ExpireMonth") = 0 And Not dtTable.Rows(count).Item("ExpireYear") = 0 And Not IsDBNull(dtTable.Rows(count).Item("CCBankName")) And Not IsDBNull(dtTable.Rows(count).Item("CCTypeName")) Then
                        objPaidByCurrent = "<br>(" & EncodeReportText(Trim(dtTable.Rows(count).Item("CreditCardNo"))) & " " & dtTable.Rows(count).Item("ExpireMonth").ToString & "/" & dtTable.Rows(count).Item("ExpireYear").ToString & " Bank:" & EncodeReportText(dtTable.Rows(count).Item("CCBankName")) & " Type:" & EncodeReportText(dtTable.Rows(count).Item("CCTypeName")) & ")"
                    End If
                Else
                    If Not IsDBNull(dtTable.Rows(count).Item("PaidByName")) Then
                        If Trim(dtTable.Rows(count).Item("PaidByName")) <> "" Then
                            objPaidByCurrent = " (" & EncodeReportText(Trim(dtTable.Rows(count).Item("PaidByName"))) & ")"
                        End If
                    End If
                End If

                ' Payment rows of a status 2 receipt use normal text; otherwise they keep the
                ' class left in ClassDT by the last item row.
                If dtTable.Rows(count).Item("TransactionStatusID") = 2 Then
                    ClassDT = "smallText"
                End If
                PayDetailIDList = PayDetailIDList & dtTable.Rows(count).Item("PayDetailID").ToString & ","
                ComputerIDList = ComputerIDList & dtTable.Rows(count).Item("ComputerID").ToString & ","
                TransactionIDList = TransactionIDList & dtTable.Rows(count).Item("TransactionID").ToString & ","

                ' Built as a string and held until the footer, because payment lines are found
                ' while the transaction's item rows are still being written.
                PaidByHtml = PaidByHtml & "<tr bgColor=""" & BGColorDT & """>"
                PaidByHtml = PaidByHtml + ("<td colspan=""7"" align=""right"" class=""" + ClassDT + """>Paid By: " + EncodeReportText(dtTable.Rows(count).Item("PayType")) + objPaidByCurrent + "</td>")
                PaidByHtml = PaidByHtml & "<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count).Item("AmountPaid"), "##,##0.00") & "</td>"
                PaidByHtml = PaidByHtml & "<td></td></tr>"

                ' Only status 2 payments reach DummyPayment, which the summary query groups later.
                ' Single quotes in PayType are doubled so the name stays one SQL string literal.
                ' The other values are written as their ToString forms.
                If dtTable.Rows(count).Item("TransactionStatusID") = 2 Then
                    objInsert = "insert into DummyPayment (PayTypeID,PayTypeName,PayAmount,PaymentVAT,IsSale, IsVAT, PrepaidDiscountPercent,IsOtherReceipt) values (" & _
                    dtTable.Rows(count).Item("PayTypeID").ToString & ",'" & _
                    Replace(Trim(dtTable.Rows(count).Item("PayType")), "'", "''") & "'," & _
                    dtTable.Rows(count).Item("AmountPaid").ToString & "," & _
                    dtTable.Rows(count).Item("AmountPaidVAT").ToString & "," & _
                    dtTable.Rows(count).Item("IsSale").ToString & "," & _
                    dtTable.Rows(count).Item("IsVAT").ToString & "," & _
                    dtTable.Rows(count).Item("PrepaidDiscountPercent").ToString & "," & _
                    dtTable.Rows(count).Item("IsOtherReceipt").ToString & ")"
                    objDB.sqlExecute(objInsert, objCnn)
                End If

            End If

            ' This row's keys, compared with the next row at the top of the loop. After the loop
            ' they hold the last row's keys, which the final footer's voucher query uses.
            ShopTransactionID = dtTable.Rows(count).Item("TID")
            ShopComputerID = dtTable.Rows(count).Item("CID")
            ShopOrderID = dtTable.Rows(count).Item("OID")
            RecDate = dtTable.Rows(count).Item("SaleDate")
        Next
        ' Footer for the last receipt. ItemNumber is non-zero only after at least one item row, which
        ' also means dtTable has rows. After the For loop, count equals Rows.Count, so count - 1
        ' is the last row. An empty table skips this block, which would otherwise read Rows(-1).
        If ItemNumber > 0 Then
            ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
            ct.Append("<td colspan=""4"" align=""right"" class=""" & ClassDT & """>Summary</td>")
            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalOrderAmount, "##,##0.00") & "</td>")
            If VatType = "V" Then
                'Include VAT
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalTransactionPrice, "##,##0.00") & "</td>") 'Without Discount
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalTransactionOtherDiscount + TotalTransactionDiscount, "##,##0.00") & "</td>")
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(GrandTotalTransactionAmount, "##,##0.00") & "</td>") 'After Discount

            Else
                'Exclude VAT
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalTransactionPrice - TotalTransactionVAT, "##,##0.00") & "</td>") 'Without Discount
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalTransactionOtherDiscount + TotalTransactionDiscount, "##,##0.00") & "</td>")
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalBeforeVAT, "##,##0.00") & "</td>") 'After Discount
            End If
            ct.Append("<td></td></tr>") '<td></td></tr>

            ' Add Service charge
            If dtTable.Rows(count - 1).Item("ServiceCharge") > 0 Then
                ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
                ct.Append("<td colspan=""7"" align=""right"" class=""" & ClassDT & """>Service Charge</td>")
                If VatType = "V" Then
                    ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"), "##,##0.00") & "</td>")
                Else
                    ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count - 1).Item("ServiceCharge"), "##,##0.00") & "</td>")
                End If
                ct.Append("<td align=""center"" class=""" & ClassDT & """>" & VatType & "</td></tr>")


                ' The same service charge split as in the loop.
                If dtTable.Rows(count - 1).Item("TransactionStatusID") = 2 Then
                    If dtTable.Rows(count - 1).Item("TransactionVAT") = 0 Then
                        GrandTotalTransactionAmount = GrandTotalTransactionAmount + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))
                        VoidSumTotalSale = VoidSumTotalSale + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))
                        VoidTotalServiceCharge = VoidTotalServiceCharge + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))
                        VoidTotalServiceChargeVAT = VoidTotalServiceChargeVAT + dtTable.Rows(count - 1).Item("ServiceChargeVAT")
                    Else
                        TotalBeforeVAT = TotalBeforeVAT + dtTable.Rows(count - 1).Item("ServiceCharge")
                        TotalTransactionVAT = TotalTransactionVAT + dtTable.Rows(count - 1).Item("ServiceChargeVAT")
                        GrandTotalTransactionAmount = GrandTotalTransactionAmount + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))

                        VoidTotalBeforeVAT = VoidTotalBeforeVAT + dtTable.Rows(count - 1).Item("ServiceCharge")
                        VoidSumTotalVAT = VoidSumTotalVAT + dtTable.Rows(count - 1).Item("ServiceChargeVAT")
                        VoidSumTotalSale = VoidSumTotalSale + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))
                        VoidTotalServiceCharge = VoidTotalServiceCharge + (dtTable.Rows(count - 1).Item("ServiceCharge") + dtTable.Rows(count - 1).Item("ServiceChargeVAT"))
                        VoidTotalServiceChargeVAT = VoidTotalServiceChargeVAT + dtTable.Rows(count - 1).Item("ServiceChargeVAT")
                    End If
                End If
            End If

            ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
            ct.Append("<td colspan=""7"" align=""right"" class=""" & ClassDT & """>Grand Total</td>") 'Grand Total

            If VatType = "V" Then
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(GrandTotalTransactionAmount, "##,##0.00") & "</td>")
            Else
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(TotalBeforeVAT, "##,##0.00") & "</td>")
            End If
            ct.Append("<td></td></tr>") '<td></td></tr>

            If dtTable.Rows(count - 1).Item("TransactionStatusID") = 2 Then
                VoidSumTotalVatable = VoidSumTotalVatable + dtTable.Rows(count - 1).Item("TransactionVatable")
            End If

            ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
            ct.Append("<td colspan=""6"" align=""right"" class=""text""></td>")
            ct.Append("<td colspan=""3"" align=""left"" class=""text""><hr size=""0""></td>")
            ct.Append("</tr>")

            ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
            ct.Append("<td colspan=""7"" align=""right"" class=""" & ClassDT & """>Vatable</td>") 'Vatable
            If VatType = "V" Then
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count - 1).Item("TransactionVatable"), "##,##0.00") & "</td>")
            Else
                ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count - 1).Item("TransactionVatable") - dtTable.Rows(count - 1).Item("TransactionVAT"), "##,##0.00") & "</td>")
            End If
            ct.Append("<td align=""center"" class=""" & ClassDT & """>" & VatType & "</td></tr>")

            ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
            ct.Append("<td colspan=""7"" align=""right"" class=""" & ClassDT & """>VAT</td>") 'VAT amount
            ct.Append("<td align=""right"" class=""" & ClassDT & """>" & Format(dtTable.Rows(count - 1).Item("TransactionVAT"), "##,##0.00") & "</td>")
            ct.Append("<td></td></tr>") '<td></td></tr>

            ct.Append("<tr bgColor=""" & BGColorDT & """>") '<tr>
            ct.Append("<td colspan=""6"" align=""right"" class=""text""></td>")
            ct.Append("<td colspan=""3"" align=""left"" class=""text""><hr size=""0""></td>")
            ct.Append("</tr>")

            ct.Append(PaidByHtml)

            strPaidBy = ""
            ' Here, promotion info is gathered only when the other-discount total is above zero.
            If TotalTransactionOtherDiscount > 0 Then
                If Not IsDBNull(dtTable.Rows(count - 1).Item("MemberPromotion")) Then
                    strPaidBy = strPaidBy + (EncodeReportText(dtTable.Rows(count - 1).Item("MemberPromotion")) & " (" & EncodeReportText(dtTable.Rows(count - 1).Item("MemberName")) & ")")
                End If
                If Not IsDBNull(dtTable.Rows(count - 1).Item("StaffPromotion")) Then
                    If Trim(strPaidBy) <> "" Then
                        strPaidBy = strPaidBy + "<br>"
                    End If
                    strPaidBy = strPaidBy + (EncodeReportText(dtTable.Rows(count - 1).Item("StaffPromotion")) & " (" & EncodeReportText(dtTable.Rows(count - 1).Item("StaffDiscountName")) & ")")
                End If
                dtt3 = objDB.List("select a.*,b.VoucherHeader,b.TypeID,c.PromotionPriceName from PayByVoucher a, voucherdetail b, PromotionPriceGroup c where a.VoucherTypeID=b.VoucherTypeID AND a.PriceGroupID=c.PriceGroupID AND a.TransactionID=" & ShopTransactionID.ToString & " AND a.ComputerID=" & ShopComputerID.ToString, objCnn)
                If dtt3.Rows.Count > 0 Then
                    If Trim(strPaidBy) <> "" Then
                        strPaidBy = strPaidBy + "<br>"
                    End If
                    For i = 0 To dtt3.Rows.Count - 1
                        NumRec2 = dtt3.Rows(i).Item("VoucherID") + 1000000
                        ReceiptID = EncodeReportText(dtt3.Rows(i).Item("VoucherHeader")) & "/" & Right(NumRec2.ToString, 6)
                        If i > 0 Then
                            strPaidBy = strPaidBy + ","
                        End If
                        If dtt3.Rows(i).Item("TypeID") = 4 Then
                            strPaidBy = strPaidBy + (EncodeReportText(dtt3.Rows(i).Item("PromotionPriceName")) & " (Coupon " & ReceiptID & ")")
                        Else
                            strPaidBy = strPaidBy + (EncodeReportText(dtt3.Rows(i).Item("PromotionPriceName")) & " (Voucher " & ReceiptID & ")")
                        End If
                    Next
                End If
            End If
            If Trim(strPaidBy) <> "" Then
                ct.Append("<tr bgColor=""" & BGColorDT & """><td></td>") '<tr>
                ct.Append("<td colspan=""10"" align=""left"" class=""" & ClassDT & """> Promotion Info: " + strPaidBy + "</td></tr>")
            End If

            objPaidBy = ""
            If Not IsDBNull(dtTable.Rows(count - 1).Item("ReceivedBy")) Then
                objPaidBy = objPaidBy & "Received By " & EncodeReportText(Trim(dtTable.Rows(count - 1).Item("ReceivedBy")))
            End If
            If Not IsDBNull(dtTable.Rows(count - 1).Item("VoidedBy")) Then
                objPaidBy = objPaidBy & " : Voided By " & EncodeReportText(Trim(dtTable.Rows(count - 1).Item("VoidedBy")))
            End If
            ct.Append("<tr bgColor=""" & BGColorDT & """><td></td>") '<tr>
            ct.Append("<td colspan=""10"" align=""left"" class=""" & ClassDT & """>" + objPaidBy + "</td></tr>")
            ' A closing separator follows the last receipt.
            ct.Append("<tr><td colspan=""11"" height=""15""><hr size=""0""></td></tr>")

        End If
        ct.Append("</table>")


        ' The Total Summary table is written only when status 2 lines gave a positive before-VAT
        ' total. Its header names six value columns.
        If VoidTotalBeforeVAT > 0 Then
            ct.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")
            ct.Append("<tr><td colspan=""8"" align=""left"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Total Summary</td></tr>")
            ct.Append("<tr bgColor=""white"">")
            ct.Append("<td align=""center"" class=""smallText"">Total Price</td>")
            ct.Append("<td align=""center"" class=""smallText"">Total Discount</td>")
            ct.Append("<td align=""center"" class=""smallText"">Service Charge (" & VatType & ")</td>")
            ct.Append("<td align=""center"" class=""smallText"">Total Sale</td>")
            ct.Append("<td align=""center"" class=""smallText"">Vatable (" & VatType & ")</td>")
            ct.Append("<td align=""center"" class=""smallText"">Total VAT</td>")
            ct.Append("</tr>")

            ct.Append("<tr bgColor=""white"">")
            If VatType = "V" Then
                ct.Append("<td align=""right"" class=""smallText"">" & Format(SumProductPrice, "##,##0.00") & "</td>")
            Else
                ' In "E" mode, Total Price removes product VAT. VoidSumTotalVAT can include
                ' service charge VAT, which is added back. For example, product VAT 7.00 and
                ' service charge VAT 0.70 give VoidSumTotalVAT 7.70, so 214.00 - 7.70 + 0.70 shows
                ' 207.00.
                ct.Append("<td align=""right"" class=""smallText"">" & Format(SumProductPrice - VoidSumTotalVAT + VoidTotalServiceChargeVAT, "##,##0.00") & "</td>")
            End If
            ' The total discount joins the retail-minus-price reductions with the per-line
            ' discount kinds of status 2 lines.
            ct.Append("<td align=""right"" class=""smallText"">" & Format(SumProductDiscount + VoidSumTotalDiscount, "##,##0.00") & "</td>")
            If VatType = "V" Then
                ct.Append("<td align=""right"" class=""smallText"">" & Format(VoidTotalServiceCharge, "##,##0.00") & "</td>")
                ct.Append("<td align=""right"" class=""smallText"">" & Format(VoidSumTotalSale, "##,##0.00") & "</td>")
                ct.Append("<td align=""right"" class=""smallText"">" & Format(VoidSumTotalVatable, "##,##0.00") & "</td>")
            Else
                ' "E" mode subtracts the VAT parts, so service charge, sale and vatable are shown
                ' before VAT.
                ct.Append("<td align=""right"" class=""smallText"">" & Format(VoidTotalServiceCharge - VoidTotalServiceChargeVAT, "##,##0.00") & "</td>")
                ct.Append("<td align=""right"" class=""smallText"">" & Format(VoidSumTotalSale - VoidSumTotalVAT, "##,##0.00") & "</td>")
                ct.Append("<td align=""right"" class=""smallText"">" & Format(VoidSumTotalVatable - VoidSumTotalVAT, "##,##0.00") & "</td>")
            End If
            ct.Append("<td align=""right"" class=""smallText"">" & Format(VoidSumTotalVAT, "##,##0.00") & "</td>")
            ct.Append("</tr>")
        End If
        ct.Append("</table>")

        ' When set, the payment and discount summary from SaleReportSummary is appended after both
        ' tables.
        If DisplaySummary = True Then
            ' Groups the status 2 payments by type and flags. TotalPayDiscount rounds each
            ' payment's prepaid discount to cents before summing; for example, 200.00 at 5 percent
            ' gives 10.00.
            dtt = objDB.List("SELECT PayTypeID,PayTypeName,SUM(PayAmount) AS TotalPay,SUM(Round(PayAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(PaymentVAT) AS TotalVAT, IsSale,IsVAT,IsOtherReceipt FROM DummyPayment GROUP BY PayTypeID,PayTypeName,IsSale,IsVAT,IsOtherReceipt ORDER BY PayTypeID,PayTypeName,IsSale DESC", objCnn)

            ' Slot 1 ends up holding price promotion discounts plus retail-minus-price reductions.
            ' Slot 0 gets the same total discount shown in the Total Summary table.
            DiscountGroup(1) = DiscountGroup(1) + SumProductDiscount
            DiscountGroup(0) = SumProductDiscount + VoidSumTotalDiscount

            htmlText = SaleReportSummary(SummaryTotal, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, VoidSumTotalVAT, VoidSumTotalSale, VoidTotalTransactionDiscount, dtt, PayByCreditMoney, DiscountGroup, True, False, objCnn)
            ct.Append(htmlText)
            ' The table is dropped only on this path. When DisplaySummary is false, the inserted
            ' rows stay in DummyPayment.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayment", objCnn)
        End If
        SaleReportDetails = ct.ToString
    End Function

    ''' <summary>
    ''' HTML-escapes a field value for use as cell text or inside a quoted attribute. CStr runs
    ''' first, so numeric values are converted to text before escaping.
    ''' </summary>
    Private Function EncodeReportText(ByVal value As Object) As String
        Dim text As String = CStr(value)
        ' Ampersands must be replaced first. Otherwise the "&" in entities added later would be
        ' escaped again, and "<" would come out as "&amp;lt;". For example, "a<b&c" becomes
        ' "a&lt;b&amp;c".
        text = text.Replace("&", "&amp;")
        text = text.Replace("<", "&lt;")
        text = text.Replace(">", "&gt;")
        ' Escaping both quote characters keeps a value from ending a double- or single-quoted
        ' attribute.
        text = text.Replace("""", "&quot;")
        text = text.Replace("'", "&#39;")
        Return text
    End Function


End Class
