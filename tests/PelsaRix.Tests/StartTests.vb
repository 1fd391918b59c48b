Imports System.IO

''' <summary>The start and its sync database (the destination settings create it).</summary>
Public Class StartTests

    ''' <summary>
    ''' The target tables the main window offers, read on its thread.
    ''' </summary>
    Private Shared Function Ziele(p As Programm) As List(Of String)
        Return p.Run(Function() p.Form.ComboZielTables.Items.Cast(Of String).ToList())
    End Function

    <Fact>
    Public Sub First_start_runs_as_trial_and_writes_the_defaults()
        ' With no pelsarix.mdb and an empty system.ini, this is a first start.
        File.Delete(Path.Combine(Programm.Dir, "pelsarix.mdb"))
        Programm.Ini()
        Using p As New Programm()
            ' SKGL.Validate.IsValid returns False for every key, so the title carries (Trial).
            Assert.EndsWith("(Trial)", p.Run(Function() p.Form.Text))
            Assert.Equal("Unregistriert", p.Run(Function() p.Form.ToolStripStatusLabel5.Text))
            Assert.False(p.Run(Function() p.Form.Button2.Enabled))
            Assert.Equal({"SQL-Server", "ODBC-Verbindung"}, p.Run(Function() p.Form.CmbConnection.Items.Cast(Of String).ToArray()))
        End Using
        ' The defaults written at the first start include an interval of 15; the timer test in
        ' WindowTests sees that as a countdown of 900 seconds.
        Assert.Contains("InterVal=15", File.ReadAllLines(Path.Combine(Programm.Dir, "system.ini")))
    End Sub

    <Fact>
    Public Sub Access_file_target_made_in_the_settings_is_used_at_the_next_start()
        ' The Access target file does not exist at the first start, so no target tables are
        ' offered.
        Dim mdb = Path.Combine(Programm.Dir, "ziel.mdb")
        File.Delete(mdb)
        Programm.Ini("[Settings]", "Typ=0", "Datenbank=" & mdb)
        Using p As New Programm()
            Assert.Empty(Ziele(p))
            p.Click(p.Form.DatenbankEinstellungenToolStripMenuItem)
            Dim d = p.Run(Function() PelsaRix.My.MyProject.Forms.FrmDestinationDatabase)
            Assert.Equal(mdb, p.Run(Function() d.TextDatenbank.Text))
            ' BtnCreate in the destination dialog creates the file. The next start then offers its
            ' table DalmetroKontakte.
            Assert.Equal("Datenbank erstellt", p.Click(d.BtnCreate))
        End Using
        Using p As New Programm()
            Assert.Equal({"DalmetroKontakte"}, Ziele(p))
        End Using
        ' Ini deleted error.txt, so its absence means neither start logged an error.
        Assert.False(File.Exists(Path.Combine(Programm.Dir, "error.txt")))
    End Sub

    <Fact>
    Public Sub Sql_server_target_gets_its_tables_and_saved_targets_get_Extra1_and_Extra2()
        ' The sync database is dropped so that BtnCreate must create it again. [Database1] names
        ' Alt as a saved target table.
        Programm.Sql(Programm.MariaDB, "DROP DATABASE IF EXISTS pelsarix_sync")
        Programm.Ini(SyncSettings.Concat({"[Database1]", "Titel=Alt", "ServerType=0", "ZielTabelle=Alt"}).ToArray())
        Using p As New Programm()
            p.Click(p.Form.DatenbankEinstellungenToolStripMenuItem)
            Dim d = p.Run(Function() PelsaRix.My.MyProject.Forms.FrmDestinationDatabase)
            Assert.True(p.Run(Function() d.RadioSQL.Checked))
            Assert.Equal("Verbindung erfolgreich", p.Click(d.BtnTest))
            Assert.Equal("Datenbank erstellt", p.Click(d.BtnCreate))
        End Using
        ' Alt is made by hand with no Extra columns; the next start is expected to add exactly
        ' Extra1 and Extra2 to it.
        Programm.Sql(Sync, "CREATE TABLE Alt (ID INT, Firma VARCHAR(50), Name VARCHAR(50), Vorname VARCHAR(50), Strasse VARCHAR(50), " &
                     "PLZ VARCHAR(50), Ort VARCHAR(50), Telefon_Privat VARCHAR(50), Telefon_Geschaeft VARCHAR(50), Mobiltelefon1 VARCHAR(50), " &
                     "Mobiltelefon2 VARCHAR(50), EMail VARCHAR(50), FromDatabase INT, IDNumber INT)")
        Using p As New Programm()
            Assert.Equal({"Alt", "DalmetroKontakte"}, Ziele(p).OrderBy(Function(t) t))
        End Using
        Assert.Equal({"Extra1", "Extra2"}, Programm.Sql(Sync, "SELECT column_name FROM information_schema.columns WHERE table_schema = " &
                     "'pelsarix_sync' AND table_name = 'Alt' AND column_name LIKE 'Extra%' ORDER BY 1").Select(Function(r) CStr(r(0))))
        ' Creating the database also makes the LastSync table.
        Assert.Single(Programm.Sql(Sync, "SHOW TABLES LIKE 'LastSync'"))
    End Sub

End Class
