''' <summary>The tests' databases on the MariaDB stand-in: a source and a sync database.</summary>
Public Module Daten
    Public ReadOnly Quelle As String = Programm.MariaDB & "Database=pelsarix_quelle;"
    Public ReadOnly Sync As String = Programm.MariaDB & "Database=pelsarix_sync;"
    ''' <summary>[Settings] of a sync database on the SQL-Server stand-in.</summary>
    Public ReadOnly SyncSettings As String() = {"[Settings]", "Typ=1", "Server=127.0.0.1", "Port=3306", "Datenbank=pelsarix_sync",
        "DatabaseUser=pelsarix", "DatabasePassword=pelsarix", "SQLDatenbankDirekt=1"}

    ''' <summary>Makes pelsarix_quelle.kontakte with n rows and the view kontakte_view, and an empty sync database.</summary>
    Public Sub Fill(n As Integer, Optional mail As String = "info@firma{0}.de")
        Programm.Sql(Programm.MariaDB, "DROP DATABASE IF EXISTS pelsarix_sync")
        Programm.Sql(Programm.MariaDB, "CREATE DATABASE pelsarix_sync")
        Programm.Sql(Quelle, "DROP TABLE IF EXISTS kontakte")
        Programm.Sql(Quelle, "CREATE TABLE kontakte (id INT, firma VARCHAR(80), name VARCHAR(40), vorname VARCHAR(40), " &
                     "telefon VARCHAR(40), mobil VARCHAR(40), strasse VARCHAR(40), plz VARCHAR(10), ort VARCHAR(40), email VARCHAR(60))")
        Programm.Sql(Quelle, "CREATE OR REPLACE VIEW kontakte_view AS SELECT * FROM kontakte")
        If n > 0 Then Programm.Sql(Quelle, "INSERT INTO kontakte VALUES " & String.Join(",", Enumerable.Range(1, n).Select(Function(i) _
            String.Format("({0}, 'Firma {0}', 'Name {0}', 'Vorname {0}', 'Tel. 030 / 1234-{0}', '0171 555{0}', 'Weg {0}', '1000{0}', 'Berlin', '" & mail & "')", i))))
    End Sub

    ''' <summary>A saved source as Speichern writes it: firma, name, telefon, email mapped, id as ID field.</summary>
    Public Function Source(n As Integer, title As String, type As Integer, Optional extra As String = "IDFeld=1") As String()
        Dim lines As New List(Of String) From {"[Database" & n & "]", "ServerType=" & type, "Titel=" & title, "Tabelle=1",
            "TabellenName=kontakte", "ZielTabelle=DalmetroKontakte", "Feld1=2", "Feld2=3", "Feld4=5", "Feld11=10",
            "Benutzername=pelsarix", "Passwort=pelsarix", "TelefonPrivat=P:", "Nachname=N:"}
        If type = 0 Then
            lines.AddRange({"Server=127.0.0.1", "Port=3306", "Datenbank=pelsarix_quelle", "Direkt=1"})
        Else
            lines.AddRange({"Datenbank=PelsaRixQuelle", "Art=0"})
        End If
        lines.AddRange(extra.Split("|"c))
        Return lines.ToArray()
    End Function

    ''' <summary>The rows of the sync database's DalmetroKontakte, ordered by FromDatabase and IDNumber.</summary>
    Public Function Rows(Optional columns As String = "Firma, Name, Telefon_Privat, EMail, FromDatabase, IDNumber") As List(Of String)
        Return Programm.Sql(Sync, "SELECT " & columns & " FROM DalmetroKontakte ORDER BY FromDatabase, IDNumber, Firma").
            Select(Function(r) String.Join(";", r)).ToList()
    End Function
End Module
