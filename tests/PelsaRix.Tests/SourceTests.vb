Imports System.IO

''' <summary>Connecting a new source, its columns, saving it and loading it again.</summary>
Public Class SourceTests

    ''' <summary>
    ''' Fills the SQL-Server fields on the window's thread. Index 0 of CmbConnection is
    ''' "SQL-Server", the first of the two items StartTests expects. The server and port point at
    ''' the local MariaDB and the database at pelsarix_quelle. Password and title are parameters so
    ''' that tests can try a wrong login or give each saved source its own title.
    ''' </summary>
    Private Shared Sub SqlServer(p As Programm, Optional password As String = "pelsarix", Optional title As String = "")
        p.Run(Sub()
                  Dim f = p.Form
                  f.CmbConnection.SelectedIndex = 0
                  f.TextBox1.Text = "127.0.0.1" : f.TextBox2.Text = "3306" : f.TextBox5.Text = "pelsarix_quelle"
                  f.TextBox4.Text = "pelsarix" : f.TextBox3.Text = password : f.TextBox6.Text = title
              End Sub)
    End Sub

    ''' <summary>
    ''' Fills the ODBC fields. Index 1 is "ODBC-Verbindung", and TextBox15 to TextBox17 take the
    ''' data source PelsaRixQuelle with its login. Both radio buttons are set, so views picks
    ''' RadioButton2 and clears RadioButton1, or the other way round. The owner text goes into
    ''' TextBox9.
    ''' </summary>
    Private Shared Sub Odbc(p As Programm, views As Boolean, Optional title As String = "", Optional owner As String = "")
        p.Run(Sub()
                  Dim f = p.Form
                  f.CmbConnection.SelectedIndex = 1
                  f.TextBox15.Text = "PelsaRixQuelle" : f.TextBox16.Text = "pelsarix" : f.TextBox17.Text = "pelsarix"
                  f.TextBox18.Text = title : f.TextBox9.Text = owner : f.RadioButton1.Checked = Not views : f.RadioButton2.Checked = views
              End Sub)
    End Sub

    ''' <summary>
    ''' Controls are read only on the window's thread, so the item texts are collected inside p.Run
    ''' and handed back as a plain array.
    ''' </summary>
    Private Shared Function Items(p As Programm, combo As ComboBox) As String()
        Return p.Run(Function() combo.Items.Cast(Of Object).Select(Function(i) i.ToString()).ToArray())
    End Function

    ''' <summary>
    ''' Selects an entry by its text. A text that is not in the list gives IndexOf -1, which clears
    ''' the selection instead of throwing, so a misspelt name shows up only in later assertions.
    ''' </summary>
    Private Shared Sub Pick(p As Programm, combo As ComboBox, text As String)
        p.Run(Sub() combo.SelectedIndex = combo.Items.IndexOf(text))
    End Sub

    ''' <summary>
    ''' Each source test starts with two source rows, an empty sync database and a system.ini
    ''' holding only the sync [Settings], so no source has been saved yet.
    ''' </summary>
    Private Shared Function Start() As Programm
        Daten.Fill(2)
        Programm.Ini(SyncSettings)
        Return New Programm()
    End Function

    <Fact>
    Public Sub Sql_server_source_lists_its_tables_and_a_chosen_table_its_columns()
        Using p = Start()
            SqlServer(p)
            ' An empty string means no message box came up while connecting.
            Assert.Equal("", p.Click(p.Form.Button1))
            ' Ini deleted the old logging.txt, so this file was written during this start and
            ' connect. The password pelsarix must not appear after PWD= or Password=, in any
            ' letter case.
            Assert.DoesNotMatch("(?i)(PWD|Password)=pelsarix", File.ReadAllText(Path.Combine(Programm.Dir, "logging.txt")))
            ' "Bitte wählen" is the placeholder entry. Of the table kontakte and the view
            ' kontakte_view that Fill made, only the table is listed for this source.
            Assert.Equal({"Bitte wählen", "kontakte"}, Items(p, p.Form.ComboTabelle))
            ' A good connect enables saving (Button2) and locks the connection type; the
            ' failed-login test checks the opposite pair.
            Assert.True(p.Run(Function() p.Form.Button2.Enabled And Not p.Form.CmbConnection.Enabled))
            Pick(p, p.Form.ComboTabelle, "kontakte")
            ' Each mapping combo lists the placeholder, then the columns of kontakte in the order
            ' Fill created them, so index 1 is id and index 2 is firma.
            Dim columns = {"Bitte wählen", "id", "firma", "name", "vorname", "telefon", "mobil", "strasse", "plz", "ort", "email"}
            For Each c In {p.Form.ComboBox1, p.Form.ComboBox7, p.Form.ComboBox13, p.Form.ComboIDField, p.Form.ComboSortField}
                Assert.Equal(columns, Items(p, c))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Odbc_source_lists_tables_or_views_and_an_owner_qualifies_the_table_for_mapping_and_sync()
        ' Drops the smsuser database, which the sort-field test in SyncTests fills with its own
        ' kontakte table, so that table cannot be listed here.
        Programm.Sql(Programm.MariaDB, "DROP DATABASE IF EXISTS smsuser")
        Using p = Start()
            Odbc(p, views:=True)
            p.Click(p.Form.Button1)
            Assert.Equal({"Bitte wählen", "kontakte_view"}, Items(p, p.Form.ComboTabelle))
            ' Neu clears the window for a second source on the same connection form.
            p.Run(Sub() p.Form.NeuToolStripMenuItem1.PerformClick())
            ' This time tables are listed rather than views, and the owner pelsarix_quelle goes
            ' into the owner field.
            Odbc(p, views:=False, title:="Besitzer", owner:="pelsarix_quelle")
            p.Click(p.Form.Button1)
            Assert.Equal({"Bitte wählen", "kontakte"}, Items(p, p.Form.ComboTabelle))
            Pick(p, p.Form.ComboTabelle, "kontakte")
            Assert.Equal("firma", Items(p, p.Form.ComboBox1)(2))
            p.Run(Sub()
                      ' Maps firma (index 2) onto the first target field and makes column 1, id,
                      ' the ID field, which fills IDNumber.
                      p.Form.ComboBox1.SelectedIndex = 2 : p.Form.ComboIDField.SelectedIndex = 1
                  End Sub)
            Assert.Equal("neue Einstellungen gespeichert", p.Click(p.Form.Button2))
            ' Button3 is Start Sync, run in the same session as the save.
            p.Click(p.Form.Button3)
        End Using
        ' Read after the window has closed: both rows came through the owner-qualified table, each
        ' with its source id as IDNumber.
        Assert.Equal({"Firma 1;1", "Firma 2;2"}, Rows("Firma, IDNumber"))
    End Sub

    <Fact>
    Public Sub A_source_saved_while_running_syncs_its_Extra_fields_at_once()
        Using p = Start()
            SqlServer(p, title:="Extras")
            p.Click(p.Form.Button1)
            Pick(p, p.Form.ComboTabelle, "kontakte")
            p.Run(Sub()
                      ' ComboBox12 index 9 is ort (placeholder, id, firma, name, vorname, telefon,
                      ' mobil, strasse, plz, ort). It lands in Extra1 without a restart.
                      p.Form.ComboBox1.SelectedIndex = 2 : p.Form.ComboBox12.SelectedIndex = 9 : p.Form.ComboIDField.SelectedIndex = 1
                  End Sub)
            Assert.Equal("neue Einstellungen gespeichert", p.Click(p.Form.Button2))
            p.Click(p.Form.Button3)
            ' ToolStripStatusLabel2 holds the count of new rows; here that is both rows of the
            ' source.
            Assert.Equal("2", p.Run(Function() p.Form.ToolStripStatusLabel2.Text))
        End Using
        Assert.Equal({"Firma 1;Berlin;1", "Firma 2;Berlin;2"}, Rows("Firma, Extra1, IDNumber"))
    End Sub

    <Fact>
    Public Sub Connecting_without_type_fields_or_a_valid_login_enables_nothing()
        Using p = Start()
            p.Run(Sub() p.Form.CmbConnection.SelectedIndex = -1)
            ' With no connection type chosen, Connect asks for one before checking anything else.
            Assert.Equal("Bitte Verbindungsart angeben", p.Click(p.Form.Button1))
            p.Run(Sub() p.Form.CmbConnection.SelectedIndex = 0)
            ' SQL-Server chosen but with empty fields is refused with its own message.
            Assert.Equal("Bitte gültige Daten abgeben", p.Click(p.Form.Button1))
            SqlServer(p, password:="falsch")
            ' A wrong password brings up no message box, and the form stays in its unconnected
            ' state.
            Assert.Equal("", p.Click(p.Form.Button1))
            Assert.True(p.Run(Function() Not p.Form.Button2.Enabled And p.Form.CmbConnection.Enabled))
        End Using
    End Sub

    <Fact>
    Public Sub Saving_asks_for_table_mapping_and_a_new_title()
        Using p = Start()
            SqlServer(p, title:="Quelle A")
            p.Click(p.Form.Button1)
            ' Saving checks, in this order, for a table, then for at least one mapping, then for a
            ' title.
            Assert.Equal("Bitte eine Tabelle auswählen", p.Click(p.Form.Button2))
            Pick(p, p.Form.ComboTabelle, "kontakte")
            Assert.Equal("Es wurden keine Datenverknüpfen ausgewählt", p.Click(p.Form.Button2))
            p.Run(Sub() p.Form.ComboBox1.SelectedIndex = 2)
            p.Run(Sub() p.Form.TextBox6.Text = "")
            Assert.Equal("Bitte einen Titel angeben", p.Click(p.Form.Button2))
            p.Run(Sub() p.Form.TextBox6.Text = "Quelle A")
            ' Typing a name that is not in the list asks for a new target table, Neu_Ziel, which
            ' is checked in the sync database after the window closes.
            p.Run(Sub() p.Form.ComboZielTables.Text = "Neu_Ziel")
            Assert.Equal("neue Einstellungen gespeichert", p.Click(p.Form.Button2))
            ' The private-phone prefix P: is written even though this test never set it.
            Assert.Contains("TelefonPrivat=P:", File.ReadAllLines(Path.Combine(Programm.Dir, "system.ini")))
            ' Saving again under the same title updates that source and reports "Einstellungen
            ' geändert".
            Assert.Equal("Einstellungen geändert", p.Click(p.Form.Button2))
            p.Run(Sub() p.Form.NeuToolStripMenuItem1.PerformClick())
            SqlServer(p, title:="Quelle A")
            p.Click(p.Form.Button1)
            Pick(p, p.Form.ComboTabelle, "kontakte")
            ' A second source with the same title, mapping name (index 3), is refused and not
            ' written.
            p.Run(Sub() p.Form.ComboBox2.SelectedIndex = 3)
            Assert.Equal("Fehler! Der Titel wird bereits verwendet", p.Click(p.Form.Button2))
        End Using
        Assert.Single(Programm.Sql(Sync, "SHOW TABLES LIKE 'Neu_Ziel'"))
        Dim ini = File.ReadAllLines(Path.Combine(Programm.Dir, "system.ini"))
        ' Feld1=2 is firma's index. Feld2=0 shows the refused mapping of name was never stored,
        ' IDFeld=0 means no ID field was picked, and there is no [Database2].
        For Each line In {"[Database1]", "ServerType=0", "Titel=Quelle A", "TabellenName=kontakte", "ZielTabelle=Neu_Ziel", "Feld1=2",
                          "Feld2=0", "IDFeld=0", "Direkt=1", "Datenbank=pelsarix_quelle"}
            Assert.Contains(line, ini)
        Next
        Assert.DoesNotContain("[Database2]", ini)
    End Sub

    <Fact>
    Public Sub Saved_sources_of_both_types_load_back_after_a_restart()
        Using p = Start()
            SqlServer(p, title:="SQL Quelle")
            p.Click(p.Form.Button1)
            Pick(p, p.Form.ComboTabelle, "kontakte")
            p.Run(Sub()
                      ' ComboBox11 index 10 is email and ComboSortField index 3 is name. TextExt1
                      ' gets the prefix F:.
                      p.Form.ComboBox1.SelectedIndex = 2 : p.Form.ComboBox11.SelectedIndex = 10
                      p.Form.ComboIDField.SelectedIndex = 1 : p.Form.ComboSortField.SelectedIndex = 3
                      p.Form.TextExt1.Text = "F:"
                  End Sub)
            Assert.Equal("neue Einstellungen gespeichert", p.Click(p.Form.Button2))
            p.Run(Sub() p.Form.NeuToolStripMenuItem1.PerformClick())
            Odbc(p, views:=True, title:="ODBC Quelle")
            p.Click(p.Form.Button1)
            Pick(p, p.Form.ComboTabelle, "kontakte_view")
            ' ComboBox4 index 5 is telefon. This is the only mapping of the ODBC source, so
            ' ComboBox1 stays on the placeholder.
            p.Run(Sub() p.Form.ComboBox4.SelectedIndex = 5)
            p.Run(Sub() p.Form.CheckBox2.Checked = True)
            Assert.Equal("neue Einstellungen gespeichert", p.Click(p.Form.Button2))
        End Using
        ' A new Programm on the same system.ini acts as a restart.
        Using p As New Programm()
            Dim menu = p.Run(Function() p.Form.DatabasesToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray())
            ' The Datenbanken menu holds Neu, a separator with empty text, then the saved titles
            ' in the order they were saved, so DropDownItems(n + 1) is the n-th source.
            Assert.Equal({"Neu", "", "SQL Quelle", "ODBC Quelle"}, menu)
            Assert.Equal("Einstellungen geladen", p.Click(p.Run(Function() p.Form.DatabasesToolStripMenuItem.DropDownItems(2))))
            ' Loading puts back the type and fields, the table, and the mappings by column name.
            ' It also restores the prefixes F: and P:, shows source number 1 and enables Start
            ' Sync.
            Assert.Equal({"SQL-Server", "127.0.0.1", "3306", "pelsarix_quelle", "SQL Quelle", "kontakte", "firma", "email", "id", "name", "F:", "P:", "1", "True"},
                         p.Run(Function() {p.Form.CmbConnection.Text, p.Form.TextBox1.Text, p.Form.TextBox2.Text, p.Form.TextBox5.Text, p.Form.TextBox6.Text,
                                           p.Form.ComboTabelle.Text, p.Form.ComboBox1.Text, p.Form.ComboBox11.Text, p.Form.ComboIDField.Text,
                                           p.Form.ComboSortField.Text, p.Form.TextExt1.Text, p.Form.TextExt4.Text, p.Form.LblDataBaseNumer.Text,
                                           p.Form.Button3.Enabled.ToString()}))
            Assert.Equal("Einstellungen geladen", p.Click(p.Run(Function() p.Form.DatabasesToolStripMenuItem.DropDownItems(3))))
            ' The ODBC source comes back with views chosen, CheckBox2 set, telefon mapped,
            ' ComboBox1 unmapped and number 2.
            Assert.Equal({"ODBC-Verbindung", "PelsaRixQuelle", "ODBC Quelle", "True", "True", "kontakte_view", "telefon", "Bitte wählen", "2"},
                         p.Run(Function() {p.Form.CmbConnection.Text, p.Form.TextBox15.Text, p.Form.TextBox18.Text, p.Form.RadioButton2.Checked.ToString(),
                                           p.Form.CheckBox2.Checked.ToString(), p.Form.ComboTabelle.Text, p.Form.ComboBox4.Text, p.Form.ComboBox1.Text,
                                           p.Form.LblDataBaseNumer.Text}))
        End Using
    End Sub

End Class
