''' <summary>
''' Runs as a Windows service that polls Z-GATE.ini every 15 seconds and keeps one GRUPPI entry per
''' configured group in the shared Array_GRP, which the worker objects started here also receive by
''' index. Each tick re-reads the global settings and finds the group and terminal sections. For
''' each enabled group it refreshes the terminals' online state and the lists sent to GAW, registers
''' the group if needed, and starts each worker thread only once, using the per-group flags. OnStart
''' only sets up the timer. OnStop sets Fermato under the same lock Avvia_Thread uses, clears every
''' flag, then writes StopPortal.txt and deletes Lock.lck in each group path. Slot 0 of Array_GRP is
''' an unnamed placeholder, so per-group loops start at 1.
''' </summary>
Public Class ZPORTAL
    ''' <summary>
    ''' Set again for each group in Timer1_Tick. It holds only the last group's Z-PORTAL_ENABLED
    ''' value.
    ''' </summary>
    Dim Abilitazione_ZPORTAL As String
    ''' <summary>
    ''' Holds the Z-PORTAL_REGISTERED value, or the result of Registra_Gruppo_Zportal, for the group
    ''' being processed. It is overwritten for each group.
    ''' </summary>
    Dim Registrazione_ZPORTAL As String
    ''' <summary>
    ''' These shared values come from the GLOBAL section on every tick, and the initialisers are the
    ''' same defaults passed to GetINIString there. SSL_DISABLED = "Y" changes the certificate
    ''' callback around the web service calls in this class.
    ''' </summary>
    Public Shared LOG_LEVEL As String = "0"
    Public Shared SSL_DISABLED As String = "N"
    Public Shared MAX_LINES_ZP As String = "400"
    Public Shared TRACCIATI As Tracciati_DB()
    Public Shared Array_GRP As GRUPPI()
    Public Shared FUSO As String
    Public Shared LastWriteTime As String = ""
    Public Shared LastWriteTimeDbDAT As String = ""
    Public Shared Thread_FUSO As Boolean
    ''' <summary>
    ''' Keyed by group index. It keeps the GET_URL_GAW thread so a new one starts only after the
    ''' previous one has ended and the URL is still missing.
    ''' </summary>
    Private Thread_URL_GAW As New Dictionary(Of Integer, System.Threading.Thread)
    ''' <summary>
    ''' Set under SyncLock Me in OnStop and read under the same lock in Avvia_Thread, so no thread
    ''' can start once stopping has begun.
    ''' </summary>
    Private Fermato As Boolean

    ''' <summary>
    ''' A value type: the code changes fields through Array_GRP(i).Field, which writes into the
    ''' array slot. Copying an element into a local variable and changing it would leave the shared
    ''' array unchanged.
    ''' </summary>
    Public Structure GRUPPI
        Public Abilitazione As String
        Public Nome_GRP As String
        Public UserName As String
        Public Password As String
        Public Company As String
        Public codiceAmbiente As String
        Public applicativo As String
        Public codiceTracciato As String
        Public codiceImpianto As String
        Public nomeFile As String
        Public Time_Out As Integer
        Public Thread As Boolean
        Public URL As String
        Public Path As String
        Public ID_Group As String
        Public Thread_Rec As Boolean
        Public Time_Out_Rec As Integer
        Public Inviati() As String
        Public Ricevuti() As String
        Public Feste() As String
        Public Soggetti() As String
        Public Badge() As String
        ''' <summary>
        ''' Filled by CheckOnline, keyed by MacAddress. An entry for a terminal moved to another
        ''' group is blanked in place, not removed.
        ''' </summary>
        Public Terminali_On_Off_Line() As TERMINALI
        ''' <summary>
        ''' Each entry is "mac|WHITE_LIST|USERS_PORTAL", for example "AA11|N|Y" when both keys are
        ''' empty and take their defaults.
        ''' </summary>
        Public Lista_Term() As String
        ''' <summary>
        ''' Each entry is "TERM_NR|mac|IP_ADD|NAME|ON_OFF_LINE|state", or "|D" for a terminal no
        ''' longer in this group. CheckOnline2 rewrites only the last field.
        ''' </summary>
        Public Elenco_Term_GAW() As String
        ''' <summary>
        ''' A copy of Elenco_Term_GAW taken by Resetta_inviati. Timer1_Tick compares the two to
        ''' decide whether the list must be sent to GAW again.
        ''' </summary>
        Public Elenco_Term_GAW_Inviato() As String
        Public Thread_GAW As Boolean
        Public Thread_Ricevi_Anag As Boolean
        Public GAW_Ottenuto_URL As Boolean
        Public GAW_URL As String
        Public Istanza As String
        Public Database As String
        Public DB_Utente As String
        Public DB_Password As String
        Public DB_Tracciato As String
        Public DB_Uscita As String
        Public DB_Entrata As String
        Public DB_Applicativo As String
        Public DB_WIN_AUTH As String
        Public NO_URL_GAW As Boolean
        Public PROXY_Enabled As String
        Public PROXY_Server As String
        Public PROXY_Port As Integer
        Public PROXY_USER As String
        Public PROXY_PWD As String
        Public WL_Path As String
        Public WL_TERM_Type As String
        Public Ric_Anag As String
        Public Ric_Anag_TIME As String
    End Structure

    Public Structure TERMINALI
        Public MacAddress As String
        Public Descrizione As String
        ''' <summary>
        ''' "O" when the last message is older than the offline interval, "X" otherwise, and "" once
        ''' the terminal has left the group.
        ''' </summary>
        Public Stato As String
        Public Percorso As String
        Public OffLineCheck As String
    End Structure

    Public Structure Tracciati_DB
        Public Chiave As String
        Public Istanza As String
        Public WinAuth As String
        Public Username As String
        Public Pwd As String
        Public InsertSQL As String
        Public DB As String
        Public Tabella As String
        Public Contatore As Integer
        Public nome_campo_contatore As String
    End Structure

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' The 2-second pause comes before Elabora_Fuso_Pc. The first tick fires 15 seconds after
        ' the timer is enabled, so no group is set up before then.
        WriteToEventLog("Started...", "", 0)

        System.Threading.Thread.Sleep(2000)
        FUSO = Elabora_Fuso_Pc()

        ' The timer is a local variable. Timer1_Tick reaches it through sender to turn it off
        ' during each run and back on afterwards.
        Dim aTimer As New System.Timers.Timer
        AddHandler aTimer.Elapsed, AddressOf Timer1_Tick

        ' Setup Timer
        aTimer.Enabled = True
        aTimer.Interval = 15000

    End Sub
    ''' <summary>
    ''' Fermato is set inside the lock, so a thread start in Avvia_Thread that is already holding
    ''' the lock finishes first, and every later call sees the flag.
    ''' </summary>
    Protected Overrides Sub OnStop()
        SyncLock Me
            Fermato = True
        End SyncLock
        ' Clearing the flags lets Timer1_Tick start the threads again if the flags were ever reset
        ' while running. Slot 0 is included here, but it has no path.
        Thread_FUSO = False
        If Not Array_GRP Is Nothing Then
            For index = 0 To Array_GRP.Count - 1
                Array_GRP(index).Thread = False
                Array_GRP(index).Thread_Rec = False
                Array_GRP(index).Thread_GAW = False
                Array_GRP(index).Thread_Ricevi_Anag = False
            Next
        End If
        ' Waits 2.5 seconds after clearing the flags, before the marker files are written and the
        ' lock files removed.
        System.Threading.Thread.Sleep(2500)

        If Not Array_GRP Is Nothing Then
            ' Starts at 1 because slot 0 is the placeholder created by ReDim Array_GRP(0) and
            ' never has a Path.
            For index = 1 To Array_GRP.Count - 1
                Try
                    If Not Array_GRP(index).Path Is Nothing Then
                        ' StopPortal.txt is created only if the group's LOG folder already exists
                        ' and the file is not there yet. Lock.lck is deleted whether or not the
                        ' LOG folder exists.
                        If IO.Directory.Exists(Array_GRP(index).Path & "LOG\") Then
                            If Not IO.File.Exists(Array_GRP(index).Path & "LOG\StopPortal.txt") Then
                                IO.File.WriteAllText(Array_GRP(index).Path & "LOG\StopPortal.txt", "")
                            End If
                        End If
                        If IO.File.Exists(Array_GRP(index).Path & "Lock.lck") Then
                            IO.File.Delete(Array_GRP(index).Path & "Lock.lck")
                        End If
                    End If
                Catch ex As Exception
                    ' A failure for one group is logged and the loop goes on to the next group.
                    WriteToEventLog(Array_GRP(index).Nome_GRP & " - Create StopPortal.txt - " & ex.Message, "", 0)
                End Try
            Next
        End If
        WriteToEventLog("Stopped...", "", 0)
    End Sub

    ' Ciclo principale: ogni 15 secondi rilegge Z-GATE.ini, configura i gruppi e avvia una sola volta i loro thread (nessuno dopo OnStop).
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim Sezioni() As String
        Dim Elenco As String = ""
        Dim i, j As Integer
        ' A System.Timers.Timer raises Elapsed on pool threads, so the timer is turned off first
        ' to stop a slow tick from overlapping the next one. Returning when Fermato is set leaves
        ' the timer off for good.
        sender.Enabled = False
        If Fermato Then Return
        Try
            LOG_LEVEL = GetINIString("LOG_LEVEL", "0", "GLOBAL")
            SSL_DISABLED = GetINIString("SSL_DISABLED", "N", "GLOBAL")
            MAX_LINES_ZP = GetINIString("MAX_LINES_ZP", "400", "GLOBAL")
            ' With a null section and key, GetPrivateProfileString returns all section names,
            ' separated by null characters. The split below therefore gives one entry per section,
            ' and possibly empty trailing entries.
            GetPrivateProfileString(Nothing, Nothing, "", Elenco, 32767, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Z-GATE.ini")
            Sezioni = Elenco.Split(vbNullChar)
            ' Both arrays start with a single slot 0 that is never filled with a group. TRACCIATI
            ' is only created here, not filled.
            If TRACCIATI Is Nothing Then ReDim TRACCIATI(0)
            If Array_GRP Is Nothing Then ReDim Array_GRP(0)
            For Each Sezione As String In Sezioni
                ' A section counts as a group only if it has both GROUP_NR and GROUP_PATH. The
                ' name is compared without regard to case, so "Grp1" and "GRP1" are the same
                ' group. Groups are only appended, never removed, so an index stays valid for the
                ' worker objects built with it.
                If GetINIString("GROUP_NR", "", Sezione) <> "" And GetINIString("GROUP_PATH", "", Sezione) <> "" Then
                    If Not Array_GRP.Any(Function(g) UCase(g.Nome_GRP) = UCase(Sezione)) Then
                        ReDim Preserve Array_GRP(Array_GRP.Count)
                        Array_GRP(Array_GRP.Count - 1).Nome_GRP = Sezione
                    End If
                End If
            Next

            For i = 1 To Array_GRP.Count - 1
                Try
                    Abilitazione_ZPORTAL = RicercaParametriINI("Z-PORTAL_ENABLED", Array_GRP(i).Nome_GRP, True)
                    ' A group whose GROUP_NR was removed, or whose Z-PORTAL_ENABLED is not exactly
                    ' "Y", has all its thread flags cleared and gets no further processing on this
                    ' tick.
                    If GetINIString("GROUP_NR", "", Array_GRP(i).Nome_GRP) = "" Or Abilitazione_ZPORTAL <> "Y" Then
                        Array_GRP(i).Thread = False
                        Array_GRP(i).Thread_Rec = False
                        Array_GRP(i).Thread_GAW = False
                        Array_GRP(i).Thread_Ricevi_Anag = False
                        Continue For
                    End If
                    Popola_Elementi_Thread_WS(i)
                    Array_GRP(i).Abilitazione = RicercaParametriINI("Z-PORTAL_MODE", Array_GRP(i).Nome_GRP, True)

                    ' Every section whose GROUP key names this group is treated as a terminal
                    ' whose MAC is the section name. A terminal seen for the first time gets the
                    ' full CheckOnline. A known one only gets CheckOnline2, which reuses the
                    ' cached folder and interval.
                    For Each Mac As String In Sezioni
                        If UCase(GetINIString("GROUP", "", Mac)) = UCase(Array_GRP(i).Nome_GRP) Then
                            j = -1
                            ' An entry blanked by Check_Terminali_Su_Gruppo has MacAddress "", so
                            ' a terminal that returns to the group is not found here and goes
                            ' through CheckOnline again.
                            If Not Array_GRP(i).Terminali_On_Off_Line Is Nothing Then j = Array.FindIndex(Array_GRP(i).Terminali_On_Off_Line, Function(t) t.MacAddress = Mac)
                            If j < 0 Then
                                CheckOnline(i, Mac)
                            Else
                                CheckOnline2(i, Mac, Array_GRP(i).Terminali_On_Off_Line(j).Percorso, Array_GRP(i).Terminali_On_Off_Line(j).OffLineCheck)
                            End If
                            ' AndAlso means the web request is made only when NEW_CONF is "R". The
                            ' key is set to "N" only after a successful request, so a failed one
                            ' is retried on the next tick.
                            If GetINIString("NEW_CONF", "", Mac) = "R" AndAlso Richiedi_Configurazione_Terminale(i, GetINIString("TERM_NR", "", Mac)) Then
                                WriteINIString(Mac, "NEW_CONF", "N")
                            End If
                        End If
                    Next
                    ' I terminali passati ad un altro gruppo restano nell'elenco GAW come "|D"
                    If Not Array_GRP(i).Elenco_Term_GAW Is Nothing Then
                        For j = 0 To Array_GRP(i).Elenco_Term_GAW.Count - 1
                            ' Field 1 of an entry is the MAC. If the terminal's GROUP no longer
                            ' matches, the entry becomes "|D", which keeps the array positions
                            ' while CheckOnline and CheckOnline2 skip that slot.
                            If UCase(GetINIString("GROUP", "", Array_GRP(i).Elenco_Term_GAW(j).Split("|")(1))) <> UCase(Array_GRP(i).Nome_GRP) Then Array_GRP(i).Elenco_Term_GAW(j) = "|D"
                        Next
                    End If

                    Registrazione_ZPORTAL = GetINIString("Z-PORTAL_REGISTERED", "", Array_GRP(i).Nome_GRP)
                    ' Registration is tried only when the INI does not already say "Y" and a URL
                    ' is configured. Registra_Gruppo_Zportal writes the INI key itself, so after a
                    ' success later ticks skip this call.
                    If Registrazione_ZPORTAL <> "Y" And Array_GRP(i).URL <> "" Then Registrazione_ZPORTAL = Registra_Gruppo_Zportal(i)

                    ' Each flag is set to True before its thread is started, and it is cleared
                    ' only when the group is disabled or the service stops. This keeps one
                    ' Send_File, one Receive and one Ricevi_Anagrafiche per group.
                    If Not Array_GRP(i).Thread Then
                        WriteToEventLog(Array_GRP(i).Nome_GRP & " - GRUPPO CONFIGURATO, MODO " & Array_GRP(i).Abilitazione, Array_GRP(i).Path & "LOG\ZPORTAL.log", 1)
                        Array_GRP(i).Thread = True
                        Avvia_Thread(AddressOf New SendFile(i, Array_GRP(i).Abilitazione, False).Send_File, i, "Send_File")
                    End If
                    If Not Array_GRP(i).Thread_Rec And Array_GRP(i).URL <> "" Then
                        Array_GRP(i).Thread_Rec = True
                        Avvia_Thread(AddressOf New Receive_File(i).Receive, i, "Receive")
                    End If
                    If Not Array_GRP(i).Thread_Ricevi_Anag Then
                        Array_GRP(i).Thread_Ricevi_Anag = True
                        Avvia_Thread(AddressOf New Ricevi_Anagrafiche(i).Ricevi, i, "Ricevi_Anagrafiche")
                    End If
                    ' The URL thread may run again until GAW_Ottenuto_URL is true. IsAlive stops a
                    ' second one from starting while the first is still running, including a
                    ' thread that Avvia_Thread returned unstarted.
                    If Not Array_GRP(i).GAW_Ottenuto_URL AndAlso Not (Thread_URL_GAW.ContainsKey(i) AndAlso Thread_URL_GAW(i).IsAlive) Then
                        Thread_URL_GAW(i) = Avvia_Thread(AddressOf New GetURLGAW(i).GET_URL_GAW, i, "GET_URL_GAW")
                    End If
                    If Array_GRP(i).GAW_Ottenuto_URL And Array_GRP(i).GAW_URL <> "" And Not Array_GRP(i).Elenco_Term_GAW Is Nothing Then
                        ' Resending happens only when the current list differs from the last
                        ' snapshot. The snapshot is refreshed even when a Register thread is
                        ' already running, in which case no new thread is started.
                        If Array_GRP(i).Elenco_Term_GAW_Inviato Is Nothing OrElse Not Array_GRP(i).Elenco_Term_GAW.SequenceEqual(Array_GRP(i).Elenco_Term_GAW_Inviato) Then
                            Resetta_inviati(i)
                            If Not Array_GRP(i).Thread_GAW Then
                                Array_GRP(i).Thread_GAW = True
                                Avvia_Thread(AddressOf New RegisterGAW(i).Register, i, "Register GAW")
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' An error in one group is logged and the next group is still processed.
                    WriteToEventLog(Array_GRP(i).Nome_GRP & " - Timer1_Tick - " & ex.Message, "", 0)
                End Try
            Next
            ' Runs after all groups have been processed, so on this tick the lists above can still
            ' hold terminals that are blanked here.
            Check_Terminali_Su_Gruppo()

            If Not Thread_FUSO Then
                Thread_FUSO = True
                ' One thread serves all groups. Index 0 is passed only for the log line in
                ' Avvia_Thread, which then uses the placeholder's empty name.
                Avvia_Thread(AddressOf New Check_FUSO_GAW().GET_FUSO, 0, "GET_FUSO")
            End If
        Catch ex As Exception
            WriteToEventLog("Timer1_Tick - " & ex.Message, "", 0)
        Finally
            ' The timer is re-enabled even after an error, but not once OnStop has set Fermato.
            sender.Enabled = Not Fermato
        End Try
    End Sub
    ''' <summary>
    ''' Creates a background thread, so it does not keep the process alive. When the service is
    ''' stopping, the thread is returned without being started, and its IsAlive stays False.
    ''' </summary>
    Private Function Avvia_Thread(ByVal Lavoro As System.Threading.ThreadStart, ByVal index As Integer, ByVal Nome As String) As System.Threading.Thread
        Dim T As New System.Threading.Thread(Lavoro)
        T.IsBackground = True
        SyncLock Me
            If Fermato Then Return T
            T.Start()
        End SyncLock
        WriteToEventLog(Array_GRP(index).Nome_GRP & " - AVVIATO " & Nome, "", 1)
        Return T
    End Function
    ''' <summary>
    ''' Reads all the terminal's settings and inserts or updates its entries in Lista_Term,
    ''' Terminali_On_Off_Line and Elenco_Term_GAW for group i, matching each list by MAC.
    ''' </summary>
    Private Sub CheckOnline(ByVal i As Integer, ByVal mac As String)
        Dim offlinetime As String
        Dim msgtime As String
        Dim onOffline As String
        Dim LastMsg As String
        Dim OfflineCheck As String
        Dim FOLDER As String
        Dim FOUND As Boolean
        Dim TERM_TYPE As String
        Dim NAME As String
        Dim ABIL As String
        Dim WHITE_LIST As String
        Dim ON_OFF_LINE As String
        Dim IP_ADD As String
        Dim TERM_NR As String
        Dim j As Integer

        FOLDER = RicercaParametriINI_MAC(mac, "OUTPUT_PATH", Array_GRP(i).Nome_GRP) & RicercaParametriINI_MAC(mac, "FOLDER", Array_GRP(i).Nome_GRP)
        ' LastMsg.txt in the terminal folder takes precedence over the LAST_MSG key in the INI.
        If IO.File.Exists(FOLDER & "\LOG\LastMsg.txt") Then
            LastMsg = IO.File.ReadAllText(FOLDER & "\LOG\LastMsg.txt")
        Else
            LastMsg = GetINIString("LAST_MSG", "", mac, "")
        End If
        OfflineCheck = RicercaParametriINI_MAC(mac, "OFFLINE_CHECK_INTERVAL", Array_GRP(i).Nome_GRP)
        ' The offline threshold is now minus OFFLINE_CHECK_INTERVAL minutes, defaulting to 5 when
        ' the key is empty. A value of "10" gives now minus 10 minutes. A non-numeric value gives
        ' Val 0, so the threshold is now itself.
        offlinetime = Format(DateAdd(Microsoft.VisualBasic.DateInterval.Minute, (IIf(OfflineCheck = "", 5, Val(OfflineCheck))) * -1, Now), "yyyyMMddHHmmss")
        NAME = GetINIString("NAME", "", mac, "")
        TERM_NR = GetINIString("TERM_NR", "", mac, "")
        IP_ADD = GetINIString("IP_ADD", "", mac, "")
        TERM_TYPE = RicercaParametriINI_MAC(mac, "TERM_TYPE", Array_GRP(i).Nome_GRP)
        ' Any other TERM_TYPE leaves ON_OFF_LINE unset, and it is then concatenated as an empty
        ' field.
        If TERM_TYPE = "BATCH" Then ON_OFF_LINE = "OF" Else If TERM_TYPE = "ON-LINE" Then ON_OFF_LINE = "ON" Else If TERM_TYPE = "SEMI-ON-LINE" Then ON_OFF_LINE = "OD"

        ' Reorders a LastMsg of the form ddMMyyyy…HHmmss into yyyyMMddHHmmss, so it can be
        ' compared as a string with offlinetime. An empty LastMsg gives "", which always compares
        ' lower, so the terminal counts as offline.
        msgtime = Mid(LastMsg, 5, 4) & Mid(LastMsg, 3, 2) & Left(LastMsg, 2) & Right(LastMsg, 6)
        WHITE_LIST = RicercaParametriINI_MAC(mac, "WHITE_LIST", Array_GRP(i).Nome_GRP)
        ABIL = RicercaParametriINI_MAC(mac, "USERS_PORTAL", Array_GRP(i).Nome_GRP)
        If ABIL = "" Then ABIL = "Y"
        If WHITE_LIST = "" Then WHITE_LIST = "N"
        FOUND = False
        If Array_GRP(i).Lista_Term Is Nothing Then
            FOUND = False
        Else
            For j = 0 To Array_GRP(i).Lista_Term.Count - 1
                ' Compares the text before the first "|" with the MAC. Entries here are always
                ' built with "|", so InStr is never 0.
                If Left(Array_GRP(i).Lista_Term(j), InStr(Array_GRP(i).Lista_Term(j), "|") - 1) = mac Then
                    FOUND = True
                    Exit For
                End If
            Next
        End If
        If Not FOUND Then
            If Array_GRP(i).Lista_Term Is Nothing Then
                ReDim Preserve Array_GRP(i).Lista_Term(0)
            Else
                ReDim Preserve Array_GRP(i).Lista_Term(Array_GRP(i).Lista_Term.Count)
            End If
            Array_GRP(i).Lista_Term(Array_GRP(i).Lista_Term.Count - 1) = mac & "|" & WHITE_LIST & "|" & ABIL
        Else
            Array_GRP(i).Lista_Term(j) = mac & "|" & WHITE_LIST & "|" & ABIL
        End If
        FOUND = False
        ' Both values are 14-digit timestamps, so the string comparison matches time order. A last
        ' message older than the threshold gives "O", otherwise "X".
        If offlinetime > msgtime Then
            onOffline = "O"
        Else
            onOffline = "X"
        End If
        If Array_GRP(i).Terminali_On_Off_Line Is Nothing Then
            FOUND = False
        Else
            For j = 0 To Array_GRP(i).Terminali_On_Off_Line.Count - 1
                If Array_GRP(i).Terminali_On_Off_Line(j).MacAddress = mac Then
                    FOUND = True
                    Exit For
                End If
            Next
        End If
        If Not FOUND Then
            If Array_GRP(i).Terminali_On_Off_Line Is Nothing Then
                ReDim Preserve Array_GRP(i).Terminali_On_Off_Line(0)
            Else
                ReDim Preserve Array_GRP(i).Terminali_On_Off_Line(Array_GRP(i).Terminali_On_Off_Line.Count)
            End If
            Array_GRP(i).Terminali_On_Off_Line(Array_GRP(i).Terminali_On_Off_Line.Count - 1).MacAddress = mac
            Array_GRP(i).Terminali_On_Off_Line(Array_GRP(i).Terminali_On_Off_Line.Count - 1).Stato = onOffline
            Array_GRP(i).Terminali_On_Off_Line(Array_GRP(i).Terminali_On_Off_Line.Count - 1).Descrizione = NAME
            Array_GRP(i).Terminali_On_Off_Line(Array_GRP(i).Terminali_On_Off_Line.Count - 1).Percorso = FOLDER
            Array_GRP(i).Terminali_On_Off_Line(Array_GRP(i).Terminali_On_Off_Line.Count - 1).OffLineCheck = OfflineCheck
        Else
            Array_GRP(i).Terminali_On_Off_Line(j).Stato = onOffline
            Array_GRP(i).Terminali_On_Off_Line(j).Descrizione = NAME
            Array_GRP(i).Terminali_On_Off_Line(j).Percorso = FOLDER
            Array_GRP(i).Terminali_On_Off_Line(j).OffLineCheck = OfflineCheck

        End If
        FOUND = False
        If Array_GRP(i).Elenco_Term_GAW Is Nothing Then
            FOUND = False
        Else
            For j = 0 To Array_GRP(i).Elenco_Term_GAW.Count - 1
                If Not Array_GRP(i).Elenco_Term_GAW(j) = "|D" Then
                    ' Takes the text between the first and second "|". For "7|AA11|ip|Door|ON|X"
                    ' this is "AA11". The "|D" slots are skipped, so a new entry is appended
                    ' rather than reusing them.
                    If Mid(Array_GRP(i).Elenco_Term_GAW(j), InStr(Array_GRP(i).Elenco_Term_GAW(j), "|") + 1, InStr(InStr(Array_GRP(i).Elenco_Term_GAW(j), "|") + 1, Array_GRP(i).Elenco_Term_GAW(j), "|") - InStr(Array_GRP(i).Elenco_Term_GAW(j), "|") - 1) = mac Then
                        FOUND = True
                        Exit For
                    End If
                End If
            Next
        End If
        If Not FOUND Then
            If Array_GRP(i).Elenco_Term_GAW Is Nothing Then
                ReDim Preserve Array_GRP(i).Elenco_Term_GAW(0)
                Array_GRP(i).Elenco_Term_GAW(0) = TERM_NR & "|" & mac & "|" & IP_ADD & "|" & NAME & "|" & ON_OFF_LINE & "|" & onOffline
            Else
                ReDim Preserve Array_GRP(i).Elenco_Term_GAW(Array_GRP(i).Elenco_Term_GAW.Count)
                Array_GRP(i).Elenco_Term_GAW(Array_GRP(i).Elenco_Term_GAW.Count - 1) = TERM_NR & "|" & mac & "|" & IP_ADD & "|" & NAME & "|" & ON_OFF_LINE & "|" & onOffline
            End If
        Else
            Array_GRP(i).Elenco_Term_GAW(j) = TERM_NR & "|" & mac & "|" & IP_ADD & "|" & NAME & "|" & ON_OFF_LINE & "|" & onOffline
        End If

    End Sub
    ''' <summary>
    ''' The lighter refresh for a terminal already known. It recomputes only the online state, from
    ''' the folder and interval that CheckOnline cached, and writes the state into the matching
    ''' entries of Terminali_On_Off_Line and Elenco_Term_GAW.
    ''' </summary>
    Private Sub CheckOnline2(ByVal i As Integer, ByVal mac As String,
    ByVal Percorso As String, ByVal OfflineCheck As String)
        Dim offlinetime As String
        Dim msgtime As String
        Dim onOffline As String
        Dim LastMsg As String
        Dim j As Integer

        If IO.File.Exists(Percorso & "\LOG\LastMsg.txt") Then
            LastMsg = IO.File.ReadAllText(Percorso & "\LOG\LastMsg.txt")
        Else
            LastMsg = GetINIString("LAST_MSG", "", mac, "")
        End If
        ' The empty interval gets the same 5-minute default as in CheckOnline. The number is
        ' converted to the string "5".
        If OfflineCheck = "" Then OfflineCheck = 5
        offlinetime = Format(DateAdd(Microsoft.VisualBasic.DateInterval.Minute, Val(OfflineCheck) * -1, Now), "yyyyMMddHHmmss")

        msgtime = Mid(LastMsg, 5, 4) & Mid(LastMsg, 3, 2) & Left(LastMsg, 2) & Right(LastMsg, 6)
        If offlinetime > msgtime Then
            onOffline = "O"
        Else
            onOffline = "X"
        End If
        If Not Array_GRP(i).Terminali_On_Off_Line Is Nothing Then
            ' Every entry with this MAC is updated, with no early exit, unlike the GAW list loop
            ' below.
            For j = 0 To Array_GRP(i).Terminali_On_Off_Line.Count - 1
                If Array_GRP(i).Terminali_On_Off_Line(j).MacAddress = mac Then
                    Array_GRP(i).Terminali_On_Off_Line(j).Stato = onOffline
                End If
            Next
        End If
        If Array_GRP(i).Elenco_Term_GAW Is Nothing Then
        Else
            For j = 0 To Array_GRP(i).Elenco_Term_GAW.Count - 1
                If Not Array_GRP(i).Elenco_Term_GAW(j) = "|D" Then
                    If Mid(Array_GRP(i).Elenco_Term_GAW(j),
                           InStr(Array_GRP(i).Elenco_Term_GAW(j), "|") + 1,
                           InStr(InStr(Array_GRP(i).Elenco_Term_GAW(j), "|") + 1,
                                 Array_GRP(i).Elenco_Term_GAW(j), "|") -
                           InStr(Array_GRP(i).Elenco_Term_GAW(j), "|") - 1) = mac Then
                        ' The Mid statement overwrites the text after the last "|". The state is
                        ' always one character, so "…|ON|O" becomes "…|ON|X" without changing the
                        ' length.
                        Mid(Array_GRP(i).Elenco_Term_GAW(j), InStrRev(Array_GRP(i).Elenco_Term_GAW(j), "|") + 1) = onOffline
                        Exit For
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Blanks, in place, every Terminali_On_Off_Line entry whose terminal's GROUP key no longer
    ''' names the group, which keeps the other entries at the same index. Entries already blank are
    ''' skipped.
    ''' </summary>
    Private Sub Check_Terminali_Su_Gruppo()
        Dim i, j As Integer
        For i = 1 To Array_GRP.Count - 1
            If Not Array_GRP(i).Terminali_On_Off_Line Is Nothing Then
                For j = 0 To Array_GRP(i).Terminali_On_Off_Line.Count - 1
                    If Array_GRP(i).Terminali_On_Off_Line(j).MacAddress <> "" Then
                        If UCase(GetINIString("GROUP", "", Array_GRP(i).Terminali_On_Off_Line(j).MacAddress, "")) <> UCase(Array_GRP(i).Nome_GRP) Then
                            Array_GRP(i).Terminali_On_Off_Line(j).Stato = ""
                            Array_GRP(i).Terminali_On_Off_Line(j).Descrizione = ""
                            Array_GRP(i).Terminali_On_Off_Line(j).MacAddress = ""
                            Array_GRP(i).Terminali_On_Off_Line(j).Percorso = ""
                            Array_GRP(i).Terminali_On_Off_Line(j).OffLineCheck = ""
                        End If
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the snapshot one element at a time from Elenco_Term_GAW. If that array is empty,
    ''' the snapshot stays Nothing, and the next tick compares again. Callers make sure
    ''' Elenco_Term_GAW is not Nothing.
    ''' </summary>
    Private Sub Resetta_inviati(ByVal i As Integer)
        Array_GRP(i).Elenco_Term_GAW_Inviato = Nothing
        For j = 0 To Array_GRP(i).Elenco_Term_GAW.Count - 1
            If j = 0 Then
                ReDim Array_GRP(i).Elenco_Term_GAW_Inviato(0)
            Else
                ReDim Preserve Array_GRP(i).Elenco_Term_GAW_Inviato(j)
            End If
            Array_GRP(i).Elenco_Term_GAW_Inviato(j) = Array_GRP(i).Elenco_Term_GAW(j)
        Next
    End Sub
    ''' <summary>
    ''' Calls the register web service at the group URL plus "usws_fwbregisterterminal", using the
    ''' group's proxy settings when PROXY_Enabled is "Y" and a server is set. It returns "Y" or "N"
    ''' and writes the same value to Z-PORTAL_REGISTERED.
    ''' </summary>
    Private Function Registra_Gruppo_Zportal(ByVal index As Integer) As String
        Dim Risposta As String
        Dim url As String = ""
        Dim Mycred As System.Net.NetworkCredential
        Dim Myproxy As System.Net.WebProxy
        Dim registerterminal As Z_PORTAL.registerterminal.usws_fwbregisterterminalWSService
        Try
            url = Array_GRP(index).URL
            url = url + "usws_fwbregisterterminal"
            registerterminal = New Z_PORTAL.registerterminal.usws_fwbregisterterminalWSService

            registerterminal.Url = url

            If Array_GRP(index).PROXY_Enabled = "Y" And Not Array_GRP(index).PROXY_Server = "" Then
                Myproxy = New System.Net.WebProxy(Array_GRP(index).PROXY_Server, Array_GRP(index).PROXY_Port)
                Mycred = New System.Net.NetworkCredential(Array_GRP(index).PROXY_USER, Array_GRP(index).PROXY_PWD)
                Myproxy.Credentials = Mycred
                registerterminal.Proxy = Myproxy
            End If

            WriteToEventLog(Array_GRP(index).Nome_GRP & " - INVIATO RICHIESTA REGISTRAZIONE GRUPPO: " & Array_GRP(index).ID_Group, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
            If SSL_DISABLED = "Y" Then
                System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors) True
            End If
            Risposta = registerterminal.usws_fwbregisterterminal_Run(Array_GRP(index).UserName, Array_GRP(index).Password, Array_GRP(index).codiceAmbiente, Array_GRP(index).ID_Group, Array_GRP(index).codiceImpianto, "Z-GATE " & Array_GRP(index).Nome_GRP)
            If SSL_DISABLED = "Y" Then
                System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
            End If

            ' A reply starting "TRUE", in any case, or exactly "FALSE|ALREADY REGISTERED", counts
            ' as registered.
            If UCase(Left(Risposta, 4)) = "TRUE" Or UCase(Risposta) = "FALSE|ALREADY REGISTERED" Then
                WriteToEventLog(Array_GRP(index).Nome_GRP & " - REGISTRAZIONE GRUPPO: " & Array_GRP(index).ID_Group & " AVVENUTA CON SUCCESSO" & IIf(UCase(Risposta) = "FALSE|ALREADY REGISTERED", " (GRUPPO GIA' REGISTRATO PRECEDENTEMENTE)", ""), Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                WriteINIString(Array_GRP(index).Nome_GRP, "Z-PORTAL_REGISTERED", "Y", "")
                Return "Y"
            Else
                ' Any other reply triggers exactly one more identical call. For the retry only a
                ' reply starting "TRUE" counts as success, and anything else stores "N" so a later
                ' tick tries again.
                WriteToEventLog(Array_GRP(index).Nome_GRP & " - INVIATO RICHIESTA REGISTRAZIONE GRUPPO: " & Array_GRP(index).ID_Group, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                If SSL_DISABLED = "Y" Then
                    System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors) True
                End If
                Risposta = registerterminal.usws_fwbregisterterminal_Run(Array_GRP(index).UserName, Array_GRP(index).Password, Array_GRP(index).codiceAmbiente, Array_GRP(index).ID_Group, Array_GRP(index).codiceImpianto, "Z-GATE " & Array_GRP(index).Nome_GRP)

                If SSL_DISABLED = "Y" Then
                    System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
                End If
                If UCase(Left(Risposta, 4)) = "TRUE" Then
                    WriteToEventLog(Array_GRP(index).Nome_GRP & " - REGISTRAZIONE GRUPPO: " & Array_GRP(index).ID_Group & " AVVENUTA CON SUCCESSO", Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                    WriteINIString(Array_GRP(index).Nome_GRP, "Z-PORTAL_REGISTERED", "Y", "")
                    Return "Y"
                Else
                    WriteToEventLog(Array_GRP(index).Nome_GRP & " - REGISTRAZIONE GRUPPO: " & Array_GRP(index).ID_Group & " FALLITA " & Risposta, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                    WriteINIString(Array_GRP(index).Nome_GRP, "Z-PORTAL_REGISTERED", "N", "")
                    Return "N"
                End If
            End If

        Catch ex As Exception
            ' An exception from either call, or from building the client, stores "N". The next
            ' tick repeats the registration as long as the URL is set.
            WriteToEventLog(Array_GRP(index).ID_Group & " - " & url & " " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            WriteINIString(Array_GRP(index).Nome_GRP, "Z-PORTAL_REGISTERED", "N", "")
            Return "N"
        End Try

    End Function
    ''' <summary>
    ''' Asks GAW's gaws_fgetconf service to send the configuration for terminal Nr_Term. It returns
    ''' True only when the reply starts with "OK". Before GET_URL_GAW has stored a non-empty
    ''' GAW_URL, it returns False without calling, so the NEW_CONF "R" request stays pending.
    ''' </summary>
    Private Function Richiedi_Configurazione_Terminale(ByVal index As Integer, ByVal Nr_Term As String) As Boolean
        Dim url As String
        Dim Risposta As String
        Dim Mycred As System.Net.NetworkCredential
        Dim Myproxy As System.Net.WebProxy

        Dim getconf As Z_PORTAL.getconfGAW.gaws_fgetconfWSService
        Try
            url = ""
            getconf = New Z_PORTAL.getconfGAW.gaws_fgetconfWSService

            If Not Array_GRP(index).GAW_Ottenuto_URL Then Return False
            url = Array_GRP(index).GAW_URL
            If url = "" Then Return False
            getconf.Url = url & "gaws_fgetconf"

            If Array_GRP(index).PROXY_Enabled = "Y" And Not Array_GRP(index).PROXY_Server = "" Then
                Myproxy = New System.Net.WebProxy(Array_GRP(index).PROXY_Server, Array_GRP(index).PROXY_Port)
                Mycred = New System.Net.NetworkCredential(Array_GRP(index).PROXY_USER, Array_GRP(index).PROXY_PWD)
                Myproxy.Credentials = Mycred
                getconf.Proxy = Myproxy
            End If

            If SSL_DISABLED = "Y" Then
                System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors) True
            End If
            ' The last two arguments are always "1" and "A". The success log below uses the same
            ' group and terminal values as the request.
            Risposta = getconf.gaws_fgetconf_Run(Array_GRP(index).UserName, Array_GRP(index).Password, Array_GRP(index).codiceAmbiente, Array_GRP(index).ID_Group, Array_GRP(index).codiceImpianto, Nr_Term, "1", "A")
            WriteToEventLog(Array_GRP(index).Nome_GRP & " - INVIATO RICHIESTA CONFIGURAZIONE TERMINALE: " & Array_GRP(index).ID_Group & " TERMINALE " & Nr_Term, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
            If SSL_DISABLED = "Y" Then
                System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
            End If
            If Left(Risposta, 2) = "OK" Then
                WriteToEventLog(Array_GRP(index).Nome_GRP & " - RICHIESTA CONFIGURAZIONE TERMINALE AVVENUTA CON SUCCESSO : " & Array_GRP(index).ID_Group & " TERMINALE " & Nr_Term, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                Return True
            Else
                WriteToEventLog(Array_GRP(index).Nome_GRP & " - RICHIESTA CONFIGURAZIONE TERMINALE FALLITA : " & Array_GRP(index).ID_Group & " TERMINALE " & Nr_Term, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                Return False
            End If

        Catch ex As Exception
            ' Errors are logged at level 1, like the failed reply, and give False, so the caller
            ' leaves NEW_CONF as "R".
            WriteToEventLog(Array_GRP(index).Nome_GRP & " - RICHIESTA CONFIGURAZIONE TERMINALE FALLITA : " & Array_GRP(index).ID_Group & " TERMINALE " & Nr_Term & " ERRORE " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
            Return False
        End Try
    End Function
End Class
