' Builds connection strings for Jet .mdb files, SQL Server, ODBC DSNs and OraOLEDB, tests them,
' and creates or inspects the contact tables and the LastSync table. The builder functions only
' assemble text. The test, listing, creation and lookup functions each open and close their own
' connection from such a string. ExeCuteQuery and DbRowExist instead work on a command or
' connection the caller has already opened. The Get_InI setting Typ picks Jet or SQL Server DDL,
' so the connection string passed in must point at the matching engine. The ad* constants mirror
' ADO enum values as plain numbers.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient


Module mdlDatabase

    Public DataBaseSetting_In_Ordnung As Boolean

    ''' <summary>
    ''' Numeric values of ADO's CursorTypeEnum; declared without As, so these and the lock constants
    ''' below are Integer constants, unlike the Short constants that follow.
    ''' </summary>
    Public Const adOpenDynamic = 2
    Public Const adOpenForwordOnly = 0
    Public Const adOpenKeyset = 1
    Public Const adOpenStatic = 3

    ''' <summary>
    ''' ADO LockTypeEnum values, from read-only (1) up to batch optimistic (4).
    ''' </summary>
    Public Const adLockBatchOptimistic = 4
    Public Const adLockOptimistic = 3
    Public Const adLockPessimistic = 2
    Public Const adLockReadOnly = 1
    ' DataTypeEnum
    Public Const adEmpty As Short = &H0
    ''' <summary>
    ''' ADO DataTypeEnum codes typed as Short, matching the numeric field-type codes ADO reports;
    ''' for example adVarWChar is &amp;HCA, which is 202.
    ''' </summary>
    Public Const adSmallInt As Short = &H2
    Public Const adInteger As Short = &H3
    Public Const adSingle As Short = &H4
    Public Const adDouble As Short = &H5
    Public Const adCurrency As Short = &H6
    Public Const adDate As Short = &H7
    Public Const adBSTR As Short = &H8
    Public Const adIDispatch As Short = &H9
    Public Const adError As Short = &HA
    Public Const adBoolean As Short = &HB
    Public Const adVariant As Short = &HC
    Public Const adIUnknown As Short = &HD
    Public Const adDecimal As Short = &HE
    Public Const adTinyInt As Short = &H10
    Public Const adUnsignedTinyInt As Short = &H11
    Public Const adUnsignedSmallInt As Short = &H12
    Public Const adUnsignedInt As Short = &H13
    Public Const adBigInt As Short = &H14
    Public Const adUnsignedBigInt As Short = &H15
    Public Const adFileTime As Short = &H40
    Public Const adGUID As Short = &H48
    Public Const adBinary As Short = &H80
    Public Const adChar As Short = &H81
    Public Const adWChar As Short = &H82
    Public Const adNumeric As Short = &H83
    Public Const adUserDefined As Short = &H84
    Public Const adDBDate As Short = &H85
    Public Const adDBTime As Short = &H86
    Public Const adDBTimeStamp As Short = &H87
    Public Const adChapter As Short = &H88
    Public Const adPropVariant As Short = &H8A
    Public Const adVarNumeric As Short = &H8B
    Public Const adVarChar As Short = &HC8
    Public Const adLongVarChar As Short = &HC9
    Public Const adVarWChar As Short = &HCA
    Public Const adLongVarWChar As Short = &HCB
    Public Const adVarBinary As Short = &HCC
    Public Const adLongVarBinary As Short = &HCD
    ''' <summary>
    ''' A flag bit rather than a type of its own: it is ORed onto one of the codes above, so adArray
    ''' Or adInteger gives &amp;H2003.
    ''' </summary>
    Public Const AdArray As Short = &H2000
    ' ParameterAttributesEnum
    Public Const adParamUnknown As Short = &H0
    Public Const adParamInput As Short = &H1
    ''' <summary>
    ''' &amp;H3 is adParamInput (&amp;H1) Or adParamOutput (&amp;H2).
    ''' </summary>
    Public Const adParamInputOutput As Short = &H3
    Public Const adParamOutput As Short = &H2
    Public Const adParamReturnValue As Short = &H4
    ' CommandTypeEnum
    Public Const adCmdUnspecified As Short = &HFFFFFFFF ' Does not specify command type.
    Public Const adCmdText As Short = &H1 ' Evaluates CommandText as a textual definition of a command or stored procedure call.
    Public Const adCmdTable As Short = &H2 ' Evaluates CommandText as a table name.
    Public Const adCmdStoredProc As Short = &H4 ' Evaluates CommandText as a stored procedure name.
    Public Const adCmdUnknown As Short = &H8 ' Default. Unknown.
    Public Const adCmdFile As Short = &H100 ' Evaluates CommandText as the file name of a persistently stored Recordset. Used with Recordset.Open or Requery only.
    Public Const adCmdTableDirect As Short = &H200 ' Evaluates CommandText as a table name whose columns are all returned. Used with Recordset.Open or Requery only. To use the Seek method, the Recordset must be opened with adCmdTableDirect. This value cannot be combined with the ExecuteOptionEnum value adAsyncExecute.
    ' ExecuteOptionsEnum
    Public Const adAsyncExecute As Short = 16
    ''' <summary>
    ''' Each of these is a single bit (16, 32, 64, 128, 1024), so several can be combined with Or.
    ''' </summary>
    Public Const adAsyncFetch As Short = 32
    Public Const adAsyncFetchNonBlocking As Short = 64
    Public Const adExecuteNoRecords As Short = 128
    Public Const adExecuteStream As Short = 1024
    ' PersistFormatEnum
    Public Const adPersistADTG As Short = &H0
    Public Const adPersistXML As Short = &H1
    ''' <summary>
    ''' Shares the value 1 with adPersistXML, so the two cannot be told apart once passed on.
    ''' </summary>
    Public Const adPersistADO As Short = &H1
    Public Const adPersistProviderSpecific As Short = &H2

    ' ConnectModeEnum
    Public Const adModeUnknown As Short = &H0 ' Default. Indicates that the permissions have not yet been set or cannot be determined. 
    Public Const adModeRead As Short = &H1 ' Indicates read-only permissions. 
    Public Const adModeWrite As Short = &H2 ' Indicates write-only permissions. 
    ''' <summary>
    ''' &amp;H3 is adModeRead (&amp;H1) Or adModeWrite (&amp;H2).
    ''' </summary>
    Public Const adModeReadWrite As Short = &H3 ' Indicates read/write permissions. 
    Public Const adModeShareDenyRead As Short = &H4 ' Prevents others from opening a connection with read permissions. This setting cannot be combined with adModeRead or adModeReadWrite.
    Public Const adModeShareDenyWrite As Short = &H8 ' Prevents others from opening a connection with write permissions. This setting cannot be combined with adModeWrite or adModeReadWrite.
    ''' <summary>
    ''' &amp;HC is adModeShareDenyRead (&amp;H4) Or adModeShareDenyWrite (&amp;H8).
    ''' </summary>
    Public Const adModeShareExclusive As Short = &HC ' Prevents others from opening a connection. This setting cannot be combined with the other Share options.
    Public Const adModeShareDenyNone As Short = &H10 ' Prevents others from opening a connection with any permissions. This setting cannot be combined with the other Share options. 
