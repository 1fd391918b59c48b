Imports System.IO

''' <summary>The manual sync from a SQL-Server and an ODBC source, and the rules it rests on; phone numbers.</summary>
Public Class SyncTests

    ''' <summary>Starts with the saved sources, loads the n-th from the Datenbanken menu and clicks Start Sync.</summary>
    Private Shared Function Sync(p As Programm, n As Integer) As String
        ' DropDownItems(n + 1) is the n-th saved source, because Neu and a separator come first in
        ' the menu.
        Assert.Equal("Einstellungen geladen", p.Click(p.Run(Function() p.Form.DatabasesToolStripMenuItem.DropDownItems(n + 1))))
        p.Click(p.Form.Button3)
        ' Returns "new/updated" from the two status labels, for example "3/0" when three rows are
        ' copied for the first time.
        Return p.Run(Function() p.Form.ToolStripStatusLabel2.Text & "/" & p.Form.ToolStripStatusLabel4.Text)
    End Function

    Private Shared Function Start(rows As Integer, ParamArray ini As String()()) As Programm
        Daten.Fill(rows)
        ' Aggregate appends each source's lines in turn to the sync settings, so [Database1] comes
        ' before [Database2].
        Programm.Ini(ini.Aggregate(SyncSettings, Function(a, b) a.Concat(b).ToArray()))
        Return New Programm()
    End Function

    <Fact>
    Public Sub Sql_server_source_is_copied_and_a_changed_row_updated_not_doubled()
        Using p = Start(3, Source(1, "SQL", 0))
            Assert.Equal("3/0", Sync(p, 1))
            ' Source maps name with N:, telefon with P:, and email. FromDatabase is the source
            ' number 1 and IDNumber the row's id.
            Assert.Equal({"Firma 1;N: Name 1;P: Tel. 030 / 1234-1;info@firma1.de;1;1", "Firma 2;N: Name 2;P: Tel. 030 / 1234-2;info@firma2.de;1;2",
                          "Firma 3;N: Name 3;P: Tel. 030 / 1234-3;info@firma3.de;1;3"}, Rows())
            Programm.Sql(Quelle, "UPDATE kontakte SET firma = 'Firma 2 neu' WHERE id = 2")
            ' The second run matches rows by source and id: no row is new, and all three count as
            ' updated, not only the one that changed.
            Assert.Equal("0/3", Sync(p, 1))
            Assert.Equal({"Firma 1", "Firma 2 neu", "Firma 3"}, Rows("Firma"))
            ' The progress bar is back at 0 once the run has ended.
            Assert.Equal(0, p.Run(Function() p.Form.ToolStripProgressBar1.Value))
        End Using
    End Sub

    <Fact>
    Public Sub Odbc_source_is_copied_updated_and_kept_apart_from_an_other_source_with_equal_ids()
        Using p = Start(3, Source(1, "SQL", 0), Source(2, "ODBC", 1))
            ' The ODBC source runs first. Equal ids 1 to 3 from both sources stay apart because
            ' FromDatabase differs.
            Assert.Equal("3/0", Sync(p, 2))
            Assert.Equal("3/0", Sync(p, 1))
            Programm.Sql(Quelle, "UPDATE kontakte SET firma = 'Firma 2 neu' WHERE id = 2")
            Assert.Equal("0/3", Sync(p, 2))
            Assert.Equal({"Firma 1;1;1", "Firma 2;1;2", "Firma 3;1;3", "Firma 1;2;1", "Firma 2 neu;2;2", "Firma 3;2;3"}, Rows("Firma, FromDatabase, IDNumber"))
            Assert.Contains("P: Tel. 030 / 1234-1", Rows("Telefon_Privat"))
            ' With the mapped email column gone, both sources report 0/0 and their six rows stay.
            Programm.Sql(Quelle, "ALTER TABLE kontakte DROP COLUMN email")
            Assert.Equal("0/0", Sync(p, 2))
            Assert.Equal("0/0", Sync(p, 1))
            Assert.Equal(6, Rows().Count)
        End Using
    End Sub

    <Fact>
    Public Sub Delete_before_or_no_id_field_replaces_the_rows_of_that_source_only()
        ' Source 1 deletes its rows first and has an ID field, source 2 has no ID field, and
        ' source 3 deletes first and has an ID field.
        Using p = Start(3, Source(1, "SQL", 0, "DeleteBevor=1|IDFeld=1"), Source(2, "ODBC", 1, "IDFeld=0"), Source(3, "ODBC 3", 1, "DeleteBevor=1|IDFeld=1"))
            For n = 1 To 3
                ' Each source gives 3/0 on both runs, because its rows are replaced rather than
                ' matched and updated.
                Assert.Equal("3/0", Sync(p, n))
                Assert.Equal("3/0", Sync(p, n))
            Next
            Programm.Sql(Quelle, "DELETE FROM kontakte WHERE id = 3")
            ' After id 3 is deleted at the source, source 2 has two rows. Without an ID field its
            ' IDNumber is empty ("2;"), and sources 1 and 3 keep three rows each.
            Assert.Equal("2/0", Sync(p, 2))
            Assert.Equal({"1;1", "1;2", "1;3", "2;", "2;", "3;1", "3;2", "3;3"}, Rows("FromDatabase, IDNumber"))
        End Using
    End Sub

    <Fact>
    Public Sub Trial_stops_at_100_rows_and_Stop_after_the_current_row()
        Using p = Start(150, Source(1, "SQL", 0), Source(2, "ODBC", 1))
            ' 150 source rows, but the trial copies only 100 per sync, for each source.
            Assert.Equal("100/0", Sync(p, 1))
            Assert.Equal("100/0", Sync(p, 2))
            Assert.Equal(200, Rows().Count)
            ' DropDownItems(3) loads the second source, the ODBC one.
            p.Click(p.Run(Function() p.Form.DatabasesToolStripMenuItem.DropDownItems(3)))
            p.Run(Sub()
                      ' The queued click runs only when the window's messages are handled during
                      ' the sync started by the direct click. The test expects it to act as Stop:
                      ' one row updated, then the button reads Start Sync again.
                      p.Form.BeginInvoke(New Action(Sub() p.Form.Button3.PerformClick()))
                      p.Form.Button3.PerformClick()
                  End Sub)
            Assert.Equal("0/1", p.Run(Function() p.Form.ToolStripStatusLabel2.Text & "/" & p.Form.ToolStripStatusLabel4.Text))
            Assert.Equal("Start Sync", p.Run(Function() p.Form.Button3.Text))
        End Using
    End Sub

    <Fact>
    Public Sub Invalid_mail_is_left_out_long_text_cut_the_sort_field_orders_and_the_owner_qualifies()
        Daten.Fill(12)
        ' Row 1 gets a mail without an @ and a 60-character firma.
        Programm.Sql(Quelle, "UPDATE kontakte SET email = 'keine Adresse', firma = REPEAT('x', 60) WHERE id = 1")
        Programm.Sql(Programm.MariaDB, "CREATE DATABASE IF NOT EXISTS smsuser")
        ' TabellenUsername=smsuser has to qualify kontakte, so this copy in smsuser is the table
        ' the sync reads. Firma=F: prefixes the firma.
        Programm.Sql(Programm.MariaDB, "CREATE OR REPLACE TABLE smsuser.kontakte AS SELECT * FROM pelsarix_quelle.kontakte")
        Programm.Ini(SyncSettings.Concat(Source(1, "ODBC", 1, "IDFeld=1|SortierFeldName=telefon|TabellenUsername=smsuser|Firma=F:")).ToArray())
        Using p As New Programm()
            Assert.Equal("12/0", Sync(p, 1))
        End Using
        Dim read = Rows("IDNumber, LENGTH(Firma), EMail")
        ' The firma is cut to 50 characters, prefix included; "F: Firma 2" is 10. The invalid mail
        ' is stored empty.
        Assert.Equal("1;50;", read(0))
        Assert.Equal("2;10;info@firma2.de", read(1))
        ' ID numbers the rows in the order they were written, which is the text order of telefon:
        ' "1234-1", "1234-10", "1234-11", "1234-12", "1234-2", and so on.
        Assert.Equal({"1", "10", "11", "12", "2", "3"}, Programm.Sql(Daten.Sync, "SELECT IDNumber FROM DalmetroKontakte ORDER BY ID").Take(6).Select(Function(r) r(0).ToString()))
    End Sub

    <Fact>
    Public Sub Use_delete_removes_the_rows_of_that_source_gone_at_the_odbc_source()
        ' Only source 2 uses UseDelete, with id as the key column it compares.
        Using p = Start(3, Source(1, "SQL", 0), Source(2, "ODBC", 1, "IDFeld=1|UseDelete=1|IDFeldName=id"))
            Assert.Equal("3/0", Sync(p, 1))
            Assert.Equal("3/0", Sync(p, 2))
            Programm.Sql(Quelle, "DELETE FROM kontakte WHERE id > 1")
            ' After ids 2 and 3 are deleted at the source, source 2 reports 0 new and 1 updated,
            ' and its rows 2 and 3 go. Source 1 keeps all three.
            Assert.Equal("0/1", Sync(p, 2))
            Assert.Equal({"1;1", "1;2", "1;3", "2;1"}, Rows("FromDatabase, IDNumber"))
        End Using
    End Sub

    <Fact>
    Public Sub Phone_numbers_are_formatted_with_the_area_codes_of_the_sync_database()
        Dim mdb = Path.Combine(Programm.Dir, "vorwahl.mdb")
        File.Delete(mdb)
        Daten.Fill(2)
        ' The target is an Access file, vorwahl.mdb, and FormatTelefonNummmern=1 turns formatting
        ' on.
        Programm.Ini(Source(1, "SQL", 0).Concat({"[Settings]", "Typ=0", "Datenbank=" & mdb, "FormatTelefonNummmern=1"}).ToArray())
        Using p As New Programm()
            p.Click(p.Form.DatenbankEinstellungenToolStripMenuItem)
            p.Click(p.Run(Function() PelsaRix.My.MyProject.Forms.FrmDestinationDatabase.BtnCreate))
        End Using
        ' The created file is reached here through the SQLite3 ODBC driver. sVorwahlen gets the
        ' area codes 089, 030 and 0171.
        Programm.Sql("Driver=SQLite3;Database=" & mdb, "CREATE TABLE sVorwahlen (Vorwahl TEXT)")
        Programm.Sql("Driver=SQLite3;Database=" & mdb, "INSERT INTO sVorwahlen VALUES ('089'), ('030'), ('0171')")
        Using p As New Programm()
            Assert.Equal("2/0", Sync(p, 1))
        End Using
        ' "Tel. 030 / 1234-1" becomes "P: +49 (30) 12341": the known area code 030 loses its 0 and
        ' goes in brackets after +49, the rest is joined to digits, and P: stays in front.
        Assert.Equal({"P: +49 (30) 12341", "P: +49 (30) 12342"}, Programm.Sql("Driver=SQLite3;Database=" & mdb,
                     "SELECT Telefon_Privat FROM DalmetroKontakte ORDER BY IDNumber").Select(Function(r) r(0).ToString()))
    End Sub

    <Fact>
    Public Sub Phone_number_rules()
        ' These are shared fields of mdlMain, so the test sets them before each case and turns
        ' formatting off again at the end.
        PelsaRix.mdlMain.FormatiereTelefonnummern = False
        PelsaRix.mdlMain.RemoveOnlyText = True
        ' RemoveOnlyText keeps only + and the digits: "Tel. +49 30/123" becomes "+4930123".
        Assert.Equal("+4930123", PelsaRix.mdlMain.Get_Telefonnumber("Tel. +49 30/123", False, "I (V) N", False))
        PelsaRix.mdlMain.RemoveOnlyText = False
        ' With both flags off, the number comes back unchanged.
        Assert.Equal("Tel. 030/123", PelsaRix.mdlMain.Get_Telefonnumber("Tel. 030/123", False, "I (V) N", False))
        PelsaRix.mdlMain.FormatiereTelefonnummern = True
        ' Formatting replaces the leading 0 with +49 and a space and leaves the rest unbracketed:
        ' "030 1234567" becomes "+49 301234567".
        Assert.Equal("+49 301234567", PelsaRix.mdlMain.Get_Telefonnumber("030 1234567", False, "I (V) N", False))
        ' With the pattern "IVN", 00420 becomes +420 and no spaces are put in.
        Assert.Equal("+420123456789", PelsaRix.mdlMain.CreateTelefonNumber("00420 123 456 789", False, "IVN", False))
        Assert.Equal("+1 5551234", PelsaRix.mdlMain.CreateTelefonNumber("+1 555 1234", False, "I (V) N", False))
        ' Text without digits gives an empty number.
        Assert.Equal("", PelsaRix.mdlMain.CreateTelefonNumber("unbekannt", False, "I (V) N", False))
        PelsaRix.mdlMain.FormatiereTelefonnummern = False
    End Sub

End Class
