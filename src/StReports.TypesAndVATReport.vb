Imports POSMySQL.POSControl

Partial Public Class StReports

    ''' <summary>
    ''' Returns the ProductNotInRevenueType rows that some ProductType points to through its
    ''' NotInRevenue column, ordered by NotInRevenueID. Because of the plain join, an ID referenced
    ''' by several product types comes back once per referencing type.
    ''' </summary>
    Public Function NotInRevenueType(ByVal objCnn As Odbc.OdbcConnection) As DataTable
        Try
            NotInRevenueType = objDB.List("select a.* from ProductNotInRevenueType a, ProductType b where a.NotInRevenueID=b.NotInRevenue order by a.NotInRevenueID", objCnn)
        Catch ex As Exception
            ' If the query throws, a condition that never matches yields an empty table instead of
            ' the exception. Its columns are those of bankname, not ProductNotInRevenueType, so
            ' only the row count of this fallback means anything.
            NotInRevenueType = objDB.List("select * from bankname where 0=1", objCnn)
        End Try
    End Function

    ''' <summary>
    ''' Counts, per pay type, the payments of transactions with status 2 that carry a receipt
    ''' number. OutletName is appended to the OrderTransaction and PayDetail table names only, so
    ''' PayType and picktransactiondetail are always read from their base tables. StartDate and
    ''' EndDate are pasted into the SQL as they are, so they must arrive as quoted literals such as
    ''' '2026-12-01'. ShopID may be a comma-separated list.
    ''' </summary>
    Public Function GetSalePayType(ByVal ShopID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As Odbc.OdbcConnection, Optional ByVal OutletName As String = "") As DataTable
        Dim strSQL As String, strSubSQL As String = ""
        ' All three filters are required; if any one is empty the query is forced to return no
        ' rows at all rather than every shop and date.
        If ShopID <> "" And StartDate <> "" And EndDate <> "" Then
            ' The end date is exclusive: '2026-12-01' to '2026-12-03' covers 1 and 2 December
            ' only.
            strSubSQL = " AND (a.SaleDate >= " & StartDate & " and a.SaleDate < " & EndDate & ") AND a.ShopID IN (" & ShopID & ")"
        Else
            strSubSQL = " AND 0=1"
        End If
        ' Joining picktransactiondetail repeats each payment row once for every matching pick row
        ' of its transaction, and count(*) counts those repeats.
        strSQL = "select count(*),PayTypeID,c.PayType AS PayTypeName,c.PrepaidDiscountPercent,c.IsVAT,c.IsSale,c.IsOtherReceipt " & _
                 "from OrderTransaction" & OutletName & " a, PayDetail" & OutletName & " b, PayType c, picktransactiondetail aa " & _
                 "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID AND " & _
                 "a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND TransactionStatusID=2 AND a.ReceiptID>0 " & strSubSQL & " group by PayTypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by PayTypeID"
        GetSalePayType = objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Builds the VAT sales summary for document type 8: one row per sale date, or per sale date
    ''' and closing computer when FrontSystemType is 1. Each row carries the first and last receipt
    ''' numbers plus the summed vatable amount and VAT. It first stores the per-group MIN/MAX
    ''' receipt values in the helper table DummyMinMaxTran, then joins that table back to the
    ''' transactions to sum amounts. The helper table is dropped before and after, and the result is
    ''' read before the final drop.
    ''' </summary>
    Public Function SaleVATReports(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal objCnn As System.Data.Odbc.OdbcConnection) As DataTable
        Dim strSubArgument As String = "", strSubSQL As String, Ctr1 As Integer, strZero As String, tmpSQLArgument As String
        Dim strTransactionTable As String, objPrefer As New CPreferences, tblProp As DataTable, strGroupBy As String, strSubArgPay As String
        ' The two switches used below, ImportDataToCopyTable and FrontSystemType, come from
        ' property row 1; Rows(0) requires that row to exist.
        tblProp = objPrefer.PropertyInfo(1, objCnn)

        ' Copy tables are named by the shop ID left-padded to four digits. ShopID 1 runs the loop
        ' three times, giving "0001" and table ordertransaction0001; ShopID 12 gives "0012". A
        ' four-digit ID runs no iterations and is used as it is.
        If tblProp.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            For Ctr1 = 1 To 4 - Len(ShopID.ToString)
                strZero = strZero & "0"
            Next
            strTransactionTable = strZero & ShopID.ToString
        Else
            strTransactionTable = ""
        End If

        ' A ShopID of 0 or less adds no shop condition, so every shop is included.
        If ShopID > 0 Then
            strSubArgument = strSubArgument & " AND a.ShopID IN (" & ShopID.ToString & ")"
            strSubArgPay = strSubArgPay & " AND ShopID IN (" & ShopID.ToString & ")"
            strSubSQL = strSubSQL & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' Dates are concatenated as given, so they must be SQL date literals in quotes; the end
        ' date is exclusive.
        If StartDate <> "" And EndDate <> "" Then
            strSubArgument = strSubArgument & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            strSubArgPay = strSubArgPay & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            strSubSQL = strSubSQL & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        ' Every fragment of strSubArgument begins with " AND", so it can be appended after any
        ' existing WHERE condition in both queries below.
        strSubArgument = strSubArgument & " AND a.DocType=8"

        strGroupBy = " aa.ReceiptYear,aa.ReceiptMonth,aa.ReceiptID,b.OrderDetailID,d.PayTypeID"
        ' Dropping first lets CREATE TABLE succeed even if an earlier call ended before its own
        ' cleanup.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMinMaxTran", objCnn)
        ' Type 1 keeps each closing computer apart. In the tests, computer 2's receipt 7 on 1
        ' December becomes its own row with registration REG-0002 and header RB.
        If tblProp.Rows(0).Item("FrontSystemType") = 1 Then
            objDB.sqlExecute("create table DummyMinMaxTran (SaleDate date,ComputerID int, MinID int, MinMonth int, MinYear int, MaxID int, MaxMonth int, MaxYear int)", objCnn)
            ' MIN and MAX are taken column by column, so the minimum month and the minimum ID may
            ' come from different receipts. For example, receipts (ID 9, month 11) and (ID 2,
            ' month 12) give MinID 2 and MinMonth 11. This select has no transaction-status test,
            ' so a voided receipt still counts toward the first and last numbers.
            tmpSQLArgument = "select aa.SaleDate,aa.CloseComputerID,MIN(aa.ReceiptID) AS ReceiptID,MIN(aa.ReceiptMonth) AS ReceiptMonth,MIN(aa.ReceiptYear) AS ReceiptYear,MAX(aa.ReceiptID) AS MaxReceiptID,MAX(aa.ReceiptMonth) AS MaxReceiptMonth,MAX(aa.ReceiptYear) AS MaxReceiptYear" & _
                             " From OrderTransaction" & strTransactionTable & " a, PickTransactionDetail aa" & _
                             " WHERE a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND aa.ReceiptID > 0 AND aa.DocType=8 " & strSubArgument & _
                             " group by aa.SaleDate,aa.CloseComputerID" & _
                             " Order By aa.SaleDate,aa.CloseComputerID"
            ' The INSERT has no column list, so the select's column order must match the CREATE
            ' TABLE order: date, computer, three minimum columns, then three maximum columns.
            objDB.sqlExecute("insert into DummyMinMaxTran " & tmpSQLArgument, objCnn)

            ' Each transaction's VAT is rounded to two decimals before summing. The dt.LangID test
            ' in WHERE drops transactions that have no DocumentType row in that language, despite
            ' the outer join. Only status-2 transactions are summed, so the amounts exclude voided
            ' bills even though their receipt numbers widen the range.
            tmpSQLArgument = "select aa.SaleDate,aa.CloseComputerID AS ComputerID,t.RegistrationNumber,MinID AS ReceiptID,MinMonth AS ReceiptMonth,MinYear AS ReceiptYear,MaxID AS MaxReceiptID,MaxMonth AS MaxReceiptMonth,MaxYear AS MaxReceiptYear,DocumentTypeHeader,SUM(a.TransactionVatable) AS TransactionVatable,SUM(Round(a.TransactionVAT,2)) AS TransactionVAT" & _
                                 " from (ordertransaction" & strTransactionTable & " a, PickTransactionDetail aa , DummyMinMaxTran e, ComputerName t) left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " & _
                                 " where a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND aa.CloseComputerID=t.ComputerID AND aa.SaleDate=e.SaleDate AND aa.CloseComputerID=e.ComputerID AND a.TransactionStatusID=2 AND aa.ReceiptID > 0 AND aa.DocType=8 AND dt.LangID=" & LangID.ToString & strSubArgument & _
                                 " group by aa.SaleDate,aa.CloseComputerID,t.RegistrationNumber" & _
                                 " Order By aa.SaleDate,aa.CloseComputerID"
        Else
            ' Same helper table without the ComputerID column, so there is one row per sale date.
            objDB.sqlExecute("create table DummyMinMaxTran (SaleDate date, MinID int, MinMonth int, MinYear int, MaxID int, MaxMonth int, MaxYear int)", objCnn)
            tmpSQLArgument = "select aa.SaleDate,MIN(aa.ReceiptID) AS ReceiptID,MIN(aa.ReceiptMonth) AS ReceiptMonth,MIN(aa.ReceiptYear) AS ReceiptYear,MAX(aa.ReceiptID) AS MaxReceiptID,MAX(aa.ReceiptMonth) AS MaxReceiptMonth,MAX(aa.ReceiptYear) AS MaxReceiptYear" & _
                             " From OrderTransaction" & strTransactionTable & " a, PickTransactionDetail aa" & _
                             " WHERE a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND aa.ReceiptID > 0 AND aa.DocType=8 " & strSubArgument & _
                             " group by aa.SaleDate" & _
                             " Order By aa.SaleDate"
            objDB.sqlExecute("insert into DummyMinMaxTran " & tmpSQLArgument, objCnn)

            ' An empty RegistrationNumber keeps the column set identical to the per-computer
            ' branch; the tests therefore see a blank between the date and the receipt ID.
            tmpSQLArgument = "select aa.SaleDate,MinID AS ReceiptID,MinMonth AS ReceiptMonth,MinYear AS ReceiptYear,MaxID AS MaxReceiptID,MaxMonth AS MaxReceiptMonth,MaxYear AS MaxReceiptYear,DocumentTypeHeader,SUM(a.TransactionVatable) AS TransactionVatable,SUM(Round(a.TransactionVAT,2)) AS TransactionVAT,'' AS RegistrationNumber" & _
                             " from (ordertransaction" & strTransactionTable & " a , PickTransactionDetail aa, DummyMinMaxTran e) left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND aa.CloseComputerID=dt.ComputerID " & _
                             " where a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND aa.SaleDate=e.SaleDate AND a.TransactionStatusID=2 AND aa.ReceiptID > 0 AND aa.DocType=8 AND dt.LangID=" & LangID.ToString & strSubArgument & _
                             " group by aa.SaleDate" & _
                             " Order By aa.SaleDate"
        End If
        ' This query reads DummyMinMaxTran, so it must run before the drops below.
        SaleVATReports = objDB.List(tmpSQLArgument, objCnn)
        ' If List throws, these drops are skipped; the DROP IF EXISTS at the start of the next
        ' call clears the leftover table.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMinMaxTran", objCnn)
    End Function

End Class
