' The web page's part, from the command line: opens the connection, calls the report that the kind
' names and writes what comes back.
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim Kinds() As String = {"product", "detail", "receipt", "date", "month", "weekday", "hour", "vat"}
        Dim StartDate, EndDate As Date
        ' TransactionID and ComputerID stay 0 when the optional pair is omitted.
        Dim ShopID As Integer, TransactionID As Integer = 0, ComputerID As Integer = 0
        ' Exactly four or six arguments pass this check; five fail, because any count above four
        ' must be six with both trailing values parsing as integers.
        If args.Length < 4 OrElse Array.IndexOf(Kinds, args(0)) < 0 OrElse Not Date.TryParse(args(1), StartDate) OrElse Not Date.TryParse(args(2), EndDate) OrElse Not Integer.TryParse(args(3), ShopID) _
           OrElse (args.Length > 4 AndAlso Not (args.Length = 6 AndAlso Integer.TryParse(args(4), TransactionID) AndAlso Integer.TryParse(args(5), ComputerID))) Then
            ' Exit code 2 marks a usage error, while both report paths return 0.
            Console.Error.WriteLine("usage: example " & String.Join("|", Kinds) & " START-DATE END-DATE SHOP-ID [TRANSACTION-ID COMPUTER-ID]")
            Return 2
        End If
        Dim Kind As String = args(0)
        ' The dates go in as the SQL literals the web page passes; the end date is not included.
        Dim StartLiteral As String = "'" & StartDate.ToString("yyyy-MM-dd") & "'"
        ' The format keeps only the day, so any time of day given in the argument is dropped.
        Dim EndLiteral As String = "'" & EndDate.ToString("yyyy-MM-dd") & "'"
        ' When the environment variable is unset, the built-in ODBC string is used.
        Dim Connection As String = If(Environment.GetEnvironmentVariable("SALEREPORT_ODBC"), "Driver={MariaDB Unicode};Server=localhost;Database=salereport;Uid=salereport;Pwd=salereport;")

        Using objCnn As New OdbcConnection(Connection)
            objCnn.Open()
            Dim Reports As New StReports
            If Kind = "vat" Then
                ' The vat kind prints each row's values tab-separated and returns before the HTML
                ' path.
                For Each Row As DataRow In Reports.SaleVATReports(StartLiteral, EndLiteral, ShopID, 1, 0, objCnn).Rows
                    Console.WriteLine(String.Join(vbTab, Row.ItemArray))
                Next
                Return 0
            End If
            Dim PayTypeList As DataTable = Nothing
            Dim OutputString As String = ""
            Dim GrandTotal, VATTotal As Double
            ' Kind picks the options: month gives ViewOption 4, date gives 1, every other kind 0.
            ' Weekday and hour both report by time, but only weekday sets GroupByParam to 1. The
            ' DataSet is new, so it starts with no tables.
            Dim Html As String = Reports.SaleReports(PayTypeList, OutputString, GrandTotal, VATTotal, New DataSet, ShowSummary:=True, GrayBGColor:="#eeeeee", AdminBGColor:="#99ccff", LangID:=1,
                ViewOption:=If(Kind = "month", 4, If(Kind = "date", 1, 0)), ReportByBill:=False, ReportByProduct:=Kind = "product", ReportByTime:=Kind = "weekday" Or Kind = "hour",
                GroupByParam:=If(Kind = "weekday", 1, 0), StartDate:=StartLiteral, EndDate:=EndLiteral, ShopID:=ShopID, TransactionID:=TransactionID, ComputerID:=ComputerID,
                DisplaySummary:=True, ExpandReceipt:=Kind = "detail", DisplayGraph:=False, objCnn:=objCnn)
            ' The report rows close the table themselves.
            Console.WriteLine("<html><body><table border=""1"">" & Html & "</body></html>")
        End Using
        Return 0
    End Function
End Module
