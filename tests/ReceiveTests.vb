''' <summary>
''' Tests the Receive loop against PortalStub. Commands queued in its commands.txt come back on the
''' next keep-alive, and the program turns them into local files: alarms, reasons, calendar, cards
''' and users, terminal configuration and relays. It also releases transactions and deletes the
''' group. Each processed command is acknowledged by its leading id, and PortalStub appends that id
''' to acks.txt. The tests wait for the last id before asserting.
''' </summary>
Public Class ReceiveTests
    ' Runs the group's Receive loop until Fatto holds (or 20 s), then stops it.
    Private Function Ricevi(ByVal Fatto As Func(Of Boolean)) As Boolean
        ' Receive keeps looping while Thread_Rec is set. Clearing it is how Lavora ends the loop.
        ZPORTAL.Array_GRP(1).Thread_Rec = True
        Return Ambiente.Lavora(AddressOf New Receive_File(1).Receive, Fatto, Sub() ZPORTAL.Array_GRP(1).Thread_Rec = False)
    End Function

    ''' <summary>
    ''' Overwrites any pending queue. PortalStub hands these lines out once and then deletes the
    ''' file.
    ''' </summary>
    Private Sub Accoda(ByVal ParamArray Comandi() As String)
        Directory.CreateDirectory(Ambiente.Stub_Gruppo())
        File.WriteAllLines(Path.Combine(Ambiente.Stub_Gruppo(), "commands.txt"), Comandi)
    End Sub

    Private Function Acks() As String
        Return Ambiente.Leggi(Path.Combine(Ambiente.Stub_Gruppo(), "acks.txt"))
    End Function

    <Test>
    Public Sub Table_commands_write_alarm_reason_and_calendar_files_and_are_acknowledged()
        Dim Base As String = Ambiente.Gruppo("W")
        ' For 2025, the expected calendar prefix is "251226_060425_000000_".
        Dim Anno As Integer = Year(Now)
        File.WriteAllText(Path.Combine(Ambiente.DatiStub, "tables", "ALARMS.txt"), "1|A1|08:00|Morning|S|N|N|N|N|N|S|N")
        File.WriteAllText(Path.Combine(Ambiente.DatiStub, "tables", "REASONS.txt"), "1|01|Holiday|S" & vbLf & "1|02|Sick|N")
        ' Rows with 9999 carry no fixed year. The Easter row gets this year, so it passes
        ' PortalStub's pInfo year filter.
        File.WriteAllText(Path.Combine(Ambiente.DatiStub, "tables", "HOLIDAYS.txt"), "2512|9999|Christmas|X|S" & vbLf & "0101|9999|New year|X|N" & vbLf & "0604|" & Anno & "|Easter|X|S")
        Ambiente.Chiama("CheckOnline", 1, "AA:01")
        Accoda("11|0000-alarmschanged", "12|0001-reasonschanged", "13|0000-holidayschanged")

        ' The acks are the failure message, so a timeout shows which commands were acknowledged.
        Assert.That(Ricevi(Function() Acks().Contains(" 13")), Acks())
        Assert.That(File.ReadAllLines(Base & "GRP1/ALARMS.TXT"), [Is].EqualTo({"A1,Morning,08:00,11000000"}))
        Assert.That(File.ReadAllLines(Base & "GRP1/REASONS.TXT"), [Is].EqualTo({"01,Holiday,S", "02,Sick,N"}))
        ' Only the two rows flagged S appear in the prefix: 25/12 with next year's two digits,
        ' then 06/04 with this year's, joined by "_".
        Assert.That(File.ReadAllText(Base & "GRP1/CALENDAR.TXT"), Does.StartWith("2512" & Right(CStr(Anno + 1), 2) & "_0604" & Right(CStr(Anno), 2) & "_000000_"))
        Assert.That(Acks(), Does.Contain(" 11").And.Contain(" 12"))
    End Sub

    <Test>
    Public Sub Requested_master_data_become_CARDS_and_USERS()
        Dim Base As String = Ambiente.Gruppo("W", "Z-PORTAL_WHITE_LIST=" & Ambiente.Radice & "/wl.txt")
        File.WriteAllText(Ambiente.Radice & "/wl.txt", "555 VERDI LUCA" & vbCrLf)
        File.WriteAllText(Path.Combine(Ambiente.DatiStub, "tables", "SUBJECTS.txt"), "C1|100|ROSSI|MARIO" & vbLf & "C1|101|BIANCHI|ANNA")
        File.WriteAllText(Path.Combine(Ambiente.DatiStub, "tables", "BADGES.txt"), "C1|101|X|777")
        Ambiente.Chiama("CheckOnline", 1, "AA:01")
        ' Queued as Ricevi_Anagrafiche does at Z-PORTAL_RIC_ANAG_TIME.
        Support.Copia_Comandi_Keep_Alive(Base & "GRP1/", "0|0000-subjectschanged" & vbCrLf & "0|0000-whitelistchanged")

        Assert.That(Ricevi(Function() File.Exists(Base & "GRP1/USERS.TXT")))
        ' Badge 777 from BADGES maps to user 0000000001, and the white-list number 555 becomes
        ' both card and user 555.
        Assert.That(File.ReadAllLines(Base & "GRP1/CARDS.TXT"), [Is].EqualTo({"0_0000000000000777_0000000000_0000000001_0000000000_0000000000_1_00", "0_0000000000000555_0000000000_0000000555_0000000000_0000000000_1_00"}))
        Assert.That(File.ReadAllLines(Base & "GRP1/USERS.TXT")(0), [Is].EqualTo("0000000001_0000_BIANCHI ANNA        _0000000000_0000000000_1_0_0000000000"))
        Assert.That(File.ReadAllText(Base & "GRP1/command.cmd"), Does.Contain("CARDRNGE 0000000001_"))
        Assert.That(File.Exists(Base & "GRP1/keep_alive.cmd"), [Is].False)
    End Sub

    <Test>
    Public Sub GAW_commands_configure_the_terminal_set_relays_resend_and_delete_the_group()
        ' TERM_TYPE=ON-LINE is set so the test can see it turn into BATCH.
        Dim Base As String = Ambiente.Gruppo("A", "NO_GAW_URL=Y" & vbCrLf & "Z-PORTAL_GAW_URL=" & Ambiente.Portale & "/gaw", "TERM_TYPE=ON-LINE")
        Ambiente.Chiama("CheckOnline", 1, "AA:01")
        ZPORTAL.Array_GRP(1).Thread = True
        ' Lines of two terminals. Only terminal 0001's line is expected among the released
        ' transactions.
        File.WriteAllText(Base & "GRP1/TIMB.TXT", "0001 IN" & vbCrLf & "0002 OUT" & vbCrLf)
        Directory.CreateDirectory(Ambiente.Stub_Gruppo())
        ' Served by gaws_fgetconf S for terminal 0001. PortalStub strips CR, so command.cmd must
        ' equal the text with LF only.
        File.WriteAllText(Path.Combine(Ambiente.Stub_Gruppo(), "conf_0001.txt"), "OFFLINE=1" & vbLf & "SETPAR X")
        Accoda("21|0001-GAWaclchanged", "22|GAWsetrelays|0001_02_005_2-0001_03_000_1-0001_04", "23|0001-GAWreleasetransactions", "24|0000-GAWgetterminalstatus", "25|0000-GAWdelgroup")

        Assert.That(Ricevi(Function() Acks().Contains(" 25")), Acks())
        Assert.That(File.ReadAllText(Base & "T1/command.cmd"), [Is].EqualTo("OFFLINE=1" & vbLf & "SETPAR X"))
        Assert.That(Support.GetINIString("TERM_TYPE", "", "AA:01"), [Is].EqualTo("BATCH"))
        ' "005" with type 2 becomes 50 and "000" with type 1 becomes 255. The third item has no
        ' value and gives no line.
        Assert.That(File.ReadAllLines(Base & "T1/relay.cmd"), [Is].EqualTo({"relay=02,50", "relay=03,255"}))
        Assert.That(Directory.GetFiles(Path.Combine(Ambiente.Stub_Gruppo(), "transactions")).Select(Function(f) File.ReadAllText(f).Trim), [Is].EqualTo({"0001 IN"}))
        Assert.That(File.ReadAllText(Path.Combine(Ambiente.Stub_Gruppo(), "gaw_register.txt")), Does.EndWith(" DELETE" & vbLf))
        ' GAWdelgroup removes both the group folder and its INI section.
        Assert.That(Directory.Exists(Base & "GRP1"), [Is].False)
        Assert.That(Support.GetINIString("GROUP_NR", "", "GRP1"), [Is].EqualTo(""))
        Assert.That(Acks(), Does.Contain(" 21").And.Contain(" 22").And.Contain(" 23").And.Contain(" 24"))
    End Sub

    <Test>
    Public Sub Relay_messages_follow_their_value_rules()
        Dim Base As String = Ambiente.Gruppo("A")
        Ambiente.Chiama("CheckOnline", 1, "AA:01")
        ' Worked cases: 000 type 0 gives 1, 000 type 1 gives 255, 012 type 2 gives 120, and abc
        ' type 2 gives 0. Item 05 without a value and item 06 of terminal 0009 give no line.
        Receive_File.Gestione_Msg_Relays("GAWsetrelays|0001_01_000_0-0001_02_000_1-0001_03_012_2-0001_04_abc_2-0001_05-0009_06_001_2", 1)
        Assert.That(File.ReadAllLines(Base & "T1/relay.cmd"), [Is].EqualTo({"relay=01,1", "relay=02,255", "relay=03,120", "relay=04,0"}))
        ' Without the GAWsetrelays prefix no line is added, and the file keeps its four lines.
        Receive_File.Gestione_Msg_Relays("0001_07_001_2", 1)
        Assert.That(File.ReadAllLines(Base & "T1/relay.cmd").Length, [Is].EqualTo(4))
    End Sub

    <Test>
    Public Sub White_list_files_convert_by_their_layout()
        Ambiente.Gruppo("W")
        Dim Input As String = Ambiente.Radice & "/convert.txt"
        ' In the comma layout the third field is the number and the fourth the name. The row whose
        ' sixth field starts with "11" is dropped, and a row without a sixth field is kept. In the
        ' space layout "77 NERI PIA" keeps the leading space in its name, and "nospace" is
        ' dropped.
        File.WriteAllText(Input, "a,b,12,ROSSI,x,00y" & vbCrLf & "a,b,13,SKIP,x,11y" & vbCrLf & "a,b,14,BIANCHI" & vbCrLf & "77 NERI PIA" & vbCrLf & "nospace" & vbCrLf)
        Dim Cards() As String = Nothing, Users() As String = Nothing
        Call New Receive_File(1).Converti_File_Anagrafiche_FILE(Input, Cards, Users, "")
        Assert.That(Users.Select(Function(u) u.Substring(0, 36)), [Is].EqualTo({"0000000012_0000_ROSSI               ", "0000000014_0000_BIANCHI             ", "0000000077_0000_ NERI PIA           "}))
        Assert.That(Cards(0), [Is].EqualTo("0_0000000000000012_0000000000_0000000012_0000000000_0000000000_1_00"))

        File.WriteAllText(Input, "X 88 MARIO ROSSI" & vbCrLf & "X 89 ANNA 5" & vbCrLf)
        Cards = Nothing : Users = Nothing
        ' In the T-CONF layout the second token is the number. The test expects "MARIO ROSSI" and
        ' "ANNA" as names.
        Call New Receive_File(1).Converti_File_Anagrafiche_FILE(Input, Cards, Users, "T-CONF")
        Assert.That(Users.Select(Function(u) u.Substring(0, 36)), [Is].EqualTo({"0000000088_0000_MARIO ROSSI         ", "0000000089_0000_ANNA                "}))
    End Sub
End Class
