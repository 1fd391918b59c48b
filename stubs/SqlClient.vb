' Stand-in for System.Data.SqlClient under Mono, where no SQL Server is at hand: MariaDB stands
' in for it, opened through the OleDb stand-in (OleDb.vb), which maps "Server=H,P;User Id=..;
' Password=.." or "Trusted_Connection=True" (the OS user) and reads [names] in sql_mode MSSQL.
Namespace Global.System.Data.SqlClient
    Public Class SqlConnection
        Inherits OleDb.OleDbConnection
        Public Sub New(cs As String)
            MyBase.New(cs)
        End Sub
        Public Function CreateCommand() As SqlCommand
            Return New SqlCommand With {.Connection = Me}
        End Function
    End Class

    Public Class SqlCommand
        Inherits Odbc.OdbcCommand
    End Class
End Namespace
