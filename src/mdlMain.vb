Imports System.IO
Imports System.Management
Imports System.Net.Mail
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Module mdlMain

    Public PKtName As String = "PelsaRix"
    Public HDDSerial As String
    Public secretPhase As String
    Public IniFileName As String
    Public IniFileNameUser As String
    Public MasterIniFileName As String
    Public LogFileName As String
    Public SystemLogFileName As String
    Public DatabaseName As String = ""
    Public SyncDatabase As String
    Public SyncServer As String
    Public SyncDatabasePort As String
    Public SyncDatabaseUser As String
    Public SyncDatabasePasswort As String
    Public Trial As Boolean
    Public ThreadIsRunning As Boolean
    Public ThreadOutput As String
    Public MyInterVal As Integer
    Public StartTimerOnStart As Boolean
    Public StartMinimized As Boolean
    Public FormatiereTelefonnummern As Boolean
    Public RemoveOnlyText As Boolean
    Public TelefonnummernFormat As String = "I (V) N"
    Public MyVorwahlDatabaseConnect As String
    Public SVorwahlenExist As Boolean
    Public Ext1, Ext2, Ext3, Ext4, Ext5, Ext6, Ext7, Ext8, Ext9, Ext10, Ext11, Ext12, Ext13 As String

    Private IniLock As New Object
    Private LogLock As New Object

#Region " INI "

    ' Liest Key aus [Section] der IniFileName (Groß-/Kleinschreibung egal); fehlt er, gilt DefaultWert
    Public Function Get_InI(Section As String, Key As String, DefaultWert As String) As String
        SyncLock IniLock
            If Not File.Exists(IniFileName) Then Return DefaultWert
            Dim ImAbschnitt As Boolean = False
            For Each Zeile In File.ReadAllLines(IniFileName)
                Dim Abschnitt = IniSection(Zeile)
                If Abschnitt IsNot Nothing Then
                    ImAbschnitt = String.Compare(Abschnitt, Section, True) = 0
                ElseIf ImAbschnitt AndAlso String.Compare(IniKey(Zeile), Key, True) = 0 Then
                    Return Zeile.Substring(Zeile.IndexOf("=") + 1).Trim()
                End If
            Next
            Return DefaultWert
        End SyncLock
    End Function

    ' Schreibt Key=Wert in [Section]; Datei, Abschnitt und Key werden bei Bedarf angelegt
    Public Sub Write_INI(Section As String, Key As String, Wert As String)
        SyncLock IniLock
            Dim Zeilen As New List(Of String)
            If File.Exists(IniFileName) Then Zeilen.AddRange(File.ReadAllLines(IniFileName))
            Dim NeueZeile = Key & "=" & Wert
            Dim Einfuegen = -1
            For I = 0 To Zeilen.Count - 1
                Dim Abschnitt = IniSection(Zeilen(I))
                If Abschnitt IsNot Nothing Then
                    If Einfuegen >= 0 Then Exit For
                    If String.Compare(Abschnitt, Section, True) = 0 Then Einfuegen = I + 1
                ElseIf Einfuegen >= 0 Then
                    If String.Compare(IniKey(Zeilen(I)), Key, True) = 0 Then
                        Zeilen(I) = IniKey(Zeilen(I)) & "=" & Wert
                        Einfuegen = -2
                        Exit For
                    End If
                    If Zeilen(I).Trim() <> "" Then Einfuegen = I + 1
                End If
            Next
            If Einfuegen >= 0 Then
                Zeilen.Insert(Einfuegen, NeueZeile)
            ElseIf Einfuegen = -1 Then
                If Zeilen.Count > 0 AndAlso Zeilen(Zeilen.Count - 1).Trim() <> "" Then Zeilen.Add("")
                Zeilen.Add("[" & Section & "]")
                Zeilen.Add(NeueZeile)
            End If
            File.WriteAllLines(IniFileName, Zeilen)
        End SyncLock
    End Sub

    ' Name des Abschnitts, wenn die Zeile "[Name]" ist, sonst Nothing
    Private Function IniSection(Zeile As String) As String
        Dim T = Zeile.Trim()
        If T.StartsWith("[") AndAlso T.EndsWith("]") Then Return T.Substring(1, T.Length - 2).Trim()
        Return Nothing
    End Function

    ' Key einer Zeile "Key=Wert", sonst Nothing
    Private Function IniKey(Zeile As String) As String
        If Zeile.IndexOf("=") < 0 Then Return Nothing
        Return Zeile.Substring(0, Zeile.IndexOf("=")).Trim()
    End Function

    ' Erste Nummer N, deren [DatabaseN] keinen Titel hat
    Public Function Get_NextDataBaseNumber() As Integer
        Dim N As Integer = 1
        While Get_InI("Database" & N, "Titel", "") <> ""
            N += 1
        End While
        Return N
    End Function

    ' True, wenn eine [DatabaseN] (bis zur ersten ohne Titel) den Titel schon trägt
    Public Function Find_DataTitel(Titel As String) As Boolean
        Dim N As Integer = 1
        While Get_InI("Database" & N, "Titel", "") <> ""
            If Get_InI("Database" & N, "Titel", "") = Titel Then Return True
            N += 1
        End While
        Return False
    End Function

