' Loads a numbered database profile from the INI section "Database" plus its number into the
' form's connection, table and field-mapping controls, and runs synchronisation for one profile or
' for all of them. Load_Settings fills the fields for the stored server type, selects the
' connection type, tests the connection, lists tables or views, and then restores the source
' table, the field combos by stored index, the extra text fields and the target table through
' SelectZielTabelle. The Run/Stop button and SyncMyDataBases share the ThreadIsRunning and
' CancelRunning flags; clearing ThreadIsRunning ends the SyncMyDataBases loop after the current
' profile. ControlValue_1 locks or unlocks the editing controls around a run.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Resets the form with NewItem first; only a number above zero refills it, so zero or a
    ''' negative number leaves the cleared form. A message box reports success, or failure at either
    ''' the connection test or the table restore.
    ''' </summary>
    Private Sub Load_Settings(ByVal DataBaseNumber As Integer)
        ' Repaints the form and lets pending messages run before the slow loading and connection
        ' test start.
        Refresh()
        Application.DoEvents()
        Application.DoEvents()


        NewItem()


        If DataBaseNumber > 0 Then
            LblDataBaseNumer.Text = DataBaseNumber

            'Einstellungen laden und in die Felder schreiben
            Dim MyZielTabelle As String = Get_InI("Database" & DataBaseNumber, "ZielTabelle", "")
            Dim MyConnString As String
            Dim Result As Boolean
            Dim MyTabelle As String
            ' A missing or non-numeric ServerType gives Val 0, so such a profile is treated as
            ' type 0. A value outside 0 to 2 fills no fields but is still used as the combo index
            ' below.
            Dim MyServerType As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "ServerType", ""))) '" 0 = MS; 1 = ODBC; 2 = Access"

            Select Case MyServerType
                Case 0
                    TextBox1.Text = Get_InI("Database" & DataBaseNumber, "Server", "")
                    TextBox2.Text = Get_InI("Database" & DataBaseNumber, "Port", "")
                    TextBox3.Text = Get_InI("Database" & DataBaseNumber, "Passwort", "")
                    TextBox4.Text = Get_InI("Database" & DataBaseNumber, "Benutzername", "")
                    TextBox5.Text = Get_InI("Database" & DataBaseNumber, "Datenbank", "")
                    TextBox6.Text = Get_InI("Database" & DataBaseNumber, "Titel", "")
                    ' The stored flag is inverted for the checkbox: Direkt missing or 1 leaves
                    ' CheckBox1 unchecked, and Direkt=0 checks it.
                    If Val(Get_InI("Database" & DataBaseNumber, "Direkt", "1")) = 1 Then
                        CheckBox1.Checked = False
                    Else
                        CheckBox1.Checked = True
                    End If
                Case 1
                    TextBox9.Text = Get_InI("Database" & DataBaseNumber, "TabellenUsername", "")
                    TextBox15.Text = Get_InI("Database" & DataBaseNumber, "Datenbank", "")
                    TextBox16.Text = Get_InI("Database" & DataBaseNumber, "Benutzername", "")
                    TextBox17.Text = Get_InI("Database" & DataBaseNumber, "Passwort", "")
                    TextBox18.Text = Get_InI("Database" & DataBaseNumber, "Titel", "")
                    ' Art 0 or missing selects RadioButton1, which makes the ODBC listing below
                    ' use tables; any other value selects RadioButton2 and views.
                    If (Val(Get_InI("Database" & DataBaseNumber, "Art", "0"))) = 0 Then
                        RadioButton1.Checked = True
                    Else
                        RadioButton2.Checked = True
                    End If
                    ' DeleteBevor defaults to 1, so a profile without the key gets the box
                    ' checked; CheckBox3 for type 2 follows the same rule.
                    If Val(Get_InI("Database" & DataBaseNumber, "DeleteBevor", "1")) = 1 Then
                        CheckBox2.Checked = True
                    Else
                        CheckBox2.Checked = False
                    End If

                Case 2
                    Label22.Text = Get_InI("Database" & DataBaseNumber, "Datenbank", "")
                    TextBox7.Text = Get_InI("Database" & DataBaseNumber, "Passwort", "")
                    TextBox8.Text = Get_InI("Database" & DataBaseNumber, "Titel", "")
                    If Val(Get_InI("Database" & DataBaseNumber, "DeleteBevor", "1")) = 1 Then
                        CheckBox3.Checked = True
                    Else
                        CheckBox3.Checked = False
                    End If
            End Select

            Application.DoEvents()
            Application.DoEvents()
            ' The connection string is built from the combo's selected index, not from
            ' MyServerType directly, so the type has to be selected here before the string is
            ' built.
            CmbConnection.SelectedIndex = MyServerType
            Application.DoEvents()
            Application.DoEvents()


            MyConnString = MyDataBaseConnection(CmbConnection.SelectedIndex)

            ' '' Start find Table
            If MyServerType = 1 Then
                'Test Connection ODBC
                Result = TestConnectionODBC(MyConnString)
            Else
                'Test Connection
                Result = TestConnection(MyConnString)
            End If

            If Result = True Then
                Button1.Enabled = False


                ' Each branch overwrites Result with the listing outcome, so a connection that
                ' tests fine but fails to list its tables still ends in the error message.
                Select Case MyServerType

                    Case 0
                        'Ms SQL
                        'Alle Tabellen auflisten
                        Result = List_Schemas(ComboTabelle, MyConnString)
                    Case 1
                        'ODBC
                        If RadioButton1.Checked Then
                            'Tabellen Auflisten
                            Result = List_TablesODBC(ComboTabelle, MyConnString)
                        Else
                            'Views
                            Result = List_ViewsODBC(ComboTabelle, MyConnString)
                        End If

                    Case 2
                        Result = List_AccessTables(ComboTabelle, MyConnString)

                End Select

                'Quell tabelle finden
                Dim MyTabelleIndex As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Tabelle", "")))
                ' Val of a missing Tabelle key is 0, so only an explicitly negative stored index
                ' blocks the restore. An empty TabellenName also blocks it, and both cases lead to
                ' the error message.
                MyTabelle = Get_InI("Database" & DataBaseNumber, "TabellenName", "")
                If MyTabelleIndex >= 0 And MyTabelle <> "" And Result = True Then
                    ' The saved name is matched against the listed items with the = operator. If
                    ' no item matches, ComboTabelle keeps its current selection and the field
                    ' combos are still set below.
                    For a = 0 To ComboTabelle.Items.Count - 1
                        If MyTabelle = ComboTabelle.Items.Item(a).ToString() Then
                            ComboTabelle.SelectedIndex = a
                            Exit For
                        End If

                    Next
                    ' The field combos are set by index next. An index at or above the item
                    ' count (the table is no longer listed, or has fewer columns now) leaves that
                    ' combo unselected.
                    Application.DoEvents()
                    ' Field mappings are stored as positions, not column names. If the source
                    ' columns were reordered, the same index maps a different column. The default
                    ' -1 clears the selection.
                    Dim FeldIndex = Function(cmb As ComboBox, Schluessel As String) As Integer
                                        ' Example: Feld3=2 with 4 items selects the third entry,
                                        ' while Feld3=5 with 4 items gives -1.
                                        Dim Index As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, Schluessel, "-1")))
                                        Return If(Index < cmb.Items.Count, Index, -1)
                                    End Function
                    ComboBox1.SelectedIndex = FeldIndex(ComboBox1, "Feld1")
                    ComboBox2.SelectedIndex = FeldIndex(ComboBox2, "Feld2")
                    ComboBox3.SelectedIndex = FeldIndex(ComboBox3, "Feld3")
                    ComboBox4.SelectedIndex = FeldIndex(ComboBox4, "Feld4")
                    ComboBox5.SelectedIndex = FeldIndex(ComboBox5, "Feld5")
                    ComboBox6.SelectedIndex = FeldIndex(ComboBox6, "Feld6")
                    ComboBox7.SelectedIndex = FeldIndex(ComboBox7, "Feld7")
                    ComboBox8.SelectedIndex = FeldIndex(ComboBox8, "Feld8")
                    ComboBox9.SelectedIndex = FeldIndex(ComboBox9, "Feld9")
                    ComboBox10.SelectedIndex = FeldIndex(ComboBox10, "Feld10")
                    ComboBox11.SelectedIndex = FeldIndex(ComboBox11, "Feld11")
                    ComboBox12.SelectedIndex = FeldIndex(ComboBox12, "Feld12")
                    ComboBox13.SelectedIndex = FeldIndex(ComboBox13, "Feld13")

                    ComboIDField.SelectedIndex = FeldIndex(ComboIDField, "IDFeld")
                    ComboSortField.SelectedIndex = FeldIndex(ComboSortField, "SortierFeld")

                    TextExt1.Text = Get_InI("Database" & DataBaseNumber, "Firma", "")
                    TextExt2.Text = Get_InI("Database" & DataBaseNumber, "Nachname", "")
                    TextExt3.Text = Get_InI("Database" & DataBaseNumber, "Vorname", "")
                    TextExt4.Text = Get_InI("Database" & DataBaseNumber, "TelefonPrivat", "")
                    TextExt5.Text = Get_InI("Database" & DataBaseNumber, "TelefonGeschaeft", "")
                    TextExt6.Text = Get_InI("Database" & DataBaseNumber, "Mobilfunk1", "")
                    TextExt7.Text = Get_InI("Database" & DataBaseNumber, "Mobilfunk2", "")
                    TextExt8.Text = Get_InI("Database" & DataBaseNumber, "Strasse", "")
                    TextExt9.Text = Get_InI("Database" & DataBaseNumber, "PLZ", "")
                    TextExt10.Text = Get_InI("Database" & DataBaseNumber, "Ort", "")
                    TextExt11.Text = Get_InI("Database" & DataBaseNumber, "Email", "")
                    TextExt12.Text = Get_InI("Database" & DataBaseNumber, "Extra1", "")
                    TextExt13.Text = Get_InI("Database" & DataBaseNumber, "Extra2", "")

                    SelectZielTabelle(ComboZielTables, MyZielTabelle)

                    Button2.Enabled = True

                    MsgBox("Einstellungen geladen")

                Else
                    MsgBox("Es ist ein Fehler aufgetreten")
                End If
                ' '' End Find Table
            Else
                MsgBox("Es ist ein Fehler aufgetreten")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Selects the first item whose text equals Tabelle after LCase on both sides. Example: items
    ''' "Kontakte" and "Archiv" with Tabelle "ARCHIV" select index 1. If nothing matches, a fixed
    ''' default table name is tried, and if that is absent too the combo stays unselected.
    ''' </summary>
    Private Sub SelectZielTabelle(ByVal cmb As ComboBox, ByVal Tabelle As String)
        For a = 0 To cmb.Items.Count - 1
            If LCase(cmb.Items.Item(a).ToString) = LCase(Tabelle) Then
                cmb.SelectedIndex = a
                Exit For
            End If
        Next

        ' The fallback is tried only when SelectedIndex is -1, so a selection left over from
        ' before the call is kept even when Tabelle found no match.
        If cmb.SelectedIndex = -1 Then
            For a = 0 To cmb.Items.Count - 1
                If LCase(cmb.Items.Item(a).ToString) = LCase("DalmetroKontakte") Then
                    cmb.SelectedIndex = a
                    Exit For
                End If
            Next
        End If

    End Sub

    Private Sub NeuToolStripMenuItem_Click(ByVal sender As System.Object, _
                                           ByVal e As System.EventArgs)
        NewItem()
    End Sub


    Private Sub SettingsToolStripMenuItem_Click(ByVal sender As System.Object, _
                                            ByVal e As System.EventArgs) _
                                            Handles SettingsToolStripMenuItem.Click

        FrmDestinationDatabase.Show()
    End Sub

    ''' <summary>
    ''' Toggles on the button caption: "Run" starts a sync of the loaded profile, and any other
    ''' caption stops it. Nothing happens unless LblDataBaseNumer shows a profile number above zero.
    ''' </summary>
    Private Sub Button3_Click_1(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs)

        If Val(LblDataBaseNumer.Text) > 0 Then
            Dim MyDatenbankNumber As Integer = CInt(Val(LblDataBaseNumer.Text))

            If Button3.Text = "Run" Then
                ' Both flags are set before the controls are locked, so a sync that checks them
                ' sees a running, uncancelled state from its start.
                CancelRunning = False
                ThreadIsRunning = True
                ControlValue(False)
                Button3.Text = "Stop"

                Dim MyServerType As Integer = CInt(Val(Get_InI("Database" & MyDatenbankNumber, "ServerType", ""))) '" 0 = MS; 1 = ODBC; 2 = Access"
                If MyServerType = 1 Then
                    ' The sync runs on this UI thread and returns only when it is done. A Stop
                    ' click can be handled during it only if the sync processes window messages.
                    SyncronisiereDataBaseODBC(MyDatenbankNumber, True)
                Else
                    SyncronisiereDataBase(MyDatenbankNumber, True)
                End If


                ' State is restored the same way whether the sync finished or was cancelled.
                ThreadIsRunning = False
                ControlValue(True)
                Button3.Text = "Run"

            Else
                ' Stop only sets the flags and the caption; it relies on the running sync to
                ' notice them.
                ThreadIsRunning = False
                CancelRunning = True
                Button3.Text = "Run"
            End If

        End If
    End Sub

    Private Sub ControlValue_1(ByVal MyOn As Boolean)
        ComboBox1.Enabled = MyOn
        ComboBox2.Enabled = MyOn
        ComboBox3.Enabled = MyOn
        ComboBox4.Enabled = MyOn
        ComboBox5.Enabled = MyOn
        ComboBox6.Enabled = MyOn
        ComboBox7.Enabled = MyOn
        ComboBox7.Enabled = MyOn
        ComboBox8.Enabled = MyOn
        ComboBox9.Enabled = MyOn
        ComboBox10.Enabled = MyOn
        ComboBox11.Enabled = MyOn
        ComboBox12.Enabled = MyOn
        ComboBox13.Enabled = MyOn
        TextExt1.Enabled = MyOn
        TextExt2.Enabled = MyOn
        TextExt3.Enabled = MyOn
        TextExt4.Enabled = MyOn
        TextExt5.Enabled = MyOn
        TextExt6.Enabled = MyOn
        TextExt7.Enabled = MyOn
        TextExt8.Enabled = MyOn
        TextExt9.Enabled = MyOn
        TextExt10.Enabled = MyOn
        TextExt11.Enabled = MyOn
        TextExt12.Enabled = MyOn
        TextExt13.Enabled = MyOn
        ComboTabelle.Enabled = MyOn
        ComboIDField.Enabled = MyOn
        ComboSortField.Enabled = MyOn
        ComboZielTables.Enabled = MyOn
        Button1.Enabled = MyOn
        If MyOn = True Then
            Button2.Enabled = False
        Else
            ' While the other controls are locked, Button3 stays usable only when a profile is
            ' loaded, so it can serve as Stop during a run. Unlocking leaves Button3 as it was.
            If Val(LblDataBaseNumer.Text) > 0 Then
                Button3.Enabled = True
            Else
                Button3.Enabled = False
            End If
        End If
        Button2.Enabled = MyOn
        SettingsToolStripMenuItem.Enabled = MyOn
        NeuToolStripMenuItem1.Enabled = MyOn
        DatabasesToolStripMenuItem.Enabled = MyOn

    End Sub

    ''' <summary>
    ''' Syncs each profile from Database1 upward and stops at the first number whose ServerType is
    ''' empty, so profiles after a gap in the numbering are never reached. Example: sections 1, 2
    ''' and 4 sync only 1 and 2.
    ''' </summary>
    Public Sub SyncMyDataBases(ByVal Display As Boolean)
        Dim MyI As Integer = 1
        While Get_InI("Database" & MyI, "ServerType", "") <> ""
            ' With Display False, no window messages are processed between profiles.
            If Display Then Application.DoEvents()
            If Display Then Application.DoEvents()
            Dim MyServerType As Integer = CInt(Val(Get_InI("Database" & MyI, "ServerType", ""))) '" 0 = MS; 1 = ODBC; 2 = Access"

            If MyServerType = 1 Then
                SyncronisiereDataBaseODBC(MyI, Display)
            Else
                SyncronisiereDataBase(MyI, Display)
            End If


            MyI += 1
            If Display Then Application.DoEvents()
            If Display Then Application.DoEvents()
            ' The loop goes on only while ThreadIsRunning is True. A caller has to set it before
            ' calling; otherwise only the first profile syncs and the loop ends.
            If ThreadIsRunning = False Then
                'Canceled
                Exit While
            End If
        End While

    End Sub

End Class
