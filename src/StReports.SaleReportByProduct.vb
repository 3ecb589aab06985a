Imports System.Data.Odbc
Imports System.Text
Imports POSMySQL.POSControl
Imports System.Math

Partial Public Class StReports
    ''' <summary>
    ''' Builds an HTML sales report with one row per product line in dtTable. It adds a heading and
    ''' a "Total for" row for each department and a "Summary for" row for each product group, and
    ''' can append a total summary and payment tables. Results are handed back through ResultString,
    ''' grandTotal and VATTotal. Rows must arrive sorted by group and then department, because a
    ''' section break is found only by comparing each row with the one before it; an unsorted table
    ''' would split one group into several sections.
    ''' </summary>
    Public Function SaleReportByProduct(ByRef ResultString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, _
                                        ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, _
                                        ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, _
                                        ByVal PayByCreditMoney As DataTable, ByVal objCnn As OdbcConnection, Optional ByVal OutletName As String = "") As String
        ' Product rows and "Total for" rows use this background, while group summaries and the
        ' grand total use GrayBGColor.
        Dim BGColor As String = "white"
        Dim GrandPackage As Double = 0
        ' The Total* accumulators hold figures for the department now being printed and are
        ' cleared at each section heading. The Grand* accumulators hold the finished departments
        ' of the current group and are cleared when the group changes.
        Dim TotalSpecialDiscount As Double = 0
        Dim GrandSpecialDiscount As Double = 0
        Dim TotalVAT As Double = 0
        Dim GrandVAT As Double = 0
        Dim GrandLessVAT As Double = 0
        Dim TotalLessVAT As Double = 0
        Dim GrandQty As Double = 0
        Dim TotalQty As Double = 0
        Dim GrandTotalVAT As Double = 0
        Dim TotalTotalVAT As Double = 0
        Dim GrandTotalPackage As Double = 0
        Dim TotalGrandTotal As Double = 0
        Dim GrandGrandTotal As Double = 0
        Dim GrandRetailDiff As Double = 0
        Dim TotalRetailPrice As Double = 0
        Dim GrandRetailPrice As Double = 0
        Dim Total As Double = 0
        ' The Sum* accumulators run over the whole report and are never reset, so they feed the
        ' grand total row and the total summary.
        Dim SumTotalSale As Double = 0
        Dim SumServiceCharge As Double = 0
        Dim SumBeforeVAT As Double = 0
        Dim SumVAT As Double = 0
        Dim SumQty As Double = 0
        Dim SumRetailPrice As Double = 0
        Dim dblTotalDisc As Double = 0
        ' Discount buckets passed to SaleReportSummary. Slot 1 holds price promotion, 2 member, 3
        ' staff, 4 coupon, 5 voucher and 6 the three "other" kinds, and slot 0 is set to the
        ' overall discount at the end. Nothing here writes slot 7.
        Dim dblTotalDiscAmount() As Double = {0, 0, 0, 0, 0, 0, 0, 0}
        Dim sResult As String = ""
        Dim dblMemberDiscount As Double = 0
        Dim dblProductRetailPrice As Double = 0
        Dim dblAmount As Double
        Dim dblTotalValue As Double
        Dim objPref As POSMySQL.POSControl.CPreferences
        objPref = New POSMySQL.POSControl.CPreferences
        Dim dtProperty As DataTable = objPref.PropertyInfo(1, objCnn)
        Dim strBuilder As New StringBuilder

        ' CSS class used for every data cell in the product table.
        Dim CL As String = "smallText"
        Dim strVATType As String

        ' Running line number within the current section. It is reset to 1 at each heading, so
        ' numbering restarts per department.
        Dim PrintCount As Integer = 1
        Dim dblUnitPrice As Double
        Dim dblSubTotalbfVAT As Double = 0
        Dim dblTotalRetail As Double = 0

        Dim TotalAmount As Double = 0
        Dim r As Integer

        ' First pass over only the rows with TransactionStatusID 2. It totals quantity, retail
        ' price and sale price (before-VAT price plus VAT), which become the denominators of every
        ' percentage column. For example, status-2 amounts of 3 and 1 give TotalAmount 4, so the
        ' row with 3 shows 75.00%. A zero denominator makes the Double division yield an infinite
        ' or NaN value rather than raise an error.
        For r = 0 To dtTable.Rows.Count - 1
            If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                ' The sum is skipped unless both columns are non-null. VB's And evaluates both
                ' IsDBNull calls, which is harmless because IsDBNull does not throw.
                If Not IsDBNull(dtTable.Rows(r).Item("SalePriceBeforeVAT")) And Not IsDBNull(dtTable.Rows(r).Item("ProductVAT")) Then dblSubTotalbfVAT = dblSubTotalbfVAT + (dtTable.Rows(r).Item("SalePriceBeforeVAT") + dtTable.Rows(r).Item("ProductVAT"))
                If Not IsDBNull(dtTable.Rows(r).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(r).Item("ProductExcludeVAT")) Then dblTotalRetail = dblTotalRetail + (dtTable.Rows(r).Item("TotalRetailPrice") + dtTable.Rows(r).Item("ProductExcludeVAT"))
                TotalAmount += dtTable.Rows(r).Item("Amount")
            End If
        Next

        ' The prev IDs start at the Integer default of 0, which is also the value a null ID maps
        ' to in the code below.
        Dim currDeptID As Integer
        Dim prevDeptID As Integer
        Dim currGroupID As Integer
        Dim prevGroupID As Integer

        ' Second pass, which writes one table row per dtTable row, including rows whose status is
        ' not 2. Only status-2 rows feed the quantity, retail, discount and sale accumulators.
        For r = 0 To dtTable.Rows.Count - 1
            ' A null group or department ID is treated as 0, the same mapping used when
            ' prevGroupID and prevDeptID are stored at the end of the loop. This keeps the
            ' comparison below consistent.
            If IsDBNull(dtTable.Rows(r).Item("ProductGroupID")) = False Then
                currGroupID = dtTable.Rows(r).Item("ProductGroupID")
            Else
                currGroupID = 0
            End If
            If IsDBNull(dtTable.Rows(r).Item("ProductDeptID")) = False Then
                currDeptID = dtTable.Rows(r).Item("ProductDeptID")
            Else
                currDeptID = 0
            End If
            ' A change in either group or department starts a new section. The r <> 0 guard stops
            ' a closing row from being written before the first product, and the closing rows take
            ' their labels from the previous row (r - 1) because that row belongs to the section
            ' being closed.
            If Not (prevGroupID = currGroupID And prevDeptID = currDeptID) Then
                If r <> 0 Then
                    strBuilder = strBuilder.Append("<tr bgColor=""" & BGColor & """>")
                    strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + CL + """>Total for " + dtTable.Rows(r - 1).Item("ProductDeptName") + "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalQty, "##,##0.0") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalQty / TotalAmount * 100, "##,##0.00") & "%</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalRetailPrice, "##,##0.00") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalRetailPrice / dblTotalRetail * 100, "##,##0.00") & "%</td>")
                    ' The discount column adds the retail-minus-price differences (held in
                    ' TotalTotalVAT despite its name) to the per-line special discounts.
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalTotalVAT + TotalSpecialDiscount, "##,##0.00") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalGrandTotal, "##,##0.00") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalGrandTotal / dblSubTotalbfVAT * 100, "##,##0.00") & "%</td>")
                    strBuilder = strBuilder.Append("<td></td></tr>")
                    ' Rolls the finished department's totals into the group accumulators, so the
                    ' group summary below includes the department just closed.
                    GrandTotalVAT += TotalTotalVAT
                    GrandTotalPackage += TotalSpecialDiscount
                    GrandVAT += TotalVAT
                    GrandLessVAT += TotalLessVAT
                    GrandGrandTotal += TotalGrandTotal
                    GrandRetailPrice += TotalRetailPrice
                    GrandQty += TotalQty
                End If
                ' A group summary is written only when the group itself changed. A department
                ' change inside the same group leaves the group accumulators running.
                If prevGroupID <> currGroupID Then
                    If r <> 0 Then
                        strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                        strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + CL + """>Summary for " + dtTable.Rows(r - 1).Item("ProductGroupName") + " group</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandQty, "##,##0.0") & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandQty / TotalAmount * 100, "##,##0.00") & "%</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandRetailPrice, "##,##0.00") & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandRetailPrice / dblTotalRetail * 100, "##,##0.00") & "%</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandTotalVAT + GrandTotalPackage, "##,##0.00") & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandGrandTotal, "##,##0.00") & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandGrandTotal / dblSubTotalbfVAT * 100, "##,##0.00") & "%</td>")
                        strBuilder = strBuilder.Append("<td></td></tr>")
                    End If
                    GrandTotalVAT = 0
                    GrandTotalPackage = 0
                    GrandVAT = 0
                    GrandLessVAT = 0
                    GrandGrandTotal = 0
                    GrandRetailPrice = 0
                    GrandQty = 0
                End If
                ' Section heading spanning the full row, naming the group and department of the
                ' row that opens the section.
                strBuilder = strBuilder.Append("<tr><td colspan=""12"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(r).Item("ProductGroupName") + " :: " + dtTable.Rows(r).Item("ProductDeptName") + "</td></tr>")
                PrintCount = 1
                ' Clears the department accumulators only after they have been written and rolled
                ' into the group totals above.
                TotalTotalVAT = 0
                TotalSpecialDiscount = 0
                TotalVAT = 0
                TotalLessVAT = 0
                TotalGrandTotal = 0
                TotalRetailPrice = 0
                TotalQty = 0
            End If
            strBuilder = strBuilder.Append("<tr bgColor=""" & BGColor & """>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & PrintCount.ToString & ")</td>")

            If Not IsDBNull(dtTable.Rows(r).Item("ProductCode")) Then
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & CL & """>" & dtTable.Rows(r).Item("ProductCode") & "</td>")
            Else
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & CL & """>" & "-" & "</td>")
            End If
            ' Rows with a negative ProductSettype get "**" after their name. Further down, their
            ' retail price is forced to 0 and they are kept out of the retail, discount and sale
            ' totals.
            If dtTable.Rows(r).Item("ProductSettype") < 0 Then
                sResult = "**"
            Else
                sResult = ""
            End If
            If Not IsDBNull(dtTable.Rows(r).Item("ProductName")) Then
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & CL & """>" & dtTable.Rows(r).Item("ProductName") + sResult & "</td>")
            ElseIf Not IsDBNull(dtTable.Rows(r).Item("OtherFoodName")) Then
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & CL & """>" & dtTable.Rows(r).Item("OtherFoodName") & "</td>")
            Else
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & CL & """>" & "-" & "</td>")
            End If

            ' A null Amount prints as "-" and counts as 0. Quantity is added to the totals only
            ' for status-2 rows.
            If Not IsDBNull(dtTable.Rows(r).Item("Amount")) Then
                dblAmount = dtTable.Rows(r).Item("Amount")
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    TotalQty += dblAmount
                    SumQty += dblAmount
                End If
            Else
                dblAmount = 0
            End If

            ' The retail price is TotalRetailPrice plus ProductExcludeVAT, and it is computed only
            ' when both are non-null.
            If Not IsDBNull(dtTable.Rows(r).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(r).Item("ProductExcludeVAT")) Then
                If dtTable.Rows(r).Item("ProductSettype") < 0 Then
                    dblProductRetailPrice = 0
                Else
                    dblProductRetailPrice = dtTable.Rows(r).Item("TotalRetailPrice") + dtTable.Rows(r).Item("ProductExcludeVAT")
                End If

                ' Unit price is the line's retail price divided by its quantity. For example, a
                ' retail price of 150 with amount 3 gives 50.00, and a zero amount gives 0 instead
                ' of dividing by zero.
                If dblAmount <> 0 Then dblUnitPrice = dblProductRetailPrice / dblAmount Else dblUnitPrice = 0
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblUnitPrice, "##,##0.00") & "</td>")
                ' A zero or negative quantity shows "-" in both the quantity and quantity-share
                ' cells.
                If dblAmount > 0 Then
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblAmount, "##,##0.0") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblAmount / TotalAmount * 100, "##,##0.00") & "%</td>")
                Else
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & "-" & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & "-" & "</td>")
                End If
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblProductRetailPrice, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblProductRetailPrice / dblTotalRetail * 100, "##,##0.00") & "%</td>")
                ' The retail price is added to the totals only when the line has status 2 and
                ' ProductSettype is not negative. This matches the rows counted in dblTotalRetail
                ' during the first pass.
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 And dtTable.Rows(r).Item("ProductSettype") >= 0 Then
                    TotalRetailPrice += dtTable.Rows(r).Item("TotalRetailPrice") + dtTable.Rows(r).Item("ProductExcludeVAT")
                    SumRetailPrice += dtTable.Rows(r).Item("TotalRetailPrice") + dtTable.Rows(r).Item("ProductExcludeVAT")
                End If
            Else
                ' When either retail column is null, the price, retail and retail-share cells all
                ' show 0.00. The quantity cells follow the same rule as above.
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & "0.00" + "</td>")
                If dblAmount > 0 Then
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblAmount, "##,##0.0") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblAmount / TotalAmount * 100, "##,##0.00") & "%</td>")
                Else
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & "-" & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & "-" & "</td>")
                End If
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & "0.00" + "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & "0.00" + "</td>")
                dblUnitPrice = 0
            End If

            ' The retail discount for a line is the list retail minus the charged price. For
            ' example, 100 - 90 = 10. Lines with a negative ProductSettype get 0.
            If Not IsDBNull(dtTable.Rows(r).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(r).Item("TotalPrice")) And dtTable.Rows(r).Item("ProductSettype") >= 0 Then
                dblTotalDisc = dtTable.Rows(r).Item("TotalRetailPrice") - dtTable.Rows(r).Item("TotalPrice")
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    ' For status-2 lines the same difference feeds both the department discount
                    ' column and GrandRetailDiff, which the total summary and discount slot 1 use.
                    TotalTotalVAT += dtTable.Rows(r).Item("TotalRetailPrice") - dtTable.Rows(r).Item("TotalPrice")
                    GrandRetailDiff += dtTable.Rows(r).Item("TotalRetailPrice") - dtTable.Rows(r).Item("TotalPrice")
                End If
            Else
                dblTotalDisc = 0
            End If

            ' Reset per row, so on rows whose status is not 2 the discount cell shows only the
            ' retail difference.
            dblMemberDiscount = 0
            ' Adds up every non-null discount column of a status-2 line and also sorts each one
            ' into its slot of dblTotalDiscAmount. For example, member 5 and coupon 3 give
            ' dblMemberDiscount 8, with 5 in slot 2 and 3 in slot 4.
            If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                If Not IsDBNull(dtTable.Rows(r).Item("MemberDiscount")) Then
                    dblMemberDiscount += dtTable.Rows(r).Item("MemberDiscount")
                    dblTotalDiscAmount(2) += dtTable.Rows(r).Item("MemberDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(r).Item("StaffDiscount")) Then
                    dblMemberDiscount += dtTable.Rows(r).Item("StaffDiscount")
                    dblTotalDiscAmount(3) += dtTable.Rows(r).Item("StaffDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(r).Item("CouponDiscount")) Then
                    dblMemberDiscount += dtTable.Rows(r).Item("CouponDiscount")
                    dblTotalDiscAmount(4) += dtTable.Rows(r).Item("CouponDiscount")
                End If
                ' OtherPercentDiscount, EachProductOtherDiscount and CompensateOtherDiscount all
                ' go into slot 6.
                If Not IsDBNull(dtTable.Rows(r).Item("OtherPercentDiscount")) Then
                    dblMemberDiscount += dtTable.Rows(r).Item("OtherPercentDiscount")
                    dblTotalDiscAmount(6) += dtTable.Rows(r).Item("OtherPercentDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(r).Item("EachProductOtherDiscount")) Then
                    dblMemberDiscount += dtTable.Rows(r).Item("EachProductOtherDiscount")
                    dblTotalDiscAmount(6) += dtTable.Rows(r).Item("EachProductOtherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(r).Item("VoucherDiscount")) Then
                    dblMemberDiscount += dtTable.Rows(r).Item("VoucherDiscount")
                    dblTotalDiscAmount(5) += dtTable.Rows(r).Item("VoucherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(r).Item("CompensateOtherDiscount")) Then
                    dblMemberDiscount += dtTable.Rows(r).Item("CompensateOtherDiscount")
                    dblTotalDiscAmount(6) += dtTable.Rows(r).Item("CompensateOtherDiscount")
                End If
                If Not IsDBNull(dtTable.Rows(r).Item("PricePromotionDiscount")) Then
                    dblMemberDiscount += dtTable.Rows(r).Item("PricePromotionDiscount")
                    dblTotalDiscAmount(1) += dtTable.Rows(r).Item("PricePromotionDiscount")
                End If
                TotalSpecialDiscount += dblMemberDiscount
                GrandSpecialDiscount += dblMemberDiscount
            End If
            ' The discount cell is the special discounts plus the retail difference. For example,
            ' 8 + 10 = 18.
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblMemberDiscount + dblTotalDisc, "##,##0.00") & "</td>")

            ' Before-VAT sale price is totalled only for status-2 rows. SumBeforeVAT is what the
            ' grand total row shows, with the service charge added later when ShowSummary is set.
            If Not IsDBNull(dtTable.Rows(r).Item("SalePriceBeforeVAT")) Then
                If Not IsDBNull(dtTable.Rows(r).Item("ProductVAT")) Then
                    dblTotalValue = dtTable.Rows(r).Item("ProductVAT") - Round(dtTable.Rows(r).Item("ProductVAT"), 2)
                Else
                    dblTotalValue = 0
                End If
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    TotalLessVAT += dtTable.Rows(r).Item("SalePriceBeforeVAT")
                    SumBeforeVAT += dtTable.Rows(r).Item("SalePriceBeforeVAT")
                End If
            End If

            ' Line VAT is totalled only for status-2 rows. SumVAT becomes VATTotal and is passed
            ' on to SaleReportSummary.
            If Not IsDBNull(dtTable.Rows(r).Item("ProductVAT")) Then
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    TotalVAT += dtTable.Rows(r).Item("ProductVAT")
                    SumVAT += dtTable.Rows(r).Item("ProductVAT")
                End If
            End If
            ' Net sale is retail minus both kinds of discount. For example, 150 - 8 - 10 = 132,
            ' and its share is taken against the first-pass sale total.
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblProductRetailPrice - dblMemberDiscount - dblTotalDisc, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format((dblProductRetailPrice - dblMemberDiscount - dblTotalDisc) / dblSubTotalbfVAT * 100, "##,##0.00") & "%</td>")

            ' Net sales of status-2 lines go to the department and report totals. Lines with any
            ' other status go to GrandPackage instead, which is passed to SaleReportSummary.
            ' Negative-ProductSettype lines go to neither.
            If dtTable.Rows(r).Item("ProductSettype") >= 0 Then
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    TotalGrandTotal += dblProductRetailPrice - dblMemberDiscount - dblTotalDisc
                    SumTotalSale += dblProductRetailPrice - dblMemberDiscount - dblTotalDisc
                Else
                    GrandPackage += dblProductRetailPrice - dblMemberDiscount - dblTotalDisc
                End If
            End If

            ' VATType 0 shows N, 1 shows V, and any other value shows E.
            If dtTable.Rows(r).Item("VATType") = 0 Then
                strVATType = "N"
            ElseIf dtTable.Rows(r).Item("VATType") = 1 Then
                strVATType = "V"
            Else
                strVATType = "E"
            End If
            strBuilder = strBuilder.Append("<td align=""center"" class=""" & CL & """>" & strVATType & "</td>")
            strBuilder = strBuilder.Append("</tr>")
            PrintCount += 1
            ' Stores this row's IDs, with null mapped to 0, so the next row can detect a section
            ' change.
            If IsDBNull(dtTable.Rows(r).Item("ProductGroupID")) = False Then
                prevGroupID = dtTable.Rows(r).Item("ProductGroupID")
            Else
                prevGroupID = 0
            End If
            If IsDBNull(dtTable.Rows(r).Item("ProductDeptID")) = False Then
                prevDeptID = dtTable.Rows(r).Item("ProductDeptID")
            Else
                prevDeptID = 0
            End If
        Next

        ' PrintCount starts at 1 and only grows or resets to 1, so this block always runs. It
        ' closes the last department, which the loop never closes. After the loop, r equals
        ' Rows.Count, so r - 1 is the last row, and an empty table leaves r at 0 and gets an
        ' unlabeled row.
        If PrintCount > 0 Then
            strBuilder = strBuilder.Append("<tr bgColor=""" & BGColor & """>")
            If r > 0 Then
                strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + CL + """>Total for " + dtTable.Rows(r - 1).Item("ProductDeptName") + "</td>")
            Else
                strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" & CL & """></td>")
            End If
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalQty, "##,##0.0") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalQty / TotalAmount * 100, "##,##0.00") & "%</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalRetailPrice, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalRetailPrice / dblTotalRetail * 100, "##,##0.00") & "%</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalTotalVAT + TotalSpecialDiscount, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalGrandTotal, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalGrandTotal / dblSubTotalbfVAT * 100, "##,##0.00") & "%</td>")
            strBuilder = strBuilder.Append("<td></td></tr>")
            ' The last group summary adds the open department totals to the group accumulators,
            ' because the last department was never rolled in. For example, GrandQty 10 from
            ' earlier departments plus TotalQty 4 shows 14. This row is skipped for an empty
            ' table, where r - 1 would be -1.
            If dtTable.Rows.Count > 0 Then
                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + CL + """>Summary for " + dtTable.Rows(r - 1).Item("ProductGroupName") + " group</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalQty + GrandQty, "##,##0.0") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format((TotalQty + GrandQty) / TotalAmount * 100, "##,##0.00") & "%</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandRetailPrice + TotalRetailPrice, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format((GrandRetailPrice + TotalRetailPrice) / dblTotalRetail * 100, "##,##0.00") & "%</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandTotalVAT + TotalTotalVAT + GrandTotalPackage + TotalSpecialDiscount, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandGrandTotal + TotalGrandTotal, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format((GrandGrandTotal + TotalGrandTotal) / dblSubTotalbfVAT * 100, "##,##0.00") & "%</td>")
                strBuilder = strBuilder.Append("<td></td></tr>")
            End If
            ' The grand total row is written only without the summary section. It shows totals
            ' that do not include the service charge.
            If ShowSummary = False Then
                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""7"" align=""right"" class=""" & CL & """>Grand Total</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(SumBeforeVAT, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(SumVAT, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(SumTotalSale, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td></td></tr>")
            End If
        End If
        ' VATTotal is captured before service-charge VAT is added below, so it holds product VAT
        ' only.
        VATTotal = SumVAT
        ' Closes a table element that this method never opens; the opening tag and header row must
        ' already be in the output it is appended to.
        strBuilder = strBuilder.Append("</table>")
        Dim PaymentTable As String
        If ShowSummary Then
            Dim sShopBound As String = ""
            ' An empty filter when ShopID is 0 makes the service-charge query cover all shops. The
            ' filter is built before ShopID is replaced by 1 below.
            If ShopID > 0 Then sShopBound = " AND a.ShopID = " & ShopID.ToString
            Dim strShopVATType As String
            Dim dblServiceChargeVAT As Double = 0

            ' ShopID 0 is replaced by 1 for the ProductLevel lookup. The replaced value is also
            ' what SaleReportSummary receives.
            If ShopID = 0 Then ShopID = 1
            Dim dtShopProperty As DataTable = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
            ' Service charge is displayed VAT-inclusive (V) unless the shop's
            ' DisplayReceiptVATableType is 2. If no ProductLevel row matches ShopID, the first
            ' non-deleted shop row decides.
            strShopVATType = "V"
            If dtShopProperty.Rows.Count > 0 Then
                If dtShopProperty.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
                    strShopVATType = "E"
                End If
            Else
                dtShopProperty = objDB.List("select * from ProductLevel where IsShop=1 AND Deleted=0", objCnn)
                If dtShopProperty.Rows.Count > 0 Then
                    If dtShopProperty.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
                        strShopVATType = "E"
                    End If
                End If
            End If

            ' Sums service charge over status-2 transactions that have a receipt in the date
            ' range. StartDate and EndDate are concatenated as is, so they must already be SQL
            ' literals, and OutletName is appended to the table name. When TransactionVAT is 0,
            ' the service-charge VAT is folded into ServiceCharge and reported VAT is 0. For
            ' example, charge 100 with VAT 7 gives 107 and 0.
            Dim dt1 As DataTable = objDB.List("select SUM(IF(a.TransactionVAT = 0,a.ServiceCharge+a.ServiceChargeVAT,a.ServiceCharge)) AS ServiceCharge, SUM(IF(a.TransactionVAT=0,0,a.ServiceChargeVAT)) AS ServiceChargeVAT " & _
                                              "from  ordertransaction" & OutletName & " a, PickTransactionDetail aa WHERE a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & sShopBound, objCnn)
            ' An aggregate without GROUP BY returns one row, with null sums when nothing matches,
            ' so row 0 exists and a null charge means zero.
            If Not IsDBNull(dt1.Rows(0).Item("ServiceCharge")) Then
                ' Adds the service charge to the report totals. For example, charge 100 with VAT 7
                ' makes SumServiceCharge 107, adds 7 to SumVAT, 107 to SumTotalSale and 100 to
                ' SumBeforeVAT.
                SumServiceCharge = dt1.Rows(0).Item("ServiceCharge") + dt1.Rows(0).Item("ServiceChargeVAT")
                dblServiceChargeVAT = dt1.Rows(0).Item("ServiceChargeVAT")
                SumVAT += dt1.Rows(0).Item("ServiceChargeVAT")
                SumTotalSale += dt1.Rows(0).Item("ServiceCharge") + dt1.Rows(0).Item("ServiceChargeVAT")
                SumBeforeVAT += dt1.Rows(0).Item("ServiceCharge")
            Else
                SumServiceCharge = 0
            End If

            strBuilder = strBuilder.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
            strBuilder = strBuilder.Append("<tr><td colspan=""9"" align=""left"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Total Summary</td></tr>")
            strBuilder = strBuilder.Append("<tr bgColor=""white"">")
            strBuilder = strBuilder.Append("<td align=""center"" class=""smallText"">Total Qty</td>")
            strBuilder = strBuilder.Append("<td align=""center"" class=""smallText"">Total Price</td>")
            strBuilder = strBuilder.Append("<td align=""center"" class=""smallText"">Total Discount</td>")
            strBuilder = strBuilder.Append("<td align=""center"" class=""smallText"">Service Charge</td>")
            strBuilder = strBuilder.Append("<td align=""center"" class=""smallText"">Total Sale</td>")
            strBuilder = strBuilder.Append("</tr>")
            strBuilder = strBuilder.Append("<tr bgColor=""white"">")
            ' Total quantity and total price cover only status-2 lines, with
            ' negative-ProductSettype lines excluded from the price.
            strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(SumQty, "##,##0.0") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(SumRetailPrice, "##,##0.00") & "</td>")
            ' Total discount over the whole report is the retail differences plus all special
            ' discounts.
            strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(GrandRetailDiff + GrandSpecialDiscount, "##,##0.00") & "</td>")
            ' For VAT-exclusive (E) display the service charge is shown without its VAT. For
            ' example, 107 - 7 = 100.
            If strShopVATType = "V" Then
                strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(SumServiceCharge, "##,##0.00") & "</td>")
            Else
                strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(SumServiceCharge - dblServiceChargeVAT, "##,##0.00") & "</td>")
            End If
            strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(SumTotalSale, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("</tr>")
            strBuilder = strBuilder.Append("</table>")

            ' Slot 0 receives the overall discount, and the retail differences are added to the
            ' price-promotion slot 1.
            dblTotalDiscAmount(0) = GrandRetailDiff + GrandSpecialDiscount
            dblTotalDiscAmount(1) += GrandRetailDiff

            ' Total is still 0 here. The summary receives the service-charge-inclusive SumVAT and
            ' SumTotalSale, and its returned HTML is appended after the total summary table.
            PaymentTable = SaleReportSummary(Total, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, SumVAT, SumTotalSale, GrandPackage, PaymentResult, PayByCreditMoney, dblTotalDiscAmount, True, False, objCnn)
            strBuilder = strBuilder.Append(PaymentTable)
        End If
        ' grandTotal includes the service charge only when ShowSummary is set, because only that
        ' branch adds it to SumTotalSale.
        grandTotal = SumTotalSale
        ResultString = strBuilder.ToString
    End Function
End Class
