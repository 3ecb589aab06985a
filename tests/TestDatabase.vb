Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' A fresh database for one test, made from src/schema.sql and data.sql with the test's own
''' rows, on the server that SALEREPORT_ODBC names (by default the one .ci/run starts).
''' </summary>
Public Class TestDatabase
    Implements IDisposable

    Public ReadOnly Connection As OdbcConnection
    Public ReadOnly Util As New POSMySQL.POSControl.CDBUtil
    Private ReadOnly Name As String = "sr_test_" & Guid.NewGuid().ToString("N").Substring(0, 12)

    Public Sub New(ParamArray TestRows() As String)
        Dim Builder As New OdbcConnectionStringBuilder(If(Environment.GetEnvironmentVariable("SALEREPORT_ODBC"), "Driver={MariaDB Unicode};Server=localhost;Database=salereport;Uid=salereport;Pwd=salereport;"))
        Using Server As New OdbcConnection(Builder.ConnectionString)
            Server.Open()
            Util.sqlExecute("CREATE DATABASE " & Name, Server)
        End Using
        Builder("Database") = Name
        Connection = New OdbcConnection(Builder.ConnectionString)
        Connection.Open()
        For Each Script As String In {File.ReadAllText("schema.sql"), File.ReadAllText("data.sql"), String.Join(";" & vbLf, TestRows)}
            For Each Statement As String In Regex.Split(Script, ";\s*$", RegexOptions.Multiline)
                If Statement.Trim() <> "" Then Util.sqlExecute(Statement, Connection)
            Next
        Next
    End Sub

    ''' <summary>The report's table rows as text, cell by cell, e.g. "Summary 3 260.00".</summary>
    Public Shared Function Rows(ByVal Html As String) As List(Of String)
        Return Regex.Split(Html, "<tr").Select(Function(Row) Regex.Replace(Regex.Replace(Row, "<[^>]*>|^[^>]*>", " "), "\s+", " ").Trim()).Where(Function(Row) Row <> "").ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Util.sqlExecute("DROP DATABASE " & Name, Connection)
        Connection.Dispose()
    End Sub
End Class