#End Region

#Region " Programm und Dateien "

    ' Version der Assembly, z.B. "1.0.0"
    Public Function GetProgramVersion() As String
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3)
    End Function

    ' Seriennummer des Laufwerks (WMI Win32_LogicalDisk); "" wenn sie nicht lesbar ist (z.B. unter Mono)
    Public Function GetDriveSerialNumber(Laufwerk As String) As String
        Try
            Using Disk As New ManagementObject("Win32_LogicalDisk.DeviceID=""" & UCase(Laufwerk) & """")
                Return Disk("VolumeSerialNumber").ToString()
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ' Hängt das Trennzeichen an, wenn es fehlt; "\" steht für den Verzeichnistrenner des Systems
    Public Function AddBackslash(Pfad As String, Zeichen As String) As String
        If Zeichen = "\" Then Zeichen = Path.DirectorySeparatorChar
        If Pfad.EndsWith(Zeichen) Then Return Pfad
        Return Pfad & Zeichen
    End Function

    ' Kommandozeile: /Minimized und /StarteTimer
    Public Sub CommandLineParameter()
        For Each Parameter In Environment.GetCommandLineArgs()
            Select Case LCase(Parameter)
                Case "/minimized" : StartMinimized = True
                Case "/startetimer" : StartTimerOnStart = True
            End Select
        Next
    End Sub

    ' True, wenn die Datei existiert
    Public Function File_Exist(Datei As String) As Boolean
        Return File.Exists(Datei)
    End Function

    ' Dateiendung mit Punkt, z.B. ".mdb"
    Public Function Get_FileExstension(Datei As String) As String
        Return Path.GetExtension(Datei)
    End Function

    ' Dateiname ohne Pfad ("\" oder "/"), "" für Nothing
    Public Function ExtractFileName(Pfad As String) As String
        If Pfad Is Nothing Then Return ""
        Return Pfad.Substring(Pfad.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Function

    ' pelsarix.mdb im Programmordner, Dokumente\PelsaRix oder CommonProgramFiles\PelsaRix; "" wenn keine
    Public Function Search_Internal_AccessDB() As String
        For Each Ordner In {Application.StartupPath,
                            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), PKtName),
                            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), PKtName)}
            Dim Datei = AddBackslash(Ordner, "\") & "pelsarix.mdb"
            If File.Exists(Datei) Then Return Datei
        Next
        Return ""
    End Function

    ' True beim Lauf im Debugger
    Public Function IsExecutedInIDE() As Boolean
        Return Debugger.IsAttached
    End Function

#End Region

#Region " Logdateien "

    ' Zeile mit Datum in SystemLogFileName
    Public Sub WriteLogFile(Meldung As String)
        AppendLog(SystemLogFileName, Meldung)
    End Sub

    ' Fehlerzeile mit Datum in LogFileName
    Public Sub WriteErrorLogFile(Methode As String, Datei As String, Zeile As String, Meldung As String)
        AppendLog(LogFileName, "Methode: " & Methode & " | Datei: " & Datei & " | Zeile: " & Zeile & " | " & Meldung)
    End Sub

    ' Hängt eine Zeile an; Fehler werden verschluckt, auch aus Worker-Threads sicher
    Private Sub AppendLog(Datei As String, Meldung As String)
        SyncLock LogLock
            Try
                File.AppendAllText(Datei, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Meldung & vbCrLf)
            Catch
            End Try
        End SyncLock
    End Sub

#End Region

#Region " Texte "

    ' Die ersten n Zeichen
    Public Function LeftStrg(Text As String, Anzahl As Integer) As String
        Return Left(Text, Anzahl)
    End Function

    ' Hängt NeuText mit Trennzeichen an (Davor: stellt ihn voran); leerer Text ergibt NeuText
    Public Function AppendText(Text As String, NeuText As String, Trennzeichen As String, Davor As Boolean) As String
        If Text = "" Then Return NeuText
        Return If(Davor, NeuText & Trennzeichen & Text, Text & Trennzeichen & NeuText)
    End Function

    ' Die Adresse, wenn sie eine gültige E-Mail-Adresse ist, sonst ""
    Public Function ValidateEmail(Adresse As String) As String
        Try
            Dim Mail As New MailAddress(Adresse.Trim())
            If Mail.Address = Adresse.Trim() AndAlso Mail.Host.Contains(".") Then Return Mail.Address
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ' Tabellenname für CREATE TABLE [..]: alles außer Buchstaben, Ziffern und _ wird _
    Public Function ReplaceTabellenName(TabellenName As String) As String
        Return Regex.Replace(TabellenName, "[^\p{L}\p{Nd}_]", "_")
    End Function

#End Region

#Region " Telefonnummern "

    ' Nummer nach den Einstellungen: formatieren, nur Text entfernen oder unverändert
    Public Function Get_Telefonnumber(Nummer As String, VorwahlenExist As Boolean, Formatierung As String, Anzeigen As Boolean) As String
        If FormatiereTelefonnummern Then Return CreateTelefonNumber(Nummer, VorwahlenExist, Formatierung, Anzeigen)
        If RemoveOnlyText Then Return NurZiffern(Nummer)
        Return Nummer
    End Function

    ' Zerlegt die Nummer in I (international), V (Vorwahl aus sVorwahlen) und N und setzt sie ins Format
    Public Function CreateTelefonNumber(Nummer As String, VorwahlenExist As Boolean, Formatierung As String, Anzeigen As Boolean) As String
        Dim Rest = NurZiffern(Replace(Nummer & "", "(0)", "")), I = "", V = ""
        If Rest.Replace("+", "") = "" Then Return ""
        If Rest.StartsWith("+") Or Rest.StartsWith("00") Then
            Rest = Rest.Substring(If(Rest.StartsWith("+"), 1, 2))
            I = "+" & Left(Rest, LaenderCodeLaenge(Rest))
            Rest = Mid(Rest, I.Length)
        ElseIf Rest.StartsWith("0") Then
            I = "+49"
            Rest = Rest.Substring(1)
        End If
        If VorwahlenExist AndAlso I = "+49" Then V = SucheVorwahl(Rest)
        Rest = Rest.Substring(V.Length)
        Dim Ergebnis = ""
        For Each Zeichen In Formatierung
            Select Case Zeichen
                Case "I"c : Ergebnis &= I
                Case "V"c : Ergebnis &= V
                Case "N"c : Ergebnis &= Rest
                Case Else : Ergebnis &= Zeichen
            End Select
        Next
        Ergebnis = Regex.Replace(Ergebnis.Replace("()", ""), " {2,}", " ").Trim()
        If Anzeigen Then MsgBox(Ergebnis, , PKtName)
        Return Ergebnis
    End Function

    ' Nur Ziffern und ein führendes +
    Private Function NurZiffern(Nummer As String) As String
        Dim Zeichen = Regex.Replace(Nummer & "", "[^\d+]", "")
        Return If(Zeichen.StartsWith("+"), "+", "") & Zeichen.Replace("+", "")
    End Function

    ' Länge der Ländervorwahl nach ITU: 1 und 7 einstellig, die zweistelligen aus der Liste, sonst dreistellig
    Private Function LaenderCodeLaenge(Rest As String) As Integer
        If Rest.StartsWith("1") Or Rest.StartsWith("7") Then Return 1
        If " 20 27 30 31 32 33 34 36 39 40 41 43 44 45 46 47 48 49 51 52 53 54 55 56 57 58 60 61 62 63 64 65 66 81 82 84 86 90 91 92 93 94 95 98 ".Contains(" " & Left(Rest, 2) & " ") Then Return 2
        Return 3
    End Function

    ' Längste Vorwahl (ohne 0) am Anfang von Rest, die in sVorwahlen steht (dort mit 0); "" wenn keine
    Private Function SucheVorwahl(Rest As String) As String
        Try
            Using Con As New OleDbConnection(MyVorwahlDatabaseConnect), Cmd As New OleDbCommand("SELECT Vorwahl FROM sVorwahlen WHERE Vorwahl = ?", Con)
                Con.Open()
                For Laenge = Math.Min(5, Rest.Length - 1) To 2 Step -1
                    Cmd.Parameters.Clear()
                    Cmd.Parameters.AddWithValue("?", "0" & Left(Rest, Laenge))
                    Dim Reader = Cmd.ExecuteReader()
                    Dim Gefunden = Reader.Read()
                    Reader.Close()
                    If Gefunden Then Return Left(Rest, Laenge)
                Next
            End Using
        Catch ex As Exception
            WriteErrorLogFile("CreateTelefonNumber", "mdlMain.vb", "", ex.Message)
        End Try
        Return ""
    End Function

#End Region

End Module
