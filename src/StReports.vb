' Adds three helper objects to StReports, each created whenever an instance is constructed.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions

Partial Public Class StReports
    Dim objDB As New CDBUtil
    Dim DateTimeUtil As New MyDateTime
    Dim FormatDocNumber As New FormatText

End Class
