Imports System.Text

Partial Public Class StReports

    ''' <summary>
    ''' The summary that every sales report appends: the payments by pay type with their total,
    ''' the credit money received, the discounts by kind when DisplayDiscount is True, the total
    ''' sale and VAT, and the voided total when DisplayVoid is True. SummaryTotal is set to the
    ''' sum of TotalPay over PaymentResult.
    ''' </summary>
    Public Function SaleReportSummary(ByRef SummaryTotal As Double, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal TotalVAT As Double, ByVal TotalSale As Double, ByVal VoidTotal As Double, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal DiscountGroup() As Double, ByVal DisplayDiscount As Boolean, ByVal DisplayVoid As Boolean, ByVal objCnn As Odbc.OdbcConnection) As String
        Dim ct As New StringBuilder
        Dim TotalPay, TotalPayDiscount, TotalPayVAT As Double
        Dim i As Integer
        Dim PayTypeName As String
        ' Discount buckets in the order they are listed; bucket 0, the total, comes last.
        Dim DiscountName() As String = {"Total Discount", "Price Promotion", "Member Discount", "Staff Discount", "Coupon Discount", "Voucher Discount", "Other Discount"}
        Dim AddHeader = Sub(Text As String) ct.Append("<tr><td colspan=""4"" align=""left"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & Text & "</td></tr>")
        Dim AddRow = Sub(BGColor As String, Label As String, Amounts() As Object)
                         ct.Append("<tr bgColor=""" & BGColor & """><td align=""left"" class=""smallText"">" & Label & "</td>")
                         For Each Amount As Object In Amounts
                             ct.Append("<td align=""right"" class=""smallText"">" & If(Amount Is Nothing, "", Format(Amount, "##,##0.00")) & "</td>")
                         Next
                         ct.Append("</tr>")
                     End Sub

        ct.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")
        AddHeader("Summary by Payment Type")
        ct.Append("<tr bgColor=""white""><td align=""center"" class=""smallText"">Payment Type</td><td align=""center"" class=""smallText"">Total Pay</td><td align=""center"" class=""smallText"">Discount</td><td align=""center"" class=""smallText"">VAT</td></tr>")
        For i = 0 To PaymentResult.Rows.Count - 1
            With PaymentResult.Rows(i)
                AddRow("white", EncodeReportText(.Item("PayTypeName")), New Object() {.Item("TotalPay"), .Item("TotalPayDiscount"), .Item("TotalVAT")})
                TotalPay = TotalPay + .Item("TotalPay")
                TotalPayDiscount = TotalPayDiscount + .Item("TotalPayDiscount")
                TotalPayVAT = TotalPayVAT + .Item("TotalVAT")
            End With
        Next
        AddRow(GrayBGColor, "Total", New Object() {TotalPay, TotalPayDiscount, TotalPayVAT})
        SummaryTotal = TotalPay

        ' The credit money query left-joins PayType, so a pay type may have no name. Credit money
        ' has no pay-type discount: its cell stays empty.
        If PayByCreditMoney.Rows.Count > 0 Then
            AddHeader("Credit Money Received")
            TotalPay = 0
            TotalPayVAT = 0
            For i = 0 To PayByCreditMoney.Rows.Count - 1
                With PayByCreditMoney.Rows(i)
                    If IsDBNull(.Item("PayTypeName")) Then
                        PayTypeName = "-"
                    Else
                        PayTypeName = EncodeReportText(.Item("PayTypeName"))
                    End If
                    AddRow("white", PayTypeName, New Object() {.Item("TotalPay"), Nothing, .Item("TotalVAT")})
                    TotalPay = TotalPay + .Item("TotalPay")
                    TotalPayVAT = TotalPayVAT + .Item("TotalVAT")
                End With
            Next
            AddRow(GrayBGColor, "Total", New Object() {TotalPay, Nothing, TotalPayVAT})
        End If

        If DisplayDiscount Then
            AddHeader("Discount")
            For i = 1 To DiscountName.Length - 1
                AddRow("white", DiscountName(i), New Object() {DiscountGroup(i)})
            Next
            AddRow(GrayBGColor, DiscountName(0), New Object() {DiscountGroup(0)})
        End If

        AddRow(GrayBGColor, "Total Sale", New Object() {TotalSale})
        AddRow(GrayBGColor, "Total VAT", New Object() {TotalVAT})
        If DisplayVoid Then
            AddRow(GrayBGColor, "Void Total", New Object() {VoidTotal})
        End If
        ct.Append("</table>")
        Return ct.ToString
    End Function

End Class
