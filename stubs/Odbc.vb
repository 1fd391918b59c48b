' Stand-in for System.Data.Odbc under Mono: Mono's ODBC classes work, but their GetSchema throws
' (Mono's System.Data lacks the ODBC metadata). These types hand every call on to Mono's ODBC,
' reached through DbProviderFactories so that its names do not clash with these, and answer
' GetSchema("Tables"/"Views") from the driver's catalog (SQLTables of unixODBC). OleDb.vb and
' SqlClient.vb build on them.
Imports System.Data.Common
Imports System.Text

Namespace Global.System.Data.Odbc
    Public Class OdbcConnection
        Implements IDisposable
        Friend ReadOnly C As DbConnection = DbProviderFactories.GetFactory("System.Data.Odbc").CreateConnection()
        Public Property ConnectionString As String
        Public Sub New(Optional cs As String = "")
            ConnectionString = cs
        End Sub
        ' The ODBC connection string and the SQL as the engine behind it reads them.
        Friend Overridable Function Target() As String
            Return ConnectionString
        End Function
        Friend Overridable Function Fix(sql As String) As String
            Return sql
        End Function
        Public Sub Open()
            C.ConnectionString = Target()
            C.Open()
        End Sub
        Public Sub Close()
            C.Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            C.Dispose()
        End Sub
        Public Function GetSchema(collection As String) As DataTable
            ' Any collection name but "Views" gives the table list, and the table has only
            ' TABLE_NAME and TABLE_TYPE, unlike the library, which also returns TABLE_CAT,
            ' TABLE_SCHEM and REMARKS and throws on unknown names.
            Return OdbcCatalog.Tables(Target(), If(collection = "Views", "VIEW", "TABLE"))
        End Function
    End Class

    Public Class OdbcParameterCollection
        Friend ReadOnly Values As New List(Of Object)
        ''' <summary>
        ''' The name is ignored and nothing is returned, unlike the library's AddWithValue, which
        ''' returns the new OdbcParameter; values bind in the order they were added, as they do
        ''' there.
        ''' </summary>
        Public Sub AddWithValue(name As String, value As Object)
            Values.Add(value)
        End Sub
        Public Sub Clear()
            Values.Clear()
        End Sub
    End Class

    Public Class OdbcCommand
        Implements IDisposable
        Public Property CommandText As String
        Public Property Connection As OdbcConnection
        Public ReadOnly Property Parameters As New OdbcParameterCollection
        Public Sub New(Optional sql As String = "", Optional con As OdbcConnection = Nothing)
            CommandText = sql
            Connection = con
        End Sub
        Friend Function Make() As DbCommand
            ' A command with no Connection fails here with a NullReferenceException, where the
            ' library throws an InvalidOperationException.
            Dim cmd As DbCommand = Connection.C.CreateCommand()
            cmd.CommandText = Connection.Fix(CommandText)
            For Each v In Parameters.Values
                Dim p As DbParameter = cmd.CreateParameter()
                p.Value = v
                cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function
        Public Function ExecuteNonQuery() As Integer
            Using cmd = Make()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
        Public Function ExecuteScalar() As Object
            Using cmd = Make()
                Return cmd.ExecuteScalar()
            End Using
        End Function
        Public Function ExecuteReader() As OdbcDataReader
            Return New OdbcDataReader(Make())
        End Function
        ''' <summary>
        ''' This body is empty, unlike the library's, which releases the command; each Execute call
        ''' here builds and disposes its own inner command.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OdbcDataReader
        Implements IDisposable
        Friend ReadOnly Cmd As DbCommand, R As DbDataReader
        Friend Sub New(cmd As DbCommand)
            Me.Cmd = cmd
            R = cmd.ExecuteReader()
        End Sub
        Public ReadOnly Property HasRows As Boolean
            Get
                Return R.HasRows
            End Get
        End Property
        Public Function Read() As Boolean
            Return R.Read()
        End Function
        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                Return R(i)
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return R(name)
            End Get
        End Property
        Public ReadOnly Property FieldCount As Integer
            Get
                Return R.FieldCount
            End Get
        End Property
        Public Function GetName(i As Integer) As String
            Return R.GetName(i)
        End Function
        Public Sub Close()
            R.Close()
            Cmd.Dispose()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    ' The driver's table list through unixODBC itself: SQLTables on a connection of its own.
    Friend Module OdbcCatalog
        Private Declare Function SQLAllocHandle Lib "libodbc.so.2" (kind As Short, parent As IntPtr, ByRef h As IntPtr) As Short
        Private Declare Function SQLSetEnvAttr Lib "libodbc.so.2" (env As IntPtr, attr As Integer, value As IntPtr, length As Integer) As Short
        Private Declare Ansi Function SQLDriverConnect Lib "libodbc.so.2" (dbc As IntPtr, wnd As IntPtr, cs As String, csLen As Short, outCs As IntPtr, outMax As Short, ByRef outLen As Short, completion As UShort) As Short
        Private Declare Ansi Function SQLTables Lib "libodbc.so.2" (stmt As IntPtr, cat As StringBuilder, catLen As Short, schem As IntPtr, schemLen As Short, table As String, tableLen As Short, kinds As String, kindsLen As Short) As Short
        Private Declare Ansi Function SQLGetConnectAttr Lib "libodbc.so.2" (dbc As IntPtr, attr As Integer, buf As StringBuilder, bufLen As Integer, ByRef outLen As Integer) As Short
        Private Declare Function SQLFetch Lib "libodbc.so.2" (stmt As IntPtr) As Short
        Private Declare Ansi Function SQLGetData Lib "libodbc.so.2" (stmt As IntPtr, col As UShort, target As Short, buf As StringBuilder, bufLen As IntPtr, ByRef ind As IntPtr) As Short
        Private Declare Function SQLDisconnect Lib "libodbc.so.2" (dbc As IntPtr) As Short
        Private Declare Function SQLFreeHandle Lib "libodbc.so.2" (kind As Short, h As IntPtr) As Short

        Function Tables(cs As String, type As String) As DataTable
            Dim t As New DataTable("Tables"), env, dbc, stmt As IntPtr, n As Short, ind As IntPtr
            t.Columns.Add("TABLE_NAME")
            t.Columns.Add("TABLE_TYPE")
            SQLAllocHandle(1, IntPtr.Zero, env)
            SQLSetEnvAttr(env, 200, New IntPtr(3), 0) ' ODBC 3
            SQLAllocHandle(2, env, dbc)
            Try
                If SQLDriverConnect(dbc, IntPtr.Zero, cs, -3, IntPtr.Zero, 0, n, 0) < 0 Then Throw New InvalidOperationException("ODBC connection failed: " & cs)
                Dim db As New StringBuilder(256)
                SQLGetConnectAttr(dbc, 109, db, db.Capacity, 0) ' the current database only
                SQLAllocHandle(3, dbc, stmt)
                SQLTables(stmt, db, -3, IntPtr.Zero, 0, "%", -3, type, -3)
                Dim name As New StringBuilder(512), kind As New StringBuilder(64)
                Do
                    Dim rc As Short = SQLFetch(stmt)
                    If rc <> 0 AndAlso rc <> 1 Then Exit Do
                    SQLGetData(stmt, 3, 1, name, New IntPtr(name.Capacity), ind)
                    SQLGetData(stmt, 4, 1, kind, New IntPtr(kind.Capacity), ind)
                    t.Rows.Add(name.ToString(), kind.ToString())
                Loop
                SQLFreeHandle(3, stmt)
                SQLDisconnect(dbc)
            Finally
                SQLFreeHandle(2, dbc)
                SQLFreeHandle(1, env)
            End Try
            Return t
        End Function
    End Module
End Namespace
