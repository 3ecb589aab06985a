Imports System.Data.Odbc
Imports System.Text
Imports POSMySQL.POSControl
Imports System.Math

Partial Public Class StReports
    Public Function SaleReportByProduct(ByRef ResultString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, _
                                        ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, _
                                        ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, _
                                        ByVal PayByCreditMoney As DataTable, ByVal objCnn As OdbcConnection, Optional ByVal OutletName As String = "") As String
        Dim BGColor As String = "white"
        Dim GrandPackage As Double = 0
        Dim TotalPackage As Double = 0
        Dim TotalSpecialDiscount As Double = 0
        Dim GrandSpecialDiscount As Double = 0
        Dim TotalVAT As Double = 0
        Dim GrandVAT As Double = 0
        Dim TotalGP As Double = 0
        Dim GrandLessVAT As Double = 0
        Dim TotalLessVAT As Double = 0
        Dim GrandVoidPrice As Double = 0
        Dim TotalVoidPrice As Double = 0
        Dim GrandVoidVAT As Double = 0
        Dim GrandVoidLessVAT As Double = 0
        Dim TotalVoidLessVAT As Double = 0
        Dim GrandVoidPackage As Double = 0
        Dim TotalVoidPackage As Double = 0
        Dim TotalVoidGrandPrice As Double = 0
        Dim GrandVoidGrandPrice As Double = 0
        Dim GrandPrice As Double = 0
        Dim TotalPrice As Double = 0
        Dim GrandTotalVAT As Double = 0
        Dim TotalTotalVAT As Double = 0
        Dim GrandTotalPackage As Double = 0
        Dim TotalGrandTotal As Double = 0
        Dim GrandGrandTotal As Double = 0
        Dim GrandRetailDiff As Double = 0
        Dim TotalRetailPrice As Double = 0
        Dim GrandRetailPrice As Double = 0
        Dim Total As Double = 0
        Dim GrandTotal1 As Double = 0
        Dim GrandTotal2 As Double = 0
        Dim GrandTotal3 As Double = 0
        Dim GrandTotal4 As Double = 0
        Dim GrandTotal5 As Double = 0
        Dim GrandTotal6 As Double = 0
        Dim dblTotalDisc As Double = 0
        Dim dblTotalDiscAmount() As Double = {0, 0, 0, 0, 0, 0, 0, 0}
        Dim sResult As String = ""
        Dim dblMemberDiscount As Double = 0
        Dim dblProductRetailPrice As Double = 0
        Dim dblAmount As Double
        Dim dblTotalValue As Double
        Dim intTransVAT As Integer
        Dim objPref As POSMySQL.POSControl.CPreferences
        objPref = New POSMySQL.POSControl.CPreferences
        Dim dtProperty As DataTable = objPref.PropertyInfo(1, objCnn)
        Dim strBuilder As New StringBuilder

        Dim CL As String = "smallText"
        Dim strVATType As String

        Dim PrintCount As Integer = 1
        Dim dblServiceCharge As Double
        Dim dblSubTotalbfVAT As Double = 0
        Dim dblTotalRetail As Double = 0

        Dim TotalAmount As Double = 0
        Dim r As Integer

        For r = 0 To dtTable.Rows.Count - 1
            If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                If Not IsDBNull(dtTable.Rows(r).Item("SalePriceBeforeVAT")) And Not IsDBNull(dtTable.Rows(r).Item("ProductVAT")) Then dblSubTotalbfVAT = dblSubTotalbfVAT + (dtTable.Rows(r).Item("SalePriceBeforeVAT") + dtTable.Rows(r).Item("ProductVAT"))
                If Not IsDBNull(dtTable.Rows(r).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(r).Item("ProductExcludeVAT")) Then dblTotalRetail = dblTotalRetail + (dtTable.Rows(r).Item("TotalRetailPrice") + dtTable.Rows(r).Item("ProductExcludeVAT"))
                TotalAmount += dtTable.Rows(r).Item("Amount")
            End If
        Next

        Dim counter As Integer
        Dim currDeptID As Integer
        Dim prevDeptID As Integer
        Dim currGroupID As Integer
        Dim prevGroupID As Integer

        For r = 0 To dtTable.Rows.Count - 1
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
            If Not (prevGroupID = currGroupID And prevDeptID = currDeptID) Then
                If r <> 0 Then
                    strBuilder = strBuilder.Append("<tr bgColor=""" & BGColor & """>")
                    strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + CL + """>Total for " + dtTable.Rows(r - 1).Item("ProductDeptName") + "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalPrice, "##,##0.0") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalPrice / TotalAmount * 100, "##,##0.00") & "%</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalRetailPrice, "##,##0.00") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalRetailPrice / dblTotalRetail * 100, "##,##0.00") & "%</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalTotalVAT + TotalSpecialDiscount, "##,##0.00") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalGrandTotal, "##,##0.00") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalGrandTotal / dblSubTotalbfVAT * 100, "##,##0.00") & "%</td>")
                    strBuilder = strBuilder.Append("<td></td></tr>")
                    GrandTotalVAT += TotalTotalVAT
                    GrandTotalPackage += TotalSpecialDiscount
                    GrandVAT += TotalVAT
                    GrandLessVAT += TotalLessVAT
                    GrandGrandTotal += TotalGrandTotal
                    GrandRetailPrice += TotalRetailPrice
                    GrandPrice += TotalPrice
                End If
                If prevGroupID <> currGroupID Then
                    If r <> 0 Then
                        strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                        strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + CL + """>Summary for " + dtTable.Rows(r - 1).Item("ProductGroupName") + " group</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandPrice, "##,##0.0") & "</td>")
                        strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandPrice / TotalAmount * 100, "##,##0.00") & "%</td>")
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
                    GrandPrice = 0
                End If
                strBuilder = strBuilder.Append("<tr><td colspan=""12"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(r).Item("ProductGroupName") + " :: " + dtTable.Rows(r).Item("ProductDeptName") + "</td></tr>")
                PrintCount = 1
                TotalTotalVAT = 0
                TotalSpecialDiscount = 0
                TotalVAT = 0
                TotalLessVAT = 0
                TotalGrandTotal = 0
                TotalRetailPrice = 0
                TotalPrice = 0
            End If
            strBuilder = strBuilder.Append("<tr bgColor=""" & BGColor & """>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & PrintCount.ToString & ")</td>")

            If Not IsDBNull(dtTable.Rows(r).Item("ProductCode")) Then
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & CL & """>" & dtTable.Rows(r).Item("ProductCode") & "</td>")
            Else
                strBuilder = strBuilder.Append("<td align=""left"" class=""" & CL & """>" & "-" & "</td>")
            End If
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

            If Not IsDBNull(dtTable.Rows(r).Item("Amount")) Then
                dblAmount = dtTable.Rows(r).Item("Amount")
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    TotalPrice += dblAmount
                    GrandTotal5 += dblAmount
                End If
            Else
                dblAmount = 0
            End If

            If Not IsDBNull(dtTable.Rows(r).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(r).Item("ProductExcludeVAT")) Then
                If dtTable.Rows(r).Item("ProductSettype") < 0 Then
                    dblProductRetailPrice = 0
                Else
                    dblProductRetailPrice = dtTable.Rows(r).Item("TotalRetailPrice") + dtTable.Rows(r).Item("ProductExcludeVAT")
                End If

                If dblAmount <> 0 Then dblServiceCharge = dblProductRetailPrice / dblAmount Else dblServiceCharge = 0
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblServiceCharge, "##,##0.00") & "</td>")
                If dblAmount > 0 Then
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblAmount, "##,##0.0") & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblAmount / TotalAmount * 100, "##,##0.00") & "%</td>")
                Else
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & "-" & "</td>")
                    strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & "-" & "</td>")
                End If
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblProductRetailPrice, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblProductRetailPrice / dblTotalRetail * 100, "##,##0.00") & "%</td>")
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 And dtTable.Rows(r).Item("ProductSettype") >= 0 Then
                    TotalRetailPrice += dtTable.Rows(r).Item("TotalRetailPrice") + dtTable.Rows(r).Item("ProductExcludeVAT")
                    GrandTotal6 += dtTable.Rows(r).Item("TotalRetailPrice") + dtTable.Rows(r).Item("ProductExcludeVAT")
                End If
            Else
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
                dblServiceCharge = 0
            End If

            If Not IsDBNull(dtTable.Rows(r).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(r).Item("TotalPrice")) And dtTable.Rows(r).Item("ProductSettype") >= 0 Then
                dblTotalDisc = dtTable.Rows(r).Item("TotalRetailPrice") - dtTable.Rows(r).Item("TotalPrice")
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    TotalTotalVAT += dtTable.Rows(r).Item("TotalRetailPrice") - dtTable.Rows(r).Item("TotalPrice")
                    GrandRetailDiff += dtTable.Rows(r).Item("TotalRetailPrice") - dtTable.Rows(r).Item("TotalPrice")
                End If
            Else
                dblTotalDisc = 0
            End If

            dblMemberDiscount = 0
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
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblMemberDiscount + dblTotalDisc, "##,##0.00") & "</td>")

            If Not IsDBNull(dtTable.Rows(r).Item("SalePriceBeforeVAT")) Then
                If Not IsDBNull(dtTable.Rows(r).Item("ProductVAT")) Then
                    dblTotalValue = dtTable.Rows(r).Item("ProductVAT") - Round(dtTable.Rows(r).Item("ProductVAT"), 2)
                Else
                    dblTotalValue = 0
                End If
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    TotalVAT += dtTable.Rows(r).Item("SalePriceBeforeVAT")
                    GrandTotal3 += dtTable.Rows(r).Item("SalePriceBeforeVAT")
                End If
            End If

            If Not IsDBNull(dtTable.Rows(r).Item("ProductVAT")) Then
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    TotalLessVAT += dtTable.Rows(r).Item("ProductVAT")
                    GrandTotal4 += dtTable.Rows(r).Item("ProductVAT")
                End If
            End If
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(dblProductRetailPrice - dblMemberDiscount - dblTotalDisc, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format((dblProductRetailPrice - dblMemberDiscount - dblTotalDisc) / dblSubTotalbfVAT * 100, "##,##0.00") & "%</td>")

            If dtTable.Rows(r).Item("ProductSettype") >= 0 Then
                If dtTable.Rows(r).Item("TransactionStatusID") = 2 Then
                    TotalGrandTotal += dblProductRetailPrice - dblMemberDiscount - dblTotalDisc
                    GrandTotal1 += dblProductRetailPrice - dblMemberDiscount - dblTotalDisc
                Else
                    GrandPackage += dblProductRetailPrice - dblMemberDiscount - dblTotalDisc
                End If
            End If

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

        If PrintCount > 0 Then
            strBuilder = strBuilder.Append("<tr bgColor=""" & BGColor & """>")
            If r > 0 Then
                strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + CL + """>Total for " + dtTable.Rows(r - 1).Item("ProductDeptName") + "</td>")
            Else
                strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" & CL & """></td>")
            End If
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalPrice, "##,##0.0") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalPrice / TotalAmount * 100, "##,##0.00") & "%</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalRetailPrice, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalRetailPrice / dblTotalRetail * 100, "##,##0.00") & "%</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalTotalVAT + TotalSpecialDiscount, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalGrandTotal, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalGrandTotal / dblSubTotalbfVAT * 100, "##,##0.00") & "%</td>")
            strBuilder = strBuilder.Append("<td></td></tr>")
            If dtTable.Rows.Count > 0 Then
                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""4"" align=""right"" class=""" + CL + """>Summary for " + dtTable.Rows(r - 1).Item("ProductGroupName") + " group</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(TotalPrice + GrandPrice, "##,##0.0") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format((TotalPrice + GrandPrice) / TotalAmount * 100, "##,##0.00") & "%</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandRetailPrice + TotalRetailPrice, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format((GrandRetailPrice + TotalRetailPrice) / dblTotalRetail * 100, "##,##0.00") & "%</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandTotalVAT + TotalTotalVAT + GrandTotalPackage + TotalSpecialDiscount, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandGrandTotal + TotalGrandTotal, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format((GrandGrandTotal + TotalGrandTotal) / dblSubTotalbfVAT * 100, "##,##0.00") & "%</td>")
                strBuilder = strBuilder.Append("<td></td></tr>")
            End If
            If ShowSummary = False Then
                strBuilder = strBuilder.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder = strBuilder.Append("<td colspan=""7"" align=""right"" class=""" & CL & """>Grand Total</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandTotal3, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandTotal4, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td align=""right"" class=""" & CL & """>" & Format(GrandTotal1, "##,##0.00") & "</td>")
                strBuilder = strBuilder.Append("<td></td></tr>")
            End If
        End If
        VATTotal = GrandTotal4
        strBuilder = strBuilder.Append("</table>")
        Dim PaymentTable As String
        If ShowSummary Then
            Dim sShopBound As String = ""
            If ShopID > 0 Then sShopBound = " AND a.ShopID = " & ShopID.ToString
            Dim strShopVATType As String
            Dim dblServiceChargeVAT As Double = 0

            If ShopID = 0 Then ShopID = 1
            Dim dtShopProperty As DataTable = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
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

            Dim dt1 As DataTable = objDB.List("select SUM(IF(a.TransactionVAT = 0,a.ServiceCharge+a.ServiceChargeVAT,a.ServiceCharge)) AS ServiceCharge, SUM(IF(a.TransactionVAT=0,0,a.ServiceChargeVAT)) AS ServiceChargeVAT " & _
                                              "from  ordertransaction" & OutletName & " a, PickTransactionDetail aa WHERE a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & sShopBound, objCnn)
            If Not IsDBNull(dt1.Rows(0).Item("ServiceCharge")) Then
                GrandTotal2 = dt1.Rows(0).Item("ServiceCharge") + dt1.Rows(0).Item("ServiceChargeVAT")
                dblServiceChargeVAT = dt1.Rows(0).Item("ServiceChargeVAT")
                GrandTotal4 += dt1.Rows(0).Item("ServiceChargeVAT")
                GrandTotal1 += dt1.Rows(0).Item("ServiceCharge") + dt1.Rows(0).Item("ServiceChargeVAT")
                GrandTotal3 += dt1.Rows(0).Item("ServiceCharge")
            Else
                GrandTotal2 = 0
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
            strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(GrandTotal5, "##,##0.0") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(GrandTotal6, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(GrandRetailDiff + GrandSpecialDiscount, "##,##0.00") & "</td>")
            If strShopVATType = "V" Then
                strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(GrandTotal2, "##,##0.00") & "</td>")
            Else
                strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(GrandTotal2 - dblServiceChargeVAT, "##,##0.00") & "</td>")
            End If
            strBuilder = strBuilder.Append("<td align=""right"" class=""smallText"">" & Format(GrandTotal1, "##,##0.00") & "</td>")
            strBuilder = strBuilder.Append("</tr>")
            strBuilder = strBuilder.Append("</table>")

            dblTotalDiscAmount(0) = GrandRetailDiff + GrandSpecialDiscount
            dblTotalDiscAmount(1) += GrandRetailDiff

            PaymentTable = SaleReportSummary(Total, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, GrandTotal4, GrandTotal1, GrandPackage, PaymentResult, PayByCreditMoney, dblTotalDiscAmount, True, False, objCnn)
            strBuilder = strBuilder.Append(PaymentTable)
        End If
        grandTotal = GrandTotal1
        ResultString = strBuilder.ToString
    End Function
End Class
