''' <summary>
''' Each test calls StReports as the web page does, on a fresh database holding data.sql and its
''' own rows, and checks the figures that come back.
''' </summary>
Public Class StReportsTests
    Private Const AllSummary As String = "Summary 3 260.00 10.00 0.00 250.00 250.00 16.36 160.00 90.00 250.00 -"
    Private PayTypeList As DataTable
    Private GraphData As New DataSet
    Private GrandTotal, VATTotal As Double

    Private Function Sales(ByVal Db As TestDatabase, Optional ByVal ViewOption As Integer = 1, Optional ByVal ReportByProduct As Boolean = False, Optional ByVal ReportByTime As Boolean = False,
                           Optional ByVal GroupByParam As Integer = 0, Optional ByVal ShopID As Integer = 1, Optional ByVal ExpandReceipt As Boolean = False, Optional ByVal ShowSummary As Boolean = True,
                           Optional ByVal TransactionID As Integer = 0) As List(Of String)
        Dim OutputString As String = ""
        Dim Html As String = New StReports().SaleReports(PayTypeList, OutputString, GrandTotal, VATTotal, GraphData, ShowSummary, "#eeeeee", "#99ccff", 1, ViewOption, False, ReportByProduct,
                                                         ReportByTime, GroupByParam, "'2026-12-01'", "'2026-12-03'", ShopID, TransactionID, 1, True, ExpandReceipt, False, Db.Connection)
        Return TestDatabase.Rows(Html)
    End Function

    Private Function Graph() As String
        Return String.Join("|", GraphData.Tables("Data").Rows.Cast(Of DataRow).Select(Function(Row) Row("Description") & "=" & Row("Value1")))
    End Function

    <Fact>
    Public Sub ByDateHasDayRowsPaymentCellsSummaryAndCreditMoney()
        Using Db As New TestDatabase("INSERT INTO PayByCreditMoney (ShopID, PayDate, PayTypeID, PayAmount, PaymentVAT) VALUES (1, '2026-12-01', 1, 500, 0), (1, '2026-12-02', 9, 300, 19.63), (1, '2026-12-05', 1, 999, 0)")
            Dim Rows As List(Of String) = Sales(Db)
            Assert.Equal({"01/12/2026 2 200.00 10.00 0.00 190.00 190.00 12.43 120.00 70.00 190.00 -",
                          "02/12/2026 1 60.00 0.00 0.00 60.00 60.00 3.93 40.00 20.00 60.00 -", AllSummary}, Rows.Take(3))
            Assert.Equal("1=190|2=60", Graph())
            Assert.Equal({"Cash", "Credit Card"}, PayTypeList.Rows.Cast(Of DataRow).Select(Function(Row) Row("PayTypeName")))
            ' The payment summary and the credit money received in the period, by pay type.
            Assert.Equal({"Cash 160.00 0.00 10.47", "Credit Card 90.00 0.00 5.89", "Total 250.00 0.00 16.36", "Credit Money Received",
                          "Cash 500.00 0.00", "- 300.00 19.63", "Total 800.00 19.63"}, Rows.Skip(5).Take(7))
        End Using
    End Sub

    <Theory>
    <InlineData(4, False, 0, "December 3 260.00 10.00 0.00 250.00 250.00 16.36 160.00 90.00 250.00 -", "December=250")>
    <InlineData(1, True, 1, "Tuesday 2 200.00 10.00 0.00 190.00 190.00 12.43 120.00 70.00 190.00 -|Wednesday 1 60.00 0.00 0.00 60.00 60.00 3.93 40.00 20.00 60.00 -", "Tuesday=190|Wednesday=60")>
    <InlineData(1, True, 0, "10 - 11 1 120.00 0.00 0.00 120.00 120.00 7.85 120.00 - 120.00 -|12 - 13 1 80.00 10.00 0.00 70.00 70.00 4.58 - 70.00 70.00 -|18 - 19 1 60.00 0.00 0.00 60.00 60.00 3.93 40.00 20.00 60.00 -", "10 - 11=120|12 - 13=70|18 - 19=60")>
    Public Sub ByMonthWeekdayAndHourGroupTheirRows(ByVal ViewOption As Integer, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal Expected As String, ByVal ExpectedGraph As String)
        Using Db As New TestDatabase()
            Dim Rows As List(Of String) = Sales(Db, ViewOption, ReportByTime:=ReportByTime, GroupByParam:=GroupByParam)
            Dim RowCount As Integer = Expected.Split("|"c).Length
            Assert.Equal(Expected.Split("|"c).Append(AllSummary), Rows.Take(RowCount + 1))
            Assert.Equal(ExpectedGraph, Graph())
        End Using
    End Sub
End Class
