' Stand-in for ADOX (a Windows COM library) under Mono: Catalog.Create makes the empty database
' file named by "Data Source=" of a Jet connection string. An SQLite file stands in for the .mdb
' (see OleDb.vb); a zero-length file is a valid empty SQLite database.
Namespace Global.ADOX
    Public Class Catalog
        Public Sub Create(connectionString As String)
            Dim b As New Global.System.Data.Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Dim f As String = CStr(b("Data Source")).Replace("\", "/")
            If IO.File.Exists(f) Then Throw New InvalidOperationException("Database already exists: " & f)
            IO.File.Create(f).Dispose()
        End Sub
    End Class
End Namespace
