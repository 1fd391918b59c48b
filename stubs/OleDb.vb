' Stand-in for System.Data.OleDb under Mono, which does not implement OleDb (every member throws):
' hands on to unixODBC through Mono's ODBC (the types of Odbc.vb). A Jet connection string
' ("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=F") opens F with the SQLite3 ODBC driver: an
' SQLite file stands in for the Access file. A SQLOLEDB one opens MariaDB, standing in for
' SQL Server, in sql_mode MSSQL (which reads [names]), strict as SQL Server is. Only what the
' engine cannot read is rewritten: SELECT TOP n, and for MariaDB sys.tables and the SQL Server
' DDL extras. SQL that fails on Access or SQL Server fails here too.
Imports System.Data.Common
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Inherits Odbc.OdbcConnection
        Public Sub New(Optional cs As String = "")
            MyBase.New(cs)
        End Sub
        Friend Overrides Function Target() As String
            Return OdbcTarget(ConnectionString)
        End Function
        Friend Overrides Function Fix(sql As String) As String
            sql = Regex.Replace(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?);?\s*$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Target().StartsWith("Driver=SQLite3") Then Return sql
            sql = Regex.Replace(sql, "\bsys\.tables\b", "(SELECT table_name AS Name FROM information_schema.tables WHERE table_schema = DATABASE() AND table_type = 'BASE TABLE') AS sys_tables", RegexOptions.IgnoreCase)
            If Not Regex.IsMatch(sql, "^\s*(CREATE|ALTER)\s+TABLE\b", RegexOptions.IgnoreCase) Then Return sql
            For Each r In {
                    ({"\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "AUTO_INCREMENT"}),
                    ({"\bCLUSTERED\b", ""}),
                    ({"\bWITH\s*\([^)]*\)", ""}),
                    ({"\bON\s*\[PRIMARY\]", ""}),
                    ({"\]\s+\[(\w+)\]", "] $1"})} ' a bracketed type name after a [column]
                sql = Regex.Replace(sql, r(0), r(1), RegexOptions.IgnoreCase)
            Next
            Return sql
        End Function

        ' The ODBC connection string for an OLE DB (Jet or SQLOLEDB) or SqlClient one.
        Friend Shared Function OdbcTarget(cs As String) As String
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = cs}
            Dim v = Function(k As String) If(b.ContainsKey(k), CStr(b(k)), "")
            If v("Provider").StartsWith("Microsoft.Jet", StringComparison.OrdinalIgnoreCase) Then
                Return "Driver=SQLite3;NoCreat=1;Database=" & v("Data Source").Replace("\", "/")
            End If
            Dim server = (v("Server") & ",3306").Split(","c)
            Dim user = v("UID") & v("User Id"), pwd = v("PWD") & v("Password"), socket = ""
            If v("Integrated Security") & v("Trusted_Connection") <> "" Then
                ' The OS user, whom MariaDB knows by its local socket (unix_socket), as SQL Server
                ' knows the Windows user.
                user = Environment.UserName
                pwd = ""
                If server(0) = "127.0.0.1" Then server(0) = "localhost"
                socket = ";Socket=/run/mysqld/mysqld.sock"
            End If
            Return $"Driver=MariaDB Unicode;Server={server(0)};Port={server(1)};Database={v("Database")};UID={user};PWD={pwd}{socket};InitStmt={{SET SESSION sql_mode='MSSQL,STRICT_TRANS_TABLES'}}"
        End Function
    End Class

    Public Class OleDbCommand
        Inherits Odbc.OdbcCommand
        Public Sub New(Optional sql As String = "", Optional con As OleDbConnection = Nothing)
            MyBase.New(sql, con)
        End Sub
        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Make())
        End Function
    End Class

    Public Class OleDbDataReader
        Inherits Odbc.OdbcDataReader
        Friend Sub New(cmd As DbCommand)
            MyBase.New(cmd)
        End Sub
    End Class
End Namespace
