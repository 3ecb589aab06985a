' Stand-in for POSMySQL.POSControl, the POS back office's own library, which can't be had here.
' It holds only the members that StReports calls, each doing its work on the connection it is given.
Namespace POSControl

    Public Class CDBUtil
        ' Fills a table from a statement whose values, if any, are bound in the order of its ? markers.
        Public Function List(ByVal strSQL As String, ByVal objCnn As OdbcConnection, ByVal ParamArray Values() As Object) As DataTable
            Dim dtResult As New DataTable
            Using objCmd As New OdbcCommand(strSQL, objCnn), objAdapter As New OdbcDataAdapter(objCmd)
                For Each Value As Object In Values
                    objCmd.Parameters.AddWithValue("?", Value)
                Next
                objAdapter.Fill(dtResult)
            End Using
            Return dtResult
        End Function

        Public Sub sqlExecute(ByVal strSQL As String, ByVal objCnn As OdbcConnection)
            Using objCmd As New OdbcCommand(strSQL, objCnn)
                objCmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    Public Class CPreferences
        ' The row of table Property with this PropertyID.
        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As OdbcConnection) As DataTable
            Return New CDBUtil().List("SELECT * FROM Property WHERE PropertyID=?", objCnn, PropertyID)
        End Function
    End Class

    Public Class CCategory
        ' The ProductLevel rows of this ID; -999 gives them all.
        Public Function GetProductLevel(ByVal ProductLevelID As Integer, ByVal objCnn As OdbcConnection) As DataTable
            If ProductLevelID = -999 Then
                Return New CDBUtil().List("SELECT * FROM ProductLevel ORDER BY ProductLevelID", objCnn)
            End If
            Return New CDBUtil().List("SELECT * FROM ProductLevel WHERE ProductLevelID=?", objCnn, ProductLevelID)
        End Function

        ' The DocumentType rows of this document type in this language.
        Public Function GetDocType(ByVal ShopID As Integer, ByVal ComputerID As Integer, ByVal DocumentTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As OdbcConnection) As DataTable
            Return New CDBUtil().List("SELECT * FROM DocumentType WHERE DocumentTypeID=? AND LangID=? ORDER BY ShopID,ComputerID", objCnn, DocumentTypeID, LangID)
        End Function
    End Class

    Public Class FormatText
        ' The printed document number: header, two-digit year and month, "/" and the ID in six digits,
        ' e.g. "RC2612/000042".
        Public Function GetReceiptHeader(ByVal Header As String, ByVal ReceiptYear As Integer, ByVal ReceiptMonth As Integer, ByVal ReceiptID As Integer) As String
            Return Header & Format(ReceiptYear Mod 100, "00") & Format(ReceiptMonth, "00") & "/" & Format(ReceiptID, "000000")
        End Function
    End Class

    Public Class MyDateTime
        ' "DateOnly" gives the date, "DateAndTime" the date and the time.
        Public Function FormatDateTime(ByVal Value As Date, ByVal DisplayFormat As String) As String
            If DisplayFormat = "DateAndTime" Then
                Return Value.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            End If
            Return Value.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
