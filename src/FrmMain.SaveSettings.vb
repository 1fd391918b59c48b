' Saves the connection settings entered on the form into numbered "DatabaseN" sections through
' Write_INI, and reads those sections back by walking N = 1, 2, 3 and so on until a section has an
' empty Titel. Because both loops here stop at the first empty Titel, the section numbers must
' stay contiguous. Button2_Click_1 either reuses the number shown in LblDataBaseNumer or allocates
' a new one, writes the connection, target-table and field-mapping keys, and adds a menu entry for
' a new section. UpdateDataBase_1 adds Extra1/Extra2 columns to every stored target table, and the
' menu handler maps a clicked title back to its section number through SearchDataBase before
' calling Load_Settings.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region "Menu - Connection"

    ''' <summary>
    ''' Saves the form into one section in a fixed order: validate the title, choose the section
    ''' number, write the connection keys, make sure the target table exists, then write the field
    ''' mappings and the text fields.
    ''' </summary>
    Private Sub Button2_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Database_Number As Integer
        Dim NewDatabase As Boolean
        Dim Titel As String
        Dim mySyncConnectionStrg As String
        Dim myZielTabelle As String
        Titel = ""
        ' When Button1 is enabled, the whole handler does nothing and shows no message.
        If Button1.Enabled = False Then
            ' Index 0 counts as no table chosen, so both -1 and 0 lead to the "select a table"
            ' message.
            If ComboTabelle.SelectedIndex > 0 Then
                ' Saving continues only when KeinVerknüpfung returns False; otherwise the "no
                ' links selected" message is shown.
                If Not KeinVerknüpfung() Then

                    ' The title box depends on the connection type: 0 reads TextBox6, 1 reads
                    ' TextBox18 and 2 reads TextBox8. Any other index leaves Titel as "" and
                    ' passes this check.
                    Select Case CmbConnection.SelectedIndex
                        Case Is = 0
                            If TextBox6.Text = "" Then
                                MsgBox("Bitte einen Titel angeben")
                                TextBox6.Focus()
                                Exit Sub
                            Else
                                Titel = TextBox6.Text
                            End If
                        Case Is = 1
                            If TextBox18.Text = "" Then
                                MsgBox("Bitte einen Titel angeben")
                                TextBox18.Focus()
                                Exit Sub
                            Else
                                Titel = TextBox18.Text
                            End If
                        Case Is = 2
                            If TextBox8.Text = "" Then
                                MsgBox("Bitte einen Titel angeben")
                                TextBox8.Focus()
                                Exit Sub
                            Else
                                Titel = TextBox8.Text
                            End If
                    End Select

                    ' A positive number in the label means an existing section is being edited,
                    ' e.g. "3" overwrites Database3. Val of empty or non-numeric text gives 0,
                    ' which leads to a new section.
                    If Val(LblDataBaseNumer.Text) > 0 Then
                        Database_Number = CInt(Val(LblDataBaseNumer.Text))
                    Else
                        ' The duplicate-title check runs only when a new section is about to be
                        ' allocated. An existing section keeps its number whatever title is
                        ' entered.
                        If Find_DataTitel(Titel) Then
                            MsgBox("Fehler! Der Titel wird bereits verwendet")
                            Select Case CmbConnection.SelectedIndex
                                Case Is = 0
                                    TextBox6.Focus()
                                Case Is = 1
                                    TextBox18.Focus()
                                Case Is = 2
                                    TextBox8.Focus()
                            End Select

                            Exit Sub
                        Else
                            Database_Number = Get_NextDataBaseNumber()
                            ' Showing the new number in the label makes a second click on the same
                            ' form overwrite this section instead of allocating another one.
                            LblDataBaseNumer.Text = CStr(Database_Number)
                            NewDatabase = True
                        End If
                    End If

                    ' Each connection type writes its own set of keys into the section named
                    ' "Database" plus the number, e.g. Database3. The Titel key written here is
                    ' the one the lookup loops test for emptiness.
                    Select Case CmbConnection.SelectedIndex
                        Case Is = 0  'MS SQL
                            Write_INI("Database" & Database_Number, "ServerType", CStr(CmbConnection.SelectedIndex))
                            Write_INI("Database" & Database_Number, "Server", TextBox1.Text)
                            Write_INI("Database" & Database_Number, "Datenbank", TextBox5.Text)
                            Write_INI("Database" & Database_Number, "Port", TextBox2.Text)
                            Write_INI("Database" & Database_Number, "Benutzername", TextBox4.Text)
                            Write_INI("Database" & Database_Number, "Passwort", TextBox3.Text)
                            ' The Direkt value is inverted: a checked box writes "0" and an
                            ' unchecked box writes "1".
                            If CheckBox1.Checked Then
                                Write_INI("Database" & Database_Number, "Direkt", "0")
                            Else
                                Write_INI("Database" & Database_Number, "Direkt", "1")
                            End If
                            Write_INI("Database" & Database_Number, "Titel", TextBox6.Text)
                            Write_INI("Database" & Database_Number, "Tabelle", CStr(ComboTabelle.SelectedIndex))
                            Write_INI("Database" & Database_Number, "TabellenName", ComboTabelle.Text)
                            ' For MS SQL, DeleteBevor is always stored as "0"; only types 1 and 2
                            ' take it from a check box.
                            Write_INI("Database" & Database_Number, "DeleteBevor", "0")
                        Case Is = 1 'Advanced Office
                            Write_INI("Database" & Database_Number, "ServerType", CStr(CmbConnection.SelectedIndex))
                            Write_INI("Database" & Database_Number, "Datenbank", TextBox15.Text)
                            Write_INI("Database" & Database_Number, "Benutzername", TextBox16.Text)
                            Write_INI("Database" & Database_Number, "Passwort", TextBox17.Text)
                            Write_INI("Database" & Database_Number, "Titel", TextBox18.Text)
                            Write_INI("Database" & Database_Number, "Tabelle", CStr(ComboTabelle.SelectedIndex))
                            Write_INI("Database" & Database_Number, "TabellenName", ComboTabelle.Text)
                            Write_INI("Database" & Database_Number, "TabellenUsername", TextBox9.Text)
                            If CheckBox2.Checked Then
                                Write_INI("Database" & Database_Number, "DeleteBevor", "1")
                            Else
                                Write_INI("Database" & Database_Number, "DeleteBevor", "0")
                            End If

                            ' Art is "0" when RadioButton1 is checked and "1" in every other case.
                            If RadioButton1.Checked Then
                                Write_INI("Database" & Database_Number, "Art", "0")
                            Else
                                Write_INI("Database" & Database_Number, "Art", "1") 'Schlüsseltabelle
                            End If

                        Case Is = 2 'MS Access
                            Write_INI("Database" & Database_Number, "ServerType", CStr(CmbConnection.SelectedIndex))
                            ' For Access, the database path is taken from a label rather than from
                            ' a text box.
                            Write_INI("Database" & Database_Number, "Datenbank", Label22.Text)
                            Write_INI("Database" & Database_Number, "Passwort", TextBox7.Text)
                            Write_INI("Database" & Database_Number, "Titel", TextBox8.Text)
                            Write_INI("Database" & Database_Number, "Tabelle", CStr(ComboTabelle.SelectedIndex))
                            Write_INI("Database" & Database_Number, "TabellenName", ComboTabelle.Text)
                            If CheckBox3.Checked Then
                                Write_INI("Database" & Database_Number, "DeleteBevor", "1")
                            Else
                                Write_INI("Database" & Database_Number, "DeleteBevor", "0")
                            End If
                    End Select

                    'Prüfen ob die Datenbanktabelle in der DB exestiert 
                    mySyncConnectionStrg = CreateSyncConnectionStrg()
                    ' If the typed target table does not exist yet, it is created first. The name
                    ' stored is the one CreateNewDalmetroDataTable returns, so it may differ from
                    ' what was typed.
                    If DbTableExists(ComboZielTables.Text, mySyncConnectionStrg) Then 'Ist die Datentabelle vorhanden ja dann 
                        Write_INI("Database" & Database_Number, "ZielTabelle", ComboZielTables.Text)
                    Else 'Nein Dann die Tabelle neu ieantlegen
                        myZielTabelle = CreateNewDalmetroDataTable(ComboZielTables.Text, mySyncConnectionStrg)
                        ComboZielTables.Items.Add(myZielTabelle)
                        SelectZielTabelle(ComboZielTables, myZielTabelle)
                        Write_INI("Database" & Database_Number, "ZielTabelle", myZielTabelle)
                    End If

                    ' The field mappings are stored as combo indexes, not column names, so they
                    ' only match while the column list keeps the same order. An unselected combo
                    ' stores -1. The sort field also stores its text.
                    Write_INI("Database" & Database_Number, "Feld1", CStr(ComboBox1.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld2", CStr(ComboBox2.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld3", CStr(ComboBox3.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld4", CStr(ComboBox4.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld5", CStr(ComboBox5.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld6", CStr(ComboBox6.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld7", CStr(ComboBox7.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld8", CStr(ComboBox8.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld9", CStr(ComboBox9.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld10", CStr(ComboBox10.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld11", CStr(ComboBox11.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld12", CStr(ComboBox12.SelectedIndex))
                    Write_INI("Database" & Database_Number, "Feld13", CStr(ComboBox13.SelectedIndex))
                    Write_INI("Database" & Database_Number, "IDFeld", CStr(ComboIDField.SelectedIndex))
                    Write_INI("Database" & Database_Number, "SortierFeld", CStr(ComboSortField.SelectedIndex))
                    Write_INI("Database" & Database_Number, "SortierFeldName", ComboSortField.Text)

                    ' These texts are written for every connection type.
                    Write_INI("Database" & Database_Number, "Firma", TextExt1.Text)
                    Write_INI("Database" & Database_Number, "Nachname", TextExt2.Text)
                    Write_INI("Database" & Database_Number, "Vorname", TextExt3.Text)
                    Write_INI("Database" & Database_Number, "TelefonPrivat", TextExt4.Text)
                    Write_INI("Database" & Database_Number, "TelefonGeschaeft", TextExt5.Text)
                    Write_INI("Database" & Database_Number, "Mobilfunk1", TextExt6.Text)
                    Write_INI("Database" & Database_Number, "Mobilfunk2", TextExt7.Text)
                    Write_INI("Database" & Database_Number, "Strasse", TextExt8.Text)
                    Write_INI("Database" & Database_Number, "PLZ", TextExt9.Text)
                    Write_INI("Database" & Database_Number, "Ort", TextExt10.Text)
                    Write_INI("Database" & Database_Number, "Email", TextExt11.Text)
                    Write_INI("Database" & Database_Number, "Extra1", TextExt12.Text)
                    Write_INI("Database" & Database_Number, "Extra2", TextExt13.Text)


                    ' For a new section, the menu entry is added first. Then the four phone keys
                    ' just written from TextExt4 to TextExt7 are replaced with the fixed values
                    ' "P:", "G:", "M1:" and "M2:".
                    If NewDatabase Then
                        ' The menu text is read back from the stored Titel key rather than taken
                        ' from the local Titel variable.
                        AddMenu(Get_InI("Database" & Database_Number, "Titel", ""))

                        Write_INI("Database" & Database_Number, "TelefonPrivat", "P:")
                        Write_INI("Database" & Database_Number, "TelefonGeschaeft", "G:")
                        Write_INI("Database" & Database_Number, "Mobilfunk1", "M1:")
                        Write_INI("Database" & Database_Number, "Mobilfunk2", "M2:")
                        MsgBox("neue Einstellungen gespeichert")
                    Else
                        MsgBox("Einstellungen geändert")
                    End If
                Else
                    MsgBox("Es wurden keine Datenverknüpfen ausgewählt")
                End If
            Else
                MsgBox("Bitte eine Tabelle auswählen")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only if TestConnection succeeds. It opens one connection, and for each section whose
    ''' ZielTabelle has no Extra1 column it adds Extra1 and Extra2 as 50-character nullable columns.
    ''' </summary>
    Private Sub UpdateDataBase_1()
        'This sub Updates all Connections
        Dim Database_Number As Integer = 1
        Dim Sql As String = ""
        Dim Sql2 As String = ""
        Dim mySyncConnectionStrg As String
        Dim myZielTabelle As String
        Dim connection As Data.OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand

        mySyncConnectionStrg = CreateSyncConnectionStrg()
        If TestConnection(mySyncConnectionStrg) Then
            connection = New Data.OleDb.OleDbConnection(mySyncConnectionStrg)
            connection.Open()
            ' The loop stops at the first section whose Titel is empty, so any section after a gap
            ' in the numbering is not visited.
            While Get_InI("Database" & Database_Number, "Titel", "") <> ""
                myZielTabelle = Get_InI("Database" & Database_Number, "ZielTabelle", "")
                If myZielTabelle <> "" Then
                    ' Only Extra1 is checked; both ALTER statements run whenever Extra1 is absent.
                    If Not DbFieldExists("Extra1", myZielTabelle, mySyncConnectionStrg) Then
                        ' The column syntax follows Settings/Typ: 0 uses CHAR(50) and 1 uses
                        ' [varchar] (50). For any other value, Sql and Sql2 keep whatever they
                        ' held before.
                        Select Case CInt(Val(Get_InI("Settings", "Typ", "0")))
                            Case Is = 0
                                ' Doubling "]" keeps the bracketed identifier intact, e.g. the
                                ' name a]b becomes [a]]b].
                                Sql = "ALTER TABLE [" & myZielTabelle.Replace("]", "]]") & "] ADD [Extra1] CHAR(50) NULL;"
                                Sql2 = "ALTER TABLE [" & myZielTabelle.Replace("]", "]]") & "] ADD [Extra2] CHAR(50) NULL;"
                            Case Is = 1
                                Sql = "ALTER TABLE [" & myZielTabelle.Replace("]", "]]") & "] ADD [Extra1] [varchar] (50) NULL;"
                                Sql2 = "ALTER TABLE [" & myZielTabelle.Replace("]", "]]") & "] ADD [Extra2] [varchar] (50) NULL;"
                        End Select
                        ' One command and one open connection are reused for every section, and
                        ' the connection is closed after the loop.
                        command.Connection = connection
                        ExeCuteQuery(Sql, command)
                        ExeCuteQuery(Sql2, command)
                    End If
                End If


                Database_Number += 1
            End While

            connection.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns the number of the first section whose Titel equals myTitel, or 0 if none does. For
    ''' example, with Database1 "A" and Database2 "B", searching "B" returns 2 and searching "C"
    ''' returns 0 after the loop reaches the empty Database3.
    ''' </summary>
    Private Function SearchDataBase(ByVal myTitel As String) As Integer
        Dim Database_Number As Integer = 1
        SearchDataBase = 0
        While Get_InI("Database" & Database_Number, "Titel", "") <> ""
            If Get_InI("Database" & Database_Number, "Titel", "") = myTitel Then
                SearchDataBase = Database_Number
                Exit While
            End If
            Database_Number += 1
        End While
    End Function

    ''' <summary>
    ''' Closes the drop-down and processes pending messages twice so the menu is repainted away
    ''' before Load_Settings runs. Load_Settings receives 0 when the clicked text matches no stored
    ''' title.
    ''' </summary>
    Private Sub DatabasesToolStripMenuItem_DropDownItemClicked_1(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
        Dim Database_Number As Integer
        DatabasesToolStripMenuItem.HideDropDown()
        Me.Refresh()
        Application.DoEvents()
        Application.DoEvents()
        Database_Number = SearchDataBase(e.ClickedItem.Text)
        Load_Settings(Database_Number)
    End Sub

#End Region


End Class
