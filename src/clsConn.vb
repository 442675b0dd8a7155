Imports System.Data.SqlClient
Imports System.Data.OleDb

Namespace clsConn

    ''' <summary>
    ''' 数据库访问类：本地的系统库（Jet 文件）与 SQL Server。
    ''' </summary>
    Public Class clsConn
        ''' <summary>
        ''' DBServer and DBUser are read only by ConnSQL; DBName is the Jet file path for AccessLink
        ''' and the catalog for ConnSQL, and DBPass serves as the password for both.
        ''' </summary>
        Public DBServer As String
        Public DBUser As String
        Public DBPass As String
        Public DBName As String
        ''' <summary>
        ''' Only ConnSQL and ExecSQL set this, and only on failure; nothing clears it, so after a
        ''' later success it still holds the old message.
        ''' </summary>
        Public ErrMsg As String

        '## 打开本地数据库文件 DBName，密码 DBPass。
        Public Function AccessLink() As OleDbConnection
            ' Unlike ConnSQL, a failed Open is not caught here and reaches the caller. On success
            ' the caller owns the open connection and must close it.
            Dim cn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBName & ";Jet OLEDB:Database Password=" & DBPass)
            cn.Open()
            Return cn
        End Function

        '## 本地库查询，Values 依次代替语句中的 ?。
        Public Function GetDROle(ByVal sSQL As String, ByVal cn As OleDbConnection, ByVal ParamArray Values() As Object) As OleDbDataReader
            ' Neither this method nor ExecSQLOle closes cn or the reader, so one connection can
            ' serve several calls in turn, as PingTaiZHuCe does.
            Return OleCommand(sSQL, cn, Values).ExecuteReader()
        End Function

        '## 本地库执行语句，返回影响的行数。
        Public Function ExecSQLOle(ByVal sSQL As String, ByVal cn As OleDbConnection, ByVal ParamArray Values() As Object) As Integer
            Return OleCommand(sSQL, cn, Values).ExecuteNonQuery()
        End Function

        ''' <summary>
        ''' Every parameter is named "?" and added in the order of Values, so binding goes by
        ''' position: Values(0) fills the first ? in sSQL. An empty Values adds none.
        ''' </summary>
        Private Function OleCommand(ByVal sSQL As String, ByVal cn As OleDbConnection, ByVal Values() As Object) As OleDbCommand
            Dim cmd As New OleDbCommand(sSQL, cn)
            For Each Value As Object In Values
                cmd.Parameters.AddWithValue("?", Value)
            Next
            Return cmd
        End Function

        '## 连接 SQL Server，失败时返回 Nothing，原因在 ErrMsg。
        Public Function ConnSQL() As SqlConnection
            ' With pooling off, each Close ends the session for real, which matters because
            ' ExecSQL opens a fresh connection for every batch.
            Dim cn As New SqlConnection(New SqlConnectionStringBuilder With {.DataSource = DBServer, .InitialCatalog = DBName, .UserID = DBUser, .Password = DBPass, .Pooling = False}.ConnectionString)
            Try
                cn.Open()
                Return cn
            Catch ex As Exception
                ErrMsg = ex.Message
                Return Nothing
            End Try
        End Function

        Public Function GetDR(ByVal sSQL As String, ByVal cn As SqlConnection) As SqlDataReader
            Return New SqlCommand(sSQL, cn).ExecuteReader()
        End Function

        '## 在自己的连接上执行一个批处理。
        Public Function ExecSQL(ByVal sSQL As String) As Boolean
            ' False means either the connection or the statement failed, and ErrMsg tells which;
            ' the Finally closes the connection in both the success and error paths.
            Dim cn As SqlConnection = ConnSQL()
            If cn Is Nothing Then Return False
            Try
                Call New SqlCommand(sSQL, cn).ExecuteNonQuery()
                Return True
            Catch ex As Exception
                ErrMsg = ex.Message
                Return False
            Finally
                cn.Close()
            End Try
        End Function

        '## 执行脚本文件：Field(i) 代替文件中的每个 Values(i)，按 GO 行分批执行。
        Public Function ExecSQLFileWithValue(ByVal sFile As String, ByVal Values() As String, ByVal Field() As String) As Boolean
            Dim sText As String = IO.File.ReadAllText(sFile)
            ' Values(i) and Field(i) are paired by index, so Field needs at least as many entries.
            ' Replace is case-sensitive here and runs in order, so a later Values(i) can also
            ' match text that an earlier Field put in. For example, {"@DB"} with {"Demo"} turns
            ' every "@DB" into "Demo".
            For i As Integer = 0 To Values.GetUpperBound(0)
                sText = Replace(sText, Values(i), Field(i))
            Next
            ' Multiline lets ^ and $ match at each line, so only a line holding nothing but GO
            ' (any case, spaces allowed) splits the text. That line is dropped, and "GO 5" does
            ' not split.
            Dim sBatches() As String = Text.RegularExpressions.Regex.Split(sText, "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each sBatch As String In sBatches
                ' Each batch gets its own connection through ExecSQL, and blank pieces are
                ' skipped. The loop stops at the first failure, and batches already run stay
                ' applied.
                If Trim(sBatch) <> "" AndAlso Not ExecSQL(sBatch) Then Return False
            Next
            Return True
        End Function
    End Class

End Namespace