#Region " DB Main Funktionen "


    ''' <summary>
    ''' Reports whether an ODBC connection string can be opened right now; it returns True or False
    ''' and raises no message box.
    ''' </summary>
    Public Function TestConnectionODBC(DSNStrg As String) As Boolean
        Dim con As New OdbcConnection(DSNStrg)
        ' The string is logged through OhnePasswort, so any PWD= or Password= value appears as ***
        ' in the log.
        WriteLogFile(OhnePasswort(DSNStrg))
        Try
            ' Open is followed at once by Close: success only proves that the string worked at
            ' that moment, and no connection is kept.
            con.Open()
            con.Close()
            Return True
        Catch ex As Exception
            ' Any failure, such as an unknown DSN or wrong credentials, becomes False and the
            ' exception text is discarded.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a DSN-based ODBC string; for DSN "MyDsn", user "u1" and password "pw" it returns
    ''' "DSN=MyDsn;UID=u1;PWD=pw;".
    ''' </summary>
    Public Function CreateConnenctionODBC(ByVal DSNStrg As String, ByVal User As String, ByVal Passwort As String) As String
        Dim Ret As String = ""
        ' All three parts are required; if any one is empty the result is "" instead of a partial
        ' string.
        If (DSNStrg = "") Or (User = "") Or (Passwort = "") Then Return Ret
        Ret = "DSN=" & DSNStrg & ";"
        If User <> "" Then Ret = Ret & "UID=" & User & ";"
        If Passwort <> "" Then Ret = Ret & "PWD=" & Passwort & ";"
        Return Ret
    End Function

    ''' <summary>
    ''' Builds a Jet 4.0 OLE DB string for an .mdb file; for "k.mdb" with no password it returns
    ''' "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=k.mdb;Persist Security Info=False;".
    ''' </summary>
    Public Function CreateConnenctionAccess(Path As String, Passwort As String) As String
        Dim Ret As String = ""
        If Path = "" Then Return ""
        Ret = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path & ";"
        ' A non-empty password is added as the Jet database password; otherwise the string gets
        ' Persist Security Info=False instead.
        If Passwort <> "" Then
            Ret = Ret & "Jet OLEDB:Database Password=" & Passwort & ";"
        Else
            Ret = Ret & "Persist Security Info=False;"
        End If
        Return Ret
    End Function


    ''' <summary>
    ''' Opens a SqlClient connection to the server alone to check reachability and login. It is
    ''' declared without As, so the Boolean comes back boxed in an Object.
    ''' </summary>
    Public Function Test_MSSQLServer_Connection(Server As String, Port As String, Username As String, Passwort As String, Direkt As Boolean)
        Dim ret As Boolean = False
        ' The port is appended in SqlClient's host,port form: server "db01" with port "1433"
        ' becomes "db01,1433".
        If Not Port = "" Then Server = Server & "," & Port
        Dim Conn As String
        ' Direkt True means a SQL login with user and password; False means Windows integrated
        ' security, and the user and password are then ignored.
        If Direkt Then
            ' Database= is left empty, so no particular database is required for the test to pass.
            Conn = "Server=" & Server & ";" & "Database=;User Id=" & Username & ";Password=" & Passwort & ";"
        Else
            Conn = "Server=" & Server & ";Database=;Trusted_Connection = True"
        End If
        Dim con As New SqlConnection(Conn)
        Try
            con.Open()
            ret = True
        Catch ex As Exception
            ' The server's or driver's error text is shown to the user, and ret stays False.
            MessageBox.Show(ex.Message)
        End Try
        ' Placed after the Try so it runs on both paths; Close on a connection that never opened
        ' does not throw.
        con.Close()
        Return ret
    End Function


    ''' <summary>
    ''' Creates a new .mdb with both DalmetroKontakte, including Extra1 and Extra2, and LastSync.
    ''' Returns True only when both CREATE TABLE statements succeed. If the file already exists, the
    ''' catalog creation throws and nothing is built. If LastSync fails, DalmetroKontakte stays in the
    ''' file even though False is returned.
    ''' </summary>
    Public Function CreateAccessDatabase(DBPath As String)
        Dim erg As Boolean = False
        Dim cat As ADOX.Catalog
        ' The three nested Try blocks separate the failure points: creating the file, opening it,
        ' and running the DDL. Each one shows its own MessageBox and leaves erg False.
        Try
            cat = New ADOX.Catalog
            ' ADOX creates the empty .mdb file itself; the tables are then added over a separate
            ' OleDb connection.
            cat.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath)
            Try
                Dim con As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath & ";Persist Security Info=True")
                con.Open()
                Try
                    Dim cmd As New OleDbCommand("")
                    cmd.Connection = con
                    ' COUNTER is Jet's auto-increment type, so ID numbers itself as rows are
                    ' inserted.
                    cmd.CommandText = "CREATE TABLE [DalmetroKontakte] ([ID] COUNTER PRIMARY KEY, [Firma] TEXT(50) NULL, [Name] TEXT(50) NULL, [Vorname] TEXT(50) NULL, [Strasse] TEXT(50) NULL, [PLZ] TEXT(50) NULL, [Ort] TEXT(50) NULL, [Telefon_Privat] TEXT(50) NULL, [Telefon_Geschaeft] TEXT(50) NULL, [Mobiltelefon1] TEXT(50) NULL, [Mobiltelefon2]TEXT(50) NULL, [EMail] TEXT(50) NULL, [Extra1] TEXT(50) NULL, [Extra2] TEXT(50) NULL, [FromDatabase] INT NULL, [IDNumber] INT NULL);"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "CREATE TABLE [LastSync] ([ID] COUNTER PRIMARY KEY, [Datum] date NULL);"
                    cmd.ExecuteNonQuery()
                    Console.WriteLine("Tabelle erstellt")
                    erg = True
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                End Try
                ' Close and Dispose run whether the DDL succeeded or not; they are skipped only
                ' when con.Open throws, because control then jumps to the middle Catch.
                con.Close()
                con.Dispose()
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return erg
    End Function


    ''' <summary>
    ''' Connects to the server without a database and issues CREATE DATABASE. Authentication and
    ''' port handling match Test_MSSQLServer_Connection, and the Boolean result is likewise returned
    ''' as an Object.
    ''' </summary>
    Public Function CreateMSSQLDatabase(Server As String, Database As String, Port As String, Username As String, Passwort As String, Direkt As Boolean)
        Dim ret As Boolean = False
        If Not Port = "" Then Server = Server & "," & Port
        Dim Conn As String
        If Direkt Then
            Conn = "Server=" & Server & ";" & "Database=;User Id=" & Username & ";Password=" & Passwort & ";"
        Else
            Conn = "Server=" & Server & ";Database=;Trusted_Connection = True"
        End If
        Dim con As New SqlConnection(Conn)
        Try
            con.Open()
            Dim cmd As SqlCommand = con.CreateCommand
            Dim SQL As String
            ' The name is bracket-quoted with every ] doubled, so "Kd]X" becomes CREATE DATABASE
            ' [Kd]]X] and cannot end the identifier early.
            SQL = "CREATE DATABASE [" & Replace(Database, "]", "]]") & "]"
            Try
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
                ret = True
            Catch ex As Exception
                ' Reached when the server refuses the statement, for example because the database
                ' already exists or the login lacks permission; ret stays False.
                MessageBox.Show(ex.Message)
            End Try
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        ' Runs after both Try blocks, including when Open failed.
        con.Close()
        Return ret
    End Function

    ''' <summary>
    ''' Produces an OLE DB (SQLOLEDB) string for use with OleDbConnection, not a SqlClient one.
    ''' Server "srv", port "1433", database "kd" and Direkt False give
    ''' "PROVIDER=SQLOLEDB;SERVER=srv,1433;DATABASE=kd;INTEGRATED SECURITY=SSPI".
    ''' </summary>
    Public Function CreateConnenctionSQL(Server As String, Database As String, Port As String, Username As String, Passwort As String, Direkt As Boolean) As String
        ' Both server and database are required; the port is optional.
        If (Server = "") Or (Database = "") Then Return ""
        Dim Ret As String = ""
        If Not Port = "" Then Server = Server & "," & Port
        If Direkt = False Then
            Ret = "PROVIDER=SQLOLEDB;SERVER=" & Server & ";DATABASE=" & Database & ";INTEGRATED SECURITY=SSPI"
        Else
            Ret = "PROVIDER=SQLOLEDB;Server=" & Server & ";Database=" & Database & ";UID=" & Username & ";PWD=" & Passwort & ";"
        End If
        Return Ret
    End Function


    Public Function CreateConnenctionOracle(Server As String, Database As String, Username As String, Passwort As String) As String
        Dim Ret As String
        ' Only the host comes from the caller; the rest of the dbq value is fixed text, so server
        ' "ora1" gives dbq=ora1:1521/XE. Unlike the other builders this one checks no input, so
        ' empty arguments still produce a string.
        Ret = "Provider=OraOLEDB.Oracle;dbq=" & Server & ":1521/XE;Database=" & Database & ";"
        Ret = Ret & "User Id=" & Username & ";Password=" & Passwort & ";"
        Return Ret
    End Function

    ''' <summary>
    ''' Returns a password-protected Jet connection string for the path read through Get_InI, or ""
    ''' when File_Exist rejects that path.
    ''' </summary>
    Public Function Create_Prüf_Connection() As String
        Dim AccessPath As String
        ' The third argument, vorwahlen.mdb under the startup folder, is handed to Get_InI
        ' together with the section and key names.
        AccessPath = Get_InI("Settings", "Datenbank", AddBackslash(Application.StartupPath, "\") & "vorwahlen.mdb")
        If File_Exist(AccessPath) Then
            Return CreateConnenctionAccess(AccessPath, "sysanex-gbr")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Like Create_Prüf_Connection, but the path comes from Search_Internal_AccessDB and no
    ''' password is used, so the string ends with Persist Security Info=False.
    ''' </summary>
    Public Function Create_Connection() As String
        Dim AccessPath As String
        AccessPath = Search_Internal_AccessDB()
        If File_Exist(AccessPath) Then
            Return CreateConnenctionAccess(AccessPath, "")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Fills cmb with "Bitte wählen" at index 0 followed by the user tables of an OLE DB source. It
    ''' returns True only if at least one table was added.
    ''' </summary>
    Public Function List_AccessTables(cmb As ComboBox, ConnectionStrg As String) As Boolean

        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand

        ' The list is cleared first, so repeated calls do not pile up entries.
        cmb.Items.Clear()
        cmb.Items.Add("Bitte wählen")
        con.ConnectionString = ConnectionStrg


        List_AccessTables = False
        Try
            con.Open()

            ' GetSchema("Tables") returns one row per schema object; only rows with TABLE_TYPE
            ' "TABLE" are kept, so views and system tables are skipped.
            Dim schemaTable As DataTable = con.GetSchema("Tables")
            For Each row As DataRow In schemaTable.Rows
                If row("TABLE_TYPE") = "TABLE" Then
                    cmb.Items.Add(row("TABLE_NAME").ToString)
                End If
            Next
            ' The count must exceed 1 because the placeholder already takes one item.
            If cmb.Items.Count > 1 Then
                List_AccessTables = True
            End If
            con.Close()
        Catch ex As Exception
            con.Close()
            ' The exception's trace runs from the throw point up to this method, so frame
            ' FrameCount - 1 is this method. Its line number is the statement here that failed,
            ' and it is 0 when no debug symbols are present.
            Dim trace As New StackTrace(ex, True)
            Dim frame As StackFrame = trace.GetFrame(trace.FrameCount - 1)
            Dim lineNumber As Integer = frame.GetFileLineNumber()
            Dim methodName As String = frame.GetMethod().Name
            Dim fileName As String = frame.GetFileName()
            ' When IsExecutedInIDE returns True, the details go to a MessageBox titled PKtName;
            ' otherwise they go to WriteErrorLogFile. Either way the function returns False.
            If IsExecutedInIDE() Then
                MessageBox.Show("Fehler in " & ExtractFileName(fileName) & vbCrLf & "Methode: " & methodName & vbCrLf & "Zeile " & lineNumber & vbCrLf & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
            Else
                WriteErrorLogFile(methodName, ExtractFileName(fileName), CStr(lineNumber), ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' The ODBC counterpart for views: it adds the same placeholder, keeps rows whose TABLE_TYPE is
    ''' "VIEW", and reports errors the same way.
    ''' </summary>
    Public Function List_ViewsODBC(cmb As ComboBox, ConnectionStrg As String) As Boolean

        Dim con As New OdbcConnection
        Dim cmd As New OdbcCommand

        cmb.Items.Clear()
        cmb.Items.Add("Bitte wählen")
        con.ConnectionString = ConnectionStrg


        List_ViewsODBC = False
        Try
            con.Open()
            Dim schemaTable As DataTable = con.GetSchema("Views")
            For Each row As DataRow In schemaTable.Rows
                If row("TABLE_TYPE") = "VIEW" Then
                    cmb.Items.Add(row("TABLE_NAME").ToString)
                End If
            Next
            If cmb.Items.Count > 1 Then
                List_ViewsODBC = True
            End If
            con.Close()
        Catch ex As Exception
            con.Close()
            Dim trace As New StackTrace(ex, True)
            Dim frame As StackFrame = trace.GetFrame(trace.FrameCount - 1)
            Dim lineNumber As Integer = frame.GetFileLineNumber()
            Dim methodName As String = frame.GetMethod().Name
            Dim fileName As String = frame.GetFileName()
            If IsExecutedInIDE() Then
                MessageBox.Show("Fehler in " & ExtractFileName(fileName) & vbCrLf & "Methode: " & methodName & vbCrLf & "Zeile " & lineNumber & vbCrLf & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
            Else
                WriteErrorLogFile(methodName, ExtractFileName(fileName), CStr(lineNumber), ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Appends to cmb only those tables that pass IsDalmetroTable, then selects the first item.
    ''' There is no clearing and no placeholder.
    ''' </summary>
    Public Function List_DalmetroTables(cmb As ComboBox, ConnectionStrg As String) As Boolean

        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand

        con.ConnectionString = ConnectionStrg


        List_DalmetroTables = False
        Try
            con.Open()

            Dim schemaTable As DataTable = con.GetSchema("Tables")
            For Each row As DataRow In schemaTable.Rows
                If row("TABLE_TYPE") = "TABLE" Then
                    ' Each check runs while con stays open and uses ConnectionStrg for its own
                    ' connections, not con.
                    If IsDalmetroTable(row("TABLE_NAME").ToString, ConnectionStrg) = True Then
                        cmb.Items.Add(row("TABLE_NAME").ToString)
                    End If

                End If
            Next
            ' Items already in cmb are kept and counted, so a combo that was not empty beforehand
            ' returns True and selects index 0 even when no table qualifies.
            If cmb.Items.Count > 0 Then
                cmb.SelectedIndex = 0
                List_DalmetroTables = True
            End If
            con.Close()
        Catch ex As Exception
            con.Close()
            Dim trace As New StackTrace(ex, True)
            Dim frame As StackFrame = trace.GetFrame(trace.FrameCount - 1)
            Dim lineNumber As Integer = frame.GetFileLineNumber()
            Dim methodName As String = frame.GetMethod().Name
            Dim fileName As String = frame.GetFileName()
            If IsExecutedInIDE() Then
                MessageBox.Show("Fehler in " & ExtractFileName(fileName) & vbCrLf & "Methode: " & methodName & vbCrLf & "Zeile " & lineNumber & vbCrLf & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
            Else
                WriteErrorLogFile(methodName, ExtractFileName(fileName), CStr(lineNumber), ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks each required column with a separate query, so one call opens up to 14 connections.
    ''' Extra1 and Extra2 are not required, so tables made by CreateDalmetroDataTable, which lack them,
    ''' still count.
    ''' </summary>
    Public Function IsDalmetroTable(TableName As String, ConnectionStrg As String) As Boolean
        IsDalmetroTable = True
        If DbFieldExists("ID", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("Firma", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("Name", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("Vorname", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("Strasse", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("PLZ", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("Ort", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("Telefon_Privat", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("Telefon_Geschaeft", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("Mobiltelefon1", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("Mobiltelefon2", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("EMail", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("FromDatabase", TableName, ConnectionStrg) = False Then Return False
        If DbFieldExists("IDNumber", TableName, ConnectionStrg) = False Then Return False
    End Function


    ''' <summary>
    ''' The ODBC counterpart of List_AccessTables, with the same placeholder, the same filter on
    ''' TABLE_TYPE "TABLE", the same count rule and the same error reporting.
    ''' </summary>
    Public Function List_TablesODBC(cmb As ComboBox, ConnectionStrg As String) As Boolean

        Dim con As New OdbcConnection
        Dim cmd As New OdbcCommand

        cmb.Items.Clear()
        cmb.Items.Add("Bitte wählen")
        con.ConnectionString = ConnectionStrg


        List_TablesODBC = False
        Try
            con.Open()
            Dim schemaTable As DataTable = con.GetSchema("Tables")
            For Each row As DataRow In schemaTable.Rows
                If row("TABLE_TYPE") = "TABLE" Then
                    cmb.Items.Add(row("TABLE_NAME").ToString)
                End If
            Next
            If cmb.Items.Count > 1 Then
                List_TablesODBC = True
            End If
            con.Close()
        Catch ex As Exception
            con.Close()
            Dim trace As New StackTrace(ex, True)
            Dim frame As StackFrame = trace.GetFrame(trace.FrameCount - 1)
            Dim lineNumber As Integer = frame.GetFileLineNumber()
            Dim methodName As String = frame.GetMethod().Name
            Dim fileName As String = frame.GetFileName()
            If IsExecutedInIDE() Then
                MessageBox.Show("Fehler in " & ExtractFileName(fileName) & vbCrLf & "Methode: " & methodName & vbCrLf & "Zeile " & lineNumber & vbCrLf & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
            Else
                WriteErrorLogFile(methodName, ExtractFileName(fileName), CStr(lineNumber), ex.Message)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Lists table names by querying SQL Server's sys.tables over OleDb, sorted by name.
    ''' ConnectionStrg therefore has to be an OLE DB string for SQL Server, such as one from
    ''' CreateConnenctionSQL.
    ''' </summary>
    Public Function List_Schemas(cmb As ComboBox, ConnectionStrg As String) As Boolean
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim reader As OleDbDataReader
        cmb.Items.Clear()
        cmb.Items.Add("Bitte wählen")
        con.ConnectionString = ConnectionStrg
        cmd.Connection = con
        cmd.CommandText = "SELECT Name FROM sys.tables ORDER BY Name"
        List_Schemas = False
        Try
            con.Open()
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    ' The value is added as the raw reader object rather than as a string.
                    cmb.Items.Add(reader("Name"))
                End While
            End If
            reader.Close()
            If cmb.Items.Count > 1 Then
                List_Schemas = True
            End If
            con.Close()
        Catch ex As Exception
            con.Close()
            Dim trace As New StackTrace(ex, True)
            Dim frame As StackFrame = trace.GetFrame(trace.FrameCount - 1)
            Dim lineNumber As Integer = frame.GetFileLineNumber()
            Dim methodName As String = frame.GetMethod().Name
            Dim fileName As String = frame.GetFileName()
            If IsExecutedInIDE() Then
                MessageBox.Show("Fehler in " & ExtractFileName(fileName) & vbCrLf & "Methode: " & methodName & vbCrLf & "Zeile " & lineNumber & vbCrLf & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
            Else
                WriteErrorLogFile(methodName, ExtractFileName(fileName), CStr(lineNumber), ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs SQLStrg on a command the caller owns; the command's connection must already be set and
    ''' open, because nothing here opens or closes it.
    ''' </summary>
    Public Function ExeCuteQuery(SQLStrg As String, cmdto As OleDbCommand) As Boolean
        ExeCuteQuery = False
        Try
            cmdto.CommandText = SQLStrg
            cmdto.ExecuteNonQuery()
            ExeCuteQuery = True
            ' On success the full statement is logged as given, without masking.
            WriteLogFile("Erfolgreich ausgeführt: " & SQLStrg)
        Catch ex As Exception
            ' Failures of statements whose text contains "ALTER TABLE" or "Delete", as InStr
            ' matches them, are not logged at all. Any other failure goes to the error log. In
            ' both cases the result is False.
            If InStr(SQLStrg, "ALTER TABLE") > 0 Or InStr(SQLStrg, "Delete") > 0 Then

            Else
                WriteErrorLogFile("ExeCuteQuery", "", "", ex.Message)
            End If
        End Try

    End Function

    ''' <summary>
    ''' The OLE DB counterpart of TestConnectionODBC: an empty string returns False before anything
    ''' is logged.
    ''' </summary>
    Public Function TestConnection(ConnectionStrg As String) As Boolean
        If ConnectionStrg = "" Then Return False
        WriteLogFile(OhnePasswort(ConnectionStrg))
        Dim testCon As OleDbConnection
        testCon = New OleDbConnection(ConnectionStrg)
        Try
            testCon.Open()
            testCon.Close()
            TestConnection = True
        Catch ex As Exception
            TestConnection = False
        End Try
        ' Runs after both paths; calling Close on a closed connection has no effect.
        testCon.Close()

    End Function

    ''' <summary>
    ''' The connection string as it may go to the log: each password value (PWD, Password, Jet
    ''' OLEDB:Database Password) is replaced by ***.
    ''' </summary>
    Public Function OhnePasswort(ConnectionStrg As String) As String
        ' The pattern allows spaces before = but not after, and replaces everything up to the next
        ' ; or the end of the string. "UID=a;PWD=x1;" becomes "UID=a;PWD=***;", and $1 keeps the
        ' key as it was spelled.
        Return System.Text.RegularExpressions.Regex.Replace(ConnectionStrg, "(PWD|Password)\s*=[^;]*", "$1=***", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function
#End Region

#Region " Database Functions, Tables update,create,remove "


    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a '...' SQL literal; "O'Neil" becomes
    ''' "O''Neil", and an empty string comes back unchanged.
    ''' </summary>
    Public Function SQLExpr(sExpr As String) As String
        Dim idx As Integer


        ' Starting at -1 makes the first search begin at position 1.
        idx = -1
        Do
            ' Each later search starts at idx + 2, past both the quote just found and the one just
            ' inserted, so no quote is doubled twice.
            idx = InStr(idx + 2, sExpr, "'", CompareMethod.Binary)
            If idx > 0 Then
                ' For "O'Neil" with idx 2, Left gives "O'", then a second quote is added, then Mid
                ' from 3 gives "Neil".
                sExpr = Left(sExpr, idx) & "'" & Mid(sExpr, idx + 1)
            End If
        Loop While idx
        SQLExpr = sExpr

    End Function

    ''' <summary>
    ''' Returns the ID of a row in TableName where one of the four phone columns equals SearchValue
    ''' exactly. A result of 0 means no match, missing input or an error alike.
    ''' </summary>
    Public Function SearchKontakte(SearchValue As String, TableName As String, ConnectionStrg As String) As Long
        SearchKontakte = 0
        If SearchValue = "" Then Exit Function
        If TableName = "" Or ConnectionStrg = "" Then Exit Function


        Dim SQL As String
        ' The table name is bracket-quoted with every ] doubled, while the search value goes in
        ' only through parameters.
        SQL = "Select Top 1 * from [" & Replace(TableName, "]", "]]") & "] where (" &
            "[Telefon_Privat] = ? OR " &
            "[Telefon_Geschaeft] = ? OR " &
            "[Mobiltelefon1] = ? OR " &
            "[Mobiltelefon2] = ?)"
        Dim myReader As OleDbDataReader
        Dim con As New OleDbConnection(ConnectionStrg)
        Dim cmd As New OleDbCommand
        Try
            con.Open()
            Try
                cmd.Connection = con
                cmd.CommandText = SQL
                ' OleDb parameters are positional: the names are ignored, and the four values fill
                ' the four ? in order.
                cmd.Parameters.AddWithValue("@Telefon_Privat", SearchValue)
                cmd.Parameters.AddWithValue("@Telefon_Geschaeft", SearchValue)
                cmd.Parameters.AddWithValue("@Mobiltelefon1", SearchValue)
                cmd.Parameters.AddWithValue("@Mobiltelefon2", SearchValue)
                myReader = cmd.ExecuteReader()
                ' TOP 1 lets the loop run at most once; with no ORDER BY, the engine decides which
                ' matching row comes back.
                If myReader.HasRows Then
                    While myReader.Read
                        SearchKontakte = myReader("ID")
                    End While
                End If
                myReader.Close()



            Catch ex As Exception
                Dim trace As New StackTrace(ex, True)
                Dim frame As StackFrame = trace.GetFrame(trace.FrameCount - 1)
                Dim lineNumber As Integer = frame.GetFileLineNumber()
                Dim methodName As String = frame.GetMethod().Name
                Dim fileName As String = frame.GetFileName()
                If IsExecutedInIDE() Then
                    MessageBox.Show("Fehler in " & ExtractFileName(fileName) & vbCrLf & "Methode: " & methodName & vbCrLf & "Zeile " & lineNumber & vbCrLf & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
                Else
                    WriteErrorLogFile(methodName, ExtractFileName(fileName), CStr(lineNumber), ex.Message)
                End If
                ' Closes here because Exit Function skips the Close that follows the inner Try.
                SearchKontakte = 0
                con.Close()
                Exit Function
            End Try
            con.Close()
        Catch ex As Exception
            ' Reached when con.Open fails; the function returns 0 with no message and no log
            ' entry.
            SearchKontakte = 0
        End Try

    End Function

    ''' <summary>
    ''' Creates a contact table that includes Extra1 and Extra2. It returns the table name actually
    ''' used, or "" if the CREATE fails, for example because the table already exists.
    ''' </summary>
    Public Function CreateNewDalmetroDataTable(TableName As String, ConnectionStrg As String) As String
        ' The name is passed through ReplaceTabellenName, and that result is both what goes into
        ' the DDL and what is returned.
        TableName = ReplaceTabellenName(TableName)
        Dim Command As String
        ' Val turns "0", "" or non-numeric text into 0, which selects Jet syntax (COUNTER, TEXT);
        ' any other number, such as "1", selects SQL Server syntax.
        If Val(Get_InI("Settings", "Typ", "0")) = 0 Then
            Command = "CREATE TABLE [" & TableName & "] ([ID] COUNTER PRIMARY KEY, [Firma] TEXT(50) NULL," &
        "[Name] TEXT(50) NULL," &
        "[Vorname] TEXT(50) NULL," &
        "[Strasse] TEXT(50) NULL," &
        "[PLZ] TEXT(50) NULL," &
        "[Ort] TEXT(50) NULL," &
        "[Telefon_Privat] TEXT(50) NULL," &
        "[Telefon_Geschaeft] TEXT(50) NULL," &
        "[Mobiltelefon1] TEXT(50) NULL," &
        "[Mobiltelefon2]TEXT(50) NULL," &
        "[EMail] TEXT(50) NULL," &
        "[Extra1] TEXT(50) NULL," &
        "[Extra2] TEXT(50) NULL," &
        "[FromDatabase] INT NULL," &
        "[IDNumber] INT NULL);"
        Else
            ' The SQL Server variant uses a bigint IDENTITY(1,1) key in a clustered primary key
            ' named PK_ plus the table name, so table Kd gets PK_Kd. EMail, Extra1 and Extra2 hold
            ' 255 characters here instead of 50.
            Command = "CREATE TABLE [" & TableName & "] ([ID] [bigint] IDENTITY(1,1) NOT NULL, [Firma] [nvarchar](50) NULL," &
        "[Name] [nvarchar](50) NULL," &
        "[Vorname] [nvarchar](50) NULL," &
        "[Strasse] [nvarchar](50) NULL," &
        "[PLZ] [nvarchar](50) NULL," &
        "[Ort] [nvarchar](50) NULL," &
        "[Telefon_Privat] [nvarchar](50) NULL," &
        "[Telefon_Geschaeft] [nvarchar](50) NULL," &
        "[Mobiltelefon1] [nvarchar](50) NULL," &
        "[Mobiltelefon2] [nvarchar](50) NULL," &
        "[EMail] [nvarchar](255) NULL," &
        "[Extra1] [nvarchar](255) NULL," &
        "[Extra2] [nvarchar](255) NULL," &
        "[FromDatabase] [int] NULL," &
        "[IDNumber] [int] NULL," &
        "  CONSTRAINT [PK_" & TableName & "] PRIMARY KEY CLUSTERED " &
        "( [ID] asc ) " &
        "WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) " &
        "ON [PRIMARY] ) " &
        "ON [PRIMARY] "
        End If
        ' The statement fails when the connection's engine does not match the Typ setting, and the
        ' Catch turns that failure into "".
        Dim Con As New OleDbConnection(ConnectionStrg)
        Dim Cmd As New OleDbCommand

        Try
            Con.Open()
            Cmd.Connection = Con
            Cmd.CommandText = Command
            Cmd.ExecuteNonQuery()
            CreateNewDalmetroDataTable = True
            Con.Close()

        Catch ex As Exception
            Con.Close()
            Return ""
        End Try
        ' Reached only after ExecuteNonQuery succeeds, so a non-empty result means that a table
        ' with the returned name was just created.
        Return TableName
    End Function

    ''' <summary>
    ''' Creates the fixed table DalmetroKontakte, and always without Extra1 and Extra2. It returns False
    ''' if the table already exists or any other error occurs.
    ''' </summary>
    Public Function CreateDalmetroDataTable(ConnectionStrg As String) As Boolean
        Dim Command As String
        If Val(Get_InI("Settings", "Typ", "0")) = 0 Then
            Command = "CREATE TABLE [DalmetroKontakte] ([ID] COUNTER PRIMARY KEY, [Firma] TEXT(50) NULL," &
        "[Name] TEXT(50) NULL," &
        "[Vorname] TEXT(50) NULL," &
        "[Strasse] TEXT(50) NULL," &
        "[PLZ] TEXT(50) NULL," &
        "[Ort] TEXT(50) NULL," &
        "[Telefon_Privat] TEXT(50) NULL," &
        "[Telefon_Geschaeft] TEXT(50) NULL," &
        "[Mobiltelefon1] TEXT(50) NULL," &
        "[Mobiltelefon2] TEXT(50) NULL," &
        "[EMail] TEXT(50) NULL," &
        "[FromDatabase] INT NULL," &
        "[IDNumber] INT NULL);"
        Else
            ' The SQL Server variant uses the same key layout as CreateNewDalmetroDataTable, with
            ' the constraint named PK_DalmetroKontakte; EMail holds 255 characters here instead of
            ' 50.
            Command = "CREATE TABLE [DalmetroKontakte] ([ID] [bigint] IDENTITY(1,1) NOT NULL, [Firma] [nvarchar](50) NULL," &
        "[Name] [nvarchar](50) NULL," &
        "[Vorname] [nvarchar](50) NULL," &
        "[Strasse] [nvarchar](50) NULL," &
        "[PLZ] [nvarchar](50) NULL," &
        "[Ort] [nvarchar](50) NULL," &
        "[Telefon_Privat] [nvarchar](50) NULL," &
        "[Telefon_Geschaeft] [nvarchar](50) NULL," &
        "[Mobiltelefon1] [nvarchar](50) NULL," &
        "[Mobiltelefon2] [nvarchar](50) NULL," &
        "[EMail] [nvarchar](255) NULL," &
        "[FromDatabase] [int] NULL," &
        "[IDNumber] [int] NULL," &
        "  CONSTRAINT [PK_DalmetroKontakte] PRIMARY KEY CLUSTERED " &
        "( [ID] asc ) " &
        "WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) " &
        "ON [PRIMARY] ) " &
        "ON [PRIMARY] "
        End If
        Dim Con As New OleDbConnection(ConnectionStrg)
        Dim Cmd As New OleDbCommand

        Try
            Con.Open()
            Cmd.Connection = Con
            Cmd.CommandText = Command
            Cmd.ExecuteNonQuery()
            CreateDalmetroDataTable = True
            Con.Close()
            CreateDalmetroDataTable = True
        Catch ex As Exception
            Con.Close()
            CreateDalmetroDataTable = False
        End Try

    End Function
    ''' <summary>
    ''' Creates LastSync in SQL Server syntax only, with no Typ branch. The Jet file gets its
    ''' LastSync table from CreateAccessDatabase instead.
    ''' </summary>
    Public Function CreateLastSyncTable(ConnectionStrg As String) As Boolean
        Dim Command As String
        ' Datum is the only data column; ID numbers the rows through IDENTITY(1,1).
        Command = "CREATE TABLE [LastSync] ([ID] [bigint] IDENTITY(1,1) NOT NULL, [Datum] [datetime] NULL," &
        " CONSTRAINT [PK_LastSync] PRIMARY KEY CLUSTERED " &
        "( [ID] asc ) " &
        "WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) " &
        "ON [PRIMARY] ) " &
        "ON [PRIMARY] "

        Dim Con As New OleDbConnection(ConnectionStrg)
        Dim Cmd As New OleDbCommand

        Try
            Con.Open()
            Cmd.Connection = Con
            Cmd.CommandText = Command
            Cmd.ExecuteNonQuery()
            CreateLastSyncTable = True
            Con.Close()
            CreateLastSyncTable = True
        Catch ex As Exception
            Con.Close()
            CreateLastSyncTable = False
        End Try

    End Function

    ''' <summary>
    ''' True if SQL returns at least one row on the caller's connection, which must already be open,
    ''' since it is neither opened nor closed here.
    ''' </summary>
    Public Function DbRowExist(SQL As String, Con As OleDbConnection) As Boolean
        Dim Cmd As New OleDbCommand
        Cmd.Connection = Con
        Cmd.CommandText = SQL
        Try
            Dim reader As OleDbDataReader = Cmd.ExecuteReader
            If reader.HasRows = True Then DbRowExist = True Else DbRowExist = False
            reader.Close()
        Catch ex As Exception
            ' Invalid SQL or a closed connection also gives False, so the caller cannot tell such
            ' a failure from an empty result.
            DbRowExist = False
        End Try
    End Function

    ''' <summary>
    ''' Tests for a column by asking for it in a TOP 1 query: if the query runs, the column exists.
    ''' Any failure, including one to connect, gives False.
    ''' </summary>
    Public Function DbFieldExists(FieldName As String, TableName As String, ConnectionStrg As String) As Boolean
        Dim reader As OleDbDataReader
        Dim Con As New OleDbConnection(ConnectionStrg)
        Dim Cmd As New OleDbCommand
        Con.ConnectionString = ConnectionStrg
        Cmd.Connection = Con
        ' FieldName is bracketed, but TableName is inserted as given, so a name with spaces or
        ' reserved words works only if the caller passes it already bracketed.
        Cmd.CommandText = "SELECT TOP 1 [" & FieldName & "] FROM " & TableName
        Try
            Con.Open()

            ' Executing is enough; no row is read, so an empty table still gives True.
            reader = Cmd.ExecuteReader
            reader.Close()
            Con.Close()
            DbFieldExists = True
        Catch ex As Exception
            Con.Close()
            DbFieldExists = False

        End Try


    End Function

    Public Function DbTableExists(TableName As String, ConnectionStrg As String) As Boolean
        Dim reader As OleDbDataReader
        Dim Con As New OleDbConnection(ConnectionStrg)
        Dim Cmd As New OleDbCommand
        Con.ConnectionString = ConnectionStrg
        Cmd.Connection = Con
        ' Unlike DbFieldExists, the name is bracketed with every ] doubled, so "Alte Kontakte"
        ' becomes SELECT TOP 1 * FROM [Alte Kontakte].
        Cmd.CommandText = "SELECT TOP 1 * FROM [" & Replace(TableName, "]", "]]") & "]"
        Try
            Con.Open()

            reader = Cmd.ExecuteReader
            reader.Close()
            Con.Close()
            ' True only when both the open and the query succeed; a connection failure also gives
            ' False, just like a missing table.
            DbTableExists = True
        Catch ex As Exception
            Con.Close()
            DbTableExists = False

        End Try


    End Function

#End Region



End Module
