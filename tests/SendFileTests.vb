' Tests SendFile in each mode. In W, punches go to PortalStub in chunks and a refused file ends up
' in ERR. In A, one terminal's transactions go to GAW, directly or through an authenticating
' proxy. In D, punches go into a SQLite file through the SQLite-backed SqlClient, in the PTM, SAVI
' and ALTRO layouts. Database sets up group, format and schema for the D tests, and Righe reads
' rows back as "|"-joined strings for comparison.
Imports Microsoft.Data.Sqlite

Public Class SendFileTests
    <Test, Timeout(60000)>
    Public Sub Punches_go_to_the_portal_in_pieces_and_refused_ones_to_ERR()
        Dim Base As String = Ambiente.Gruppo("W")
        ' With a limit of 2 lines, three lines go out as two pieces, 001 and 002.
        ZPORTAL.MAX_LINES_ZP = "2"
        ZPORTAL.Array_GRP(1).Thread = True
        Dim Marca As String = Guid.NewGuid().ToString("N")
        File.WriteAllText(Base & "GRP1/TIMB.TXT", Marca & " 1" & vbCrLf & Marca & " 2" & vbCrLf & Marca & " 3" & vbCrLf)
        Call New SendFile(1, "W", True).Send_File()
        ' Substring(18) drops the fixed-length prefix of the SENT names, leaving the piece number
        ' and the file name.
        Assert.That(Directory.GetFiles(Base & "GRP1/SENT").Select(Function(f) Path.GetFileName(f).Substring(18)), [Is].EquivalentTo({"001.TIMB.TXT", "002.TIMB.TXT"}))
        Assert.That(File.Exists(Base & "GRP1/TIMB.TXT"), [Is].False)
        ' The GUID marker tells this run's punches apart from other files in PortalStub's punches
        ' folder.
        Assert.That(Directory.GetFiles(Path.Combine(Ambiente.DatiStub, "punches")).Count(Function(f) File.ReadAllText(f).Contains(Marca)), [Is].EqualTo(2))

        ' PortalStub rejects the wrong password with FALSE, so the file is moved to ERR.
        ZPORTAL.Array_GRP(1).Password = "wrong"
        File.WriteAllText(Base & "GRP1/TIMB.TXT", Marca & " 4" & vbCrLf)
        Call New SendFile(1, "W", True).Send_File()
        Assert.That(Directory.GetFiles(Base & "GRP1/ERR").Length, [Is].EqualTo(1))
        Call New SendFile(1, "W", True).Send_File()
        Assert.That(Directory.GetFiles(Base & "GRP1/ERR").Select(Function(f) File.ReadAllText(f)), [Is].EqualTo({Marca & " 4" & vbCrLf}))
        ' MAX_LINES_ZP is shared static state, so it is reset for later tests.
        ZPORTAL.MAX_LINES_ZP = "400"
    End Sub

    <Test>
    Public Sub Access_transactions_of_one_terminal_go_to_GAW_and_the_rest_stays()
        Dim Base As String = Ambiente.Gruppo("A", "NO_GAW_URL=Y" & vbCrLf & "Z-PORTAL_GAW_URL=" & Ambiente.Portale & "/gaw")
        ZPORTAL.Array_GRP(1).Thread = True
        ' The non-ASCII É checks that the text reaches the transaction file unchanged.
        File.WriteAllText(Base & "GRP1/TIMB.TXT", "0001 IN JOSÉ" & vbCrLf & "0002 OUT" & vbCrLf)
        Call New SendFile(1, "A", True, "0001").Send_File()
        Dim Inviati() As String = Directory.GetFiles(Path.Combine(Ambiente.Stub_Gruppo(), "transactions"))
        Assert.That(Inviati.Select(Function(f) File.ReadAllText(f).Trim), [Is].EqualTo({"0001 IN JOSÉ"}))
        Assert.That(File.ReadAllText(Base & "GRP1/TIMB.TXT"), [Is].EqualTo("0002 OUT" & vbCrLf))

        ' Through a proxy that asks for the group's proxy user and password.
        Base = Ambiente.Gruppo("A", String.Join(vbCrLf, {"NO_GAW_URL=Y", "Z-PORTAL_GAW_URL=http://portal.invalid/zportal/gaw", "Z-PORTAL_PROXY_ENABLED=Y",
            "Z-PORTAL_PROXY_SERVER=127.0.0.1", "Z-PORTAL_PROXY_PORT=" & Ambiente.Server(False), "Z-PORTAL_PROXY_USER=pu", "Z-PORTAL_PROXY_PWD=" & Support.Tw_EnCode("pp")}))
        ZPORTAL.Array_GRP(1).Thread = True
        File.WriteAllText(Base & "GRP1/TIMB.TXT", "0001 OUT" & vbCrLf)
        Call New SendFile(1, "A", True, "0001").Send_File()
        Assert.That(Directory.GetFiles(Path.Combine(Ambiente.Stub_Gruppo(), "transactions")).Select(Function(f) File.ReadAllText(f).Trim), [Is].EqualTo({"0001 OUT"}))
    End Sub

    ' Mode D: a database for the SQLite stand-in of SqlClient, made from stubs/sqlclient/schema.sql.
    Private Base As String

    Private Function Database(ByVal Applicativo As String) As SqliteConnection
        Base = Path.Combine(Ambiente.Radice, Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(Base)
        ' Writes the PTMFMT record at fixed widths: name padded to 42, the format to 65, then the
        ' direction codes.
        File.WriteAllText(Path.Combine(Ambiente.Cartella_Programma, "format.dat"), "PTMFMT".PadRight(42) & "%4t%10n%2g%2m%2a%2H%2M%v".PadRight(65) & "E   U  " & vbCrLf)
        Ambiente.Gruppo("D", "Z-PORTAL_DB_APPL=" & Applicativo & vbCrLf & "Z-PORTAL_DB_INSTANCE=" & Base & "punches.db" & vbCrLf & "FMT_OUTPUT_TMB_PORTAL=PTMFMT")
        ZPORTAL.Array_GRP(1).Thread = True
        ' Opens the same SQLite file the program writes to, for the schema and the checks.
        Dim Connessione As New SqliteConnection("Data Source=" & Base & "punches.db")
        Connessione.Open()
        Dim Schema As SqliteCommand = Connessione.CreateCommand()
        Schema.CommandText = File.ReadAllText(Path.Combine(Ambiente.Cartella_Programma, "schema.sql"))
        Schema.ExecuteNonQuery()
        Return Connessione
    End Function

    ''' <summary>
    ''' Joins each row's columns with "|". For INSERT or CREATE it returns an empty list.
    ''' </summary>
    Private Function Righe(ByVal Connessione As SqliteConnection, ByVal Sql As String) As List(Of String)
        Dim Comando As SqliteCommand = Connessione.CreateCommand()
        Comando.CommandText = Sql
        Dim Risultato As New List(Of String)
        Using Lettore = Comando.ExecuteReader()
            While Lettore.Read()
                Risultato.Add(String.Join("|", Enumerable.Range(0, Lettore.FieldCount).Select(Function(i) Lettore(i))))
            End While
        End Using
        Return Risultato
    End Function

    <Test>
    Public Sub PTM_punches_land_by_badge_and_unknown_or_repeated_ones_wait()
        Dim Db As SqliteConnection = Database("PTM")
        Righe(Db, "INSERT INTO Anagrafica_Dipendente VALUES (7, '0000012345', '')")
        File.WriteAllText(ZPORTAL.Array_GRP(1).Path & "TIMB.TXT", "000100000123452512260800E" & vbCrLf & "000100000999992512260815U" & vbCrLf & "000100000123452512260800E" & vbCrLf)
        Call New SendFile(1, "D", True).Send_File()
        ' Only the first line lands, with employee 7 and E stored as -1.
        Assert.That(Righe(Db, "SELECT * FROM Timbrature"), [Is].EqualTo({"7|0|0001|25/12/2026|08:00|-1|0000"}))
        ' The unknown badge waits with state 1000. The repeated punch waits with state 3022.
        Assert.That(Righe(Db, "SELECT BADGE, VERSO, STATO FROM Timbrature_Appoggio"), [Is].EqualTo({"0000099999|0|1000", "0000012345|-1|3022"}))
    End Sub

    <Test>
    Public Sub SAVI_punches_land_in_TTMI()
        Dim Db As SqliteConnection = Database("SAVI")
        ' Badge padded to 15 characters, person 42, company 3, valid from 20200101 to 20991231.
        Righe(Db, "INSERT INTO NBADGE VALUES ('0000012345     ', '42', '3', 20200101, 20991231)")
        File.WriteAllText(ZPORTAL.Array_GRP(1).Path & "TIMB.TXT", "000100000123452512260800E" & vbCrLf & "000100000123452512261230UM" & vbCrLf)
        Call New SendFile(1, "D", True).Send_File()
        ' Dates become YYMMDD and times HHMMSS. E gives 1 and U gives 2, and the company is padded
        ' to six digits and the person to seven. The trailing M on the second line changes the
        ' record types to 1 and 3 and the key suffix to 13.
        Assert.That(Righe(Db, "SELECT TTMI_DATA, TTMI_TIME, TTMI_E_U, TTMI_SOC_ORIG, TTMI_CODPERS, TTMI_TIPOREC1, TTMI_TIPOREC2, substr(TTMI_KEY, -2) FROM TTMI"),
                    [Is].EqualTo({"261225|080000|1|000003|0000042|0|9|09", "261225|123000|2|000003|0000042|1|3|13"}))
    End Sub

    <Test>
    Public Sub ALTRO_lines_follow_the_tracks_of_DB_dat_with_a_counter()
        Dim Db As SqliteConnection = Database("ALTRO")
        Righe(Db, "CREATE TABLE PUNCHES (ID INTEGER, LINE TEXT)")
        ' Two tracks write to the same table. Track2 has no PWD.
        File.WriteAllText(Path.Combine(Ambiente.Cartella_Programma, "DB.dat"), String.Join(vbCrLf, {"[Track1]", "ISTANZA=" & Base & "punches.db", "DB=X",
            "USER=u", "PWD=" & Support.Tw_EnCode("p"), "TABELLA=PUNCHES", "INSERT_SQL=INSERT INTO PUNCHES (ID, LINE) VALUES (",
            "[Track2]", "ISTANZA=" & Base & "punches.db", "DB=X", "USER=u", "TABELLA=PUNCHES", "INSERT_SQL=INSERT INTO PUNCHES (ID, LINE) VALUES ("}))
        ' A fresh one-element array drops track data left by earlier tests.
        ZPORTAL.TRACCIATI = New ZPORTAL.Tracciati_DB(0) {}
        ' TRACK1 and TRACK2 lines go to their tracks and the OTHER line goes nowhere. Each |ID| is
        ' replaced by one counter shared across both tracks, so the expected IDs are 1, 2 and 3.
        File.WriteAllText(ZPORTAL.Array_GRP(1).Path & "TIMB.TXT", "TRACK1!|ID|,'a'" & vbCrLf & "OTHER!|ID|,'x'" & vbCrLf & "TRACK1!|ID|,'b'" & vbCrLf & "TRACK2!|ID|,'c'" & vbCrLf)
        Call New SendFile(1, "D", True).Send_File()
        Assert.That(Righe(Db, "SELECT * FROM PUNCHES"), [Is].EqualTo({"1|a", "2|b", "3|c"}))
    End Sub
End Class
