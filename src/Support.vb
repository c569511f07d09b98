' Reads and writes INI-style settings files, encodes stored passwords reversibly, writes log lines
' and posts XML to a web service for each configured group. WritePrivateProfileString and
' GetPrivateProfileString do all INI file access under one shared lock. The wrappers
' WriteINIString, GetINIString and DeleteKey default to an INI file in the application folder.
' RicercaParametriINI adds a section-then-GLOBAL fallback on top of GetINIString, and
' Popola_Elementi_Thread_WS uses it to fill one Array_GRP entry, migrating plain passwords to the
' Tw_EnCode form. Invio_WS_CDATA then sends requests with that entry's proxy settings and logs
' failures into the group's LOG folder, which Popola_Elementi_Thread_WS creates.
Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' All members are Shared, and the only state the class itself declares is the INI lock.
''' </summary>
Public Class Support
    ' Le due funzioni lavorano sul file INI come le omonime di kernel32: sezioni tra [ ], righe chiave=valore,
    ' sezione e chiave confrontate senza distinguere maiuscole e minuscole.
    Private Shared ReadOnly INI_Lock As New Object

    ' Con lpKeyName Nothing cancella la sezione, con lpString Nothing la chiave; altrimenti scrive il valore
    ' creando file, sezione o chiave se mancano e lasciando com'erano le altre righe.
    Public Shared Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        ' The whole read-modify-write runs under INI_Lock, so two threads in this process cannot
        ' interleave and lose each other's edit; the lock does not cover other processes.
        SyncLock INI_Lock
            ' Deleting a key or section from a file that does not exist has nothing to do, so it
            ' returns at once without creating the file.
            If (lpKeyName Is Nothing Or lpString Is Nothing) And Not File.Exists(lpFileName) Then Return 1
            Dim righe As New List(Of String)
            If File.Exists(lpFileName) Then righe.AddRange(File.ReadAllLines(lpFileName))
            ' inizio is the header index of the first matching section, fine is the index of the
            ' next header after it (or the line count if it is the last section), and posizione is
            ' the first matching key line inside it; -1 means not found.
            Dim inizio As Integer = -1, fine As Integer = righe.Count, posizione As Integer = -1
            For i = 0 To righe.Count - 1
                Dim riga As String = righe(i).Trim
                If riga.StartsWith("[") Then
                    ' Once the target section has started, the next header closes it, so only the
                    ' first section with a matching name is ever edited.
                    If inizio >= 0 Then
                        fine = i
                        Exit For
                    End If
                    ' The name is the header with its outer brackets and spaces removed, so "[
                    ' Main ]" matches Main.
                    If String.Equals(riga.Trim("["c, "]"c).Trim, lpApplicationName, StringComparison.OrdinalIgnoreCase) Then inizio = i
                ElseIf inizio >= 0 And posizione < 0 And lpKeyName IsNot Nothing And riga.Contains("=") Then
                    ' The key is the text before the first '=', trimmed; only the first matching
                    ' line is recorded, and later duplicates stay untouched.
                    If String.Equals(Left(riga, InStr(riga, "=") - 1).Trim, lpKeyName, StringComparison.OrdinalIgnoreCase) Then posizione = i
                End If
            Next
            If lpKeyName Is Nothing Then
                ' Removing from the header up to fine also drops the section's keys and any blank
                ' or other lines before the next header.
                If inizio >= 0 Then righe.RemoveRange(inizio, fine - inizio)
            ElseIf lpString Is Nothing Then
                If posizione >= 0 Then righe.RemoveAt(posizione)
            ElseIf posizione >= 0 Then
                ' The line is rewritten in the form key=value using lpKeyName, so the original
                ' spacing around '=' and the original key casing are lost.
                righe(posizione) = lpKeyName & "=" & lpString
            ElseIf inizio >= 0 Then
                ' Backs up over trailing blank lines so the new key follows the last non-blank
                ' line; e.g. header at 0, key at 1, blank at 2, next header at 3 gives fine 3,
                ' then 2, and the insert lands at 2.
                Do While fine > inizio + 1 AndAlso righe(fine - 1).Trim = ""
                    fine = fine - 1
                Loop
                righe.Insert(fine, lpKeyName & "=" & lpString)
            Else
                ' With no matching section, a new one is appended at the end; this also covers a
                ' file that does not exist yet.
                righe.Add("[" & lpApplicationName & "]")
                righe.Add(lpKeyName & "=" & lpString)
            End If
            ' The whole file is rewritten with CRLF line ends and a final CRLF, whatever line ends
            ' it had before.
            File.WriteAllText(lpFileName, String.Join(vbCrLf, righe) & vbCrLf)
        End SyncLock
        ' Reports 1 on every return, whether or not anything changed.
        Return 1
    End Function

    ' Restituisce in lpReturnedString il valore della chiave (o lpDefault) e la sua lunghezza; con
    ' lpApplicationName Nothing l'elenco delle sezioni separate da vbNullChar.
    Public Shared Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        ' risultato starts as the default, so a missing file, section or key yields lpDefault.
        Dim risultato As String = lpDefault
        Dim trovato As Boolean = False
        Dim sezioni As New List(Of String)
        ' sezione holds the name of the header most recently seen; lines before the first header
        ' have Nothing and never match a section name.
        Dim sezione As String = Nothing
        SyncLock INI_Lock
            If File.Exists(lpFileName) Then
                For Each riga As String In File.ReadAllLines(lpFileName)
                    riga = riga.Trim
                    If riga.StartsWith("[") Then
                        sezione = riga.Trim("["c, "]"c).Trim
                        sezioni.Add(sezione)
                    ElseIf Not trovato And lpApplicationName IsNot Nothing And String.Equals(sezione, lpApplicationName, StringComparison.OrdinalIgnoreCase) And riga.Contains("=") Then
                        ' After trovato is set later lines are skipped, so the first occurrence of
                        ' a key wins, even across repeated sections with the same name.
                        If String.Equals(Left(riga, InStr(riga, "=") - 1).Trim, lpKeyName, StringComparison.OrdinalIgnoreCase) Then
                            ' The value is everything after the first '=', trimmed, so the line "A
                            ' = x=y " gives x=y.
                            risultato = Mid(riga, InStr(riga, "=") + 1).Trim
                            trovato = True
                        End If
                    End If
                Next
            End If
        End SyncLock
        ' Without a section name the result is every header name in file order, joined by
        ' vbNullChar, and lpDefault is ignored.
        If lpApplicationName Is Nothing Then risultato = String.Join(vbNullChar, sezioni)
        ' Appending an empty string turns a Nothing default into "", and the result is cut to
        ' nSize-1 characters, e.g. 249 for the 250 that GetINIString passes.
        risultato = Left(risultato & "", nSize - 1)
        lpReturnedString = risultato
        ' The count is the length after cutting, so 0 means either an empty value or a missing key
        ' with an empty default.
        Return risultato.Length
    End Function
    Public Shared Sub DeleteKey(ByVal sSection As String, ByVal sKey As String, Optional ByVal File_Ini As String = "")
        'Cancellazione di tutte le chiavi Key appartenenti alla sezione Section.
        'Normalmente il pacchetto desktop cerca nel file Z-GATE.INI presente nella TMP dell'operatore
        'La modifica permette di cercare il file .INI nella cartella di installazione di Z-GATE
        Dim thepath As String
        ' An empty file name selects the default INI file in the application folder, as in the
        ' other wrappers below.
        If File_Ini = "" Then
            thepath = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            File_Ini = thepath & "\Z-GATE.ini"
        End If
        ' Len of a blank key is 0, which VB reads as False, so an empty or blank key deletes the
        ' whole section; any other key deletes only that key.
        If Len(Trim(sKey)) Then
            WritePrivateProfileString(sSection, sKey, Nothing, File_Ini)
        Else
            WritePrivateProfileString(sSection, Nothing, Nothing, File_Ini)
        End If
    End Sub
    Public Shared Function Elabora_Fuso_Pc() As String
        ' Builds the local UTC offset as a sign plus HHmm; e.g. an offset of -05:30 prints as
        ' -05:30:00, the sign is stripped so the text parses as the time 05:30, and the result is
        ' -0530.
        Dim ts As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now)
        Dim stime As String = ts.ToString()
        Dim ido As Date
        ' If the text does not parse, ido keeps the default Date, midnight, and the digits come
        ' out as 0000.
        If IsDate(Replace(stime, "-", "")) Then
            ido = CDate(Replace(stime, "-", ""))
        End If
        ' A zero offset has no minus sign and so becomes +0000.
        If stime.Contains("-") Then
            Elabora_Fuso_Pc = "-" & ido.ToString("HHmm")
        Else
            Elabora_Fuso_Pc = "+" & ido.ToString("HHmm")
        End If

    End Function
    ''' <summary>
    ''' Each character becomes a three-digit block; e.g. "AB": B (66) doubles to 132, plus position
    ''' 1 gives 133; A (65) doubles to 130, plus 2 gives 132; the output is 133132.
    ''' </summary>
    Public Shared Function Tw_EnCode(ByVal cStringa) As Object
        Dim N%, cOutStr$
        Dim nLung%, cCar$, nAsc%
        N% = 0 : nAsc% = 0 : cOutStr$ = "" : cCar$ = "" : nLung% = 1
        If cStringa <> "" Then
            nLung% = Len(cStringa)
            For i = 1 To nLung%
                ' Characters are taken from last to first, so the blocks come out in reverse
                ' order.
                cCar$ = Mid(cStringa, nLung% + 1 - i, 1)
                nAsc% = Asc(cCar$) * 2
                ' A doubled code of at most 255 is even, while above 255 the value 2*code-255 is
                ' odd; Tw_DeCode uses this parity to tell the cases apart after removing the added
                ' position.
                cOutStr$ = cOutStr$ & strzero(IIf(nAsc% > 255, nAsc% - 255 + i, nAsc% + i), 3)
            Next
        End If
        Return cOutStr$
    End Function

    ''' <summary>
    ''' Pads the decimal text of number with leading zeros to nSpace characters, e.g. strzero(7, 3)
    ''' gives 007; text already nSpace characters long or longer is returned as is.
    ''' </summary>
    Public Shared Function strzero(ByVal number As Integer, ByVal nSpace As Integer) As String
        Dim default_value As String
        Dim nLength As Integer
        Dim i As Integer

        default_value = CStr(number)
        nLength = Len(default_value)

        If nLength < nSpace Then
            For i = 1 To nSpace - nLength
                default_value = "0" & default_value
            Next
        Else
            strzero = default_value
            Exit Function
        End If
        strzero = default_value

    End Function
    Public Shared Function WriteINIString(ByVal Sezione As String, ByVal Key As String, ByVal Valore As String, Optional ByVal NomeFileINI As String = "") As String
        Dim risultato As String
        If NomeFileINI = "" Then
            Dim thepath As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            NomeFileINI = thepath & "\Z-GATE.ini"
        End If
        ' The Integer status, always 1, is returned converted to the string 1.
        risultato = WritePrivateProfileString(Sezione, Key, Valore, NomeFileINI)
        Return risultato
    End Function
    Public Shared Function GetINIString(ByVal vsItem As String, ByVal vsDefault As String, ByVal vsSection As String, Optional ByVal NomeFileINI As String = "") As String
        'recupero un valore a parite da nome gruppo/sezione e chiave/key
        Dim X As Short
        Dim vsTemp As String, thepath As String
        ' The 250-space buffer only gives the ByRef argument an initial value; it is replaced
        ' entirely by the value read.
        vsTemp = New String(" ", 250)
        If NomeFileINI = "" Then
            thepath = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            NomeFileINI = thepath & "\Z-GATE.ini"
        End If
        X = GetPrivateProfileString(vsSection, vsItem, vsDefault, vsTemp, 250, NomeFileINI)

        ' A zero count covers both an empty stored value and a missing key, and both return
        ' vsDefault.
        If X > 0 Then
            GetINIString = Left(vsTemp, X)
        Else
            GetINIString = vsDefault
        End If

    End Function
    Public Shared Sub WriteToEventLog(ByVal Entry As String, ByVal LogName As String, ByVal LogLevel As Integer)
        Try
            ' Per default si fa riferimento a ZPortalLog.txt, file presente nella cartella di lavoro di Z-GATE
            Dim theLOGpath As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\ZPortalLog.txt"
            ' Entries are written only when LogLevel is at most LOG_LEVEL; the callers in this
            ' class pass 0.
            If LogLevel <= LOG_LEVEL Then
                ' A given LogName gets the same line as the default log beside the executable; an
                ' empty LogName writes only the default one.
                If LogName <> "" Then System.IO.File.AppendAllText(LogName, "Z-PORTAL " & Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & Entry & vbCrLf)
                System.IO.File.AppendAllText(theLOGpath, "Z-PORTAL " & Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & Entry & vbCrLf)
            End If
        Catch
            ' Any I/O error, e.g. a missing folder, is swallowed, so logging never makes the
            ' caller fail.
            Err.Clear()
        End Try
    End Sub
    Public Shared Function RicercaParametriINI(ByVal Chiave As String, ByVal Gruppo As String, ByVal bUsaGlobal As Boolean) As String
        Dim ValoreCercato As String
        ' An empty value counts as missing: the group section is tried first, and GLOBAL is tried
        ' only when bUsaGlobal is set, so a key left empty in the group still inherits the GLOBAL
        ' value.
        ValoreCercato = GetINIString(Chiave, "", Gruppo, "")
        If ValoreCercato = "" Then
            If bUsaGlobal Then
                ValoreCercato = GetINIString(Chiave, "", "GLOBAL", "")
                If ValoreCercato = "" Then
                    Return ""
                Else
                    Return ValoreCercato
                End If
            Else
                Return ""
            End If
        Else
            Return ValoreCercato
        End If
    End Function
    ''' <summary>
    ''' Reverses Tw_EnCode; e.g. "133132" has 2 blocks: step 1 reads 132, minus 2+1-1 gives 130,
    ''' halved to A; step 2 reads 133, minus 2+1-2 gives 132, halved to B; the result is "AB".
    ''' </summary>
    Public Shared Function Tw_DeCode(cStringa As String) As Object
        Dim i As Short, ctmp$, cOutStr$
        Dim nLung As Short

        cOutStr$ = "" : ctmp$ = ""
        cStringa = Trim(cStringa)

        If cStringa <> "" Then
            Dim Pos As Short = 0
            nLung = Len(cStringa)
            ' The input is expected to be three-digit blocks as Tw_EnCode writes them; they are
            ' read from the end back to the start, which undoes the encoder's reversal.
            For i = 1 To nLung / 3

                ctmp$ = Mid(cStringa, ((nLung + i * -3) + 1), 3)
                ' The block read at step i was written at encoder step nLung/3+1-i, so subtracting
                ' that removes the position the encoder added.
                Pos = Val(ctmp$) - nLung / 3 - 1 + i

                ' Odd means the doubled code was above 255, so 255 is added back before halving,
                ' e.g. 211 gives (211+255)/2 = 233.
                If Pos Mod 2 = 1 Then
                    cOutStr$ = cOutStr$ & Chr(Int((Pos + 255) / 2))
                Else
                    cOutStr$ = cOutStr$ & Chr(Int(Pos / 2))
                End If

            Next

        End If

        Return cOutStr$

    End Function


    Public Shared Function RicercaParametriINI_MAC(Mac_Add As String, ByVal Chiave As String, GROUP As String) As String
        Dim ValoreCercato As String
        ' Lookup order is the Mac_Add section, then GROUP, then GLOBAL; when GROUP is GLOBAL in
        ' any casing, that section is tried only once, and an empty value counts as missing at
        ' each step.
        ValoreCercato = GetINIString(Chiave, "", Mac_Add, "")
        If ValoreCercato = "" Then
            If UCase(GROUP) = "GLOBAL" Then
                ValoreCercato = GetINIString(Chiave, "", "GLOBAL", "")
                If ValoreCercato = "" Then
                    Return ""
                Else
                    Return ValoreCercato
                End If
            Else
                ValoreCercato = GetINIString(Chiave, "", GROUP, "")
                If ValoreCercato = "" Then
                    ValoreCercato = GetINIString(Chiave, "", "GLOBAL", "")
                    If ValoreCercato = "" Then
                        Return ""
                    Else
                        Return ValoreCercato
                    End If
                Else
                    Return ValoreCercato
                End If
            End If
        Else
            Return ValoreCercato
        End If
    End Function
#Region "FUNZIONI SPECIFICHE Z-PORTAL"

    Public Shared Sub Popola_Elementi_Thread_WS(ByVal index As Integer)

        ' Every setting here falls back to GLOBAL unless noted, and each call rereads the INI file
        ' under the lock.
        Array_GRP(index).UserName = RicercaParametriINI("Z-PORTAL_USER", Array_GRP(index).Nome_GRP, True)
        ' When only the plain key is set, its value is used now, the encoded form is written to
        ' the group section and the plain key is deleted, so later runs take the decoding branch.
        If RicercaParametriINI("Z-PORTAL_PWD_CRYPT", Array_GRP(index).Nome_GRP, True) = "" And RicercaParametriINI("Z-PORTAL_PWD", Array_GRP(index).Nome_GRP, True) <> "" Then
            Array_GRP(index).Password = RicercaParametriINI("Z-PORTAL_PWD", Array_GRP(index).Nome_GRP, True)
            WriteINIString(Array_GRP(index).Nome_GRP, "Z-PORTAL_PWD_CRYPT", Tw_EnCode(RicercaParametriINI("Z-PORTAL_PWD", Array_GRP(index).Nome_GRP, True)))
            DeleteKey(Array_GRP(index).Nome_GRP, "Z-PORTAL_PWD")
        ElseIf RicercaParametriINI("Z-PORTAL_PWD_CRYPT", Array_GRP(index).Nome_GRP, True) <> "" Then
            Array_GRP(index).Password = Tw_DeCode(RicercaParametriINI("Z-PORTAL_PWD_CRYPT", Array_GRP(index).Nome_GRP, True))
        End If

        Array_GRP(index).codiceAmbiente = RicercaParametriINI("Z-PORTAL_AMBIENTE", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).codiceImpianto = RicercaParametriINI("Z-PORTAL_IMP", Array_GRP(index).Nome_GRP, True)

        ' Potrebbero aver usato il campo PATH che in effetti il gruppo nell'INI: GROUP_PATH e che ricalcola per il piano REM/REM2
        Array_GRP(index).Path = GetINIString("GROUP_PATH", "", Array_GRP(index).Nome_GRP)
        Array_GRP(index).Company = RicercaParametriINI("Z-PORTAL_COMPANY", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).applicativo = RicercaParametriINI("Z-PORTAL_APPL", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).codiceTracciato = RicercaParametriINI("Z-PORTAL_TRACCIATO", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).nomeFile = RicercaParametriINI("Z-PORTAL_FILENAME", Array_GRP(index).Nome_GRP, True)
        ' An empty setting falls back to 60 here, and to 3333 for the time setting two lines
        ' below; a non-empty value is assigned as the string read.
        Array_GRP(index).Time_Out_Rec = IIf(RicercaParametriINI("Z-PORTAL_KEEP_ALIVE", Array_GRP(index).Nome_GRP, True) = "", 60, RicercaParametriINI("Z-PORTAL_KEEP_ALIVE", Array_GRP(index).Nome_GRP, True))
        ' The group identity is the GLOBAL UID and the group's own GROUP_NR joined by '|', neither
        ' with fallback, e.g. UID 5 and GROUP_NR 2 give 5|2.
        Array_GRP(index).ID_Group = RicercaParametriINI("UID", "GLOBAL", False) & "|" & RicercaParametriINI("GROUP_NR", Array_GRP(index).Nome_GRP, False)
        Array_GRP(index).Time_Out = IIf(RicercaParametriINI("Z-PORTAL_TIME", Array_GRP(index).Nome_GRP, True) = "", 3333, RicercaParametriINI("Z-PORTAL_TIME", Array_GRP(index).Nome_GRP, True))

        Array_GRP(index).DB_WIN_AUTH = RicercaParametriINI("Z-PORTAL_DB_WINAUTH", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).Istanza = RicercaParametriINI("Z-PORTAL_DB_INSTANCE", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).Database = RicercaParametriINI("Z-PORTAL_DB_DATABASE", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).DB_Applicativo = RicercaParametriINI("Z-PORTAL_DB_APPL", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).DB_Utente = RicercaParametriINI("Z-PORTAL_DB_USER", Array_GRP(index).Nome_GRP, True)

        ' Same plain-to-encoded migration as for the service password, applied to the database
        ' password keys.
        If RicercaParametriINI("Z-PORTAL_DB_PWD_CRYPT", Array_GRP(index).Nome_GRP, True) = "" And RicercaParametriINI("Z-PORTAL_DB_PWD", Array_GRP(index).Nome_GRP, True) <> "" Then
            Array_GRP(index).DB_Password = RicercaParametriINI("Z-PORTAL_DB_PWD", Array_GRP(index).Nome_GRP, True)
            WriteINIString(Array_GRP(index).Nome_GRP, "Z-PORTAL_DB_PWD_CRYPT", Tw_EnCode(RicercaParametriINI("Z-PORTAL_DB_PWD", Array_GRP(index).Nome_GRP, True)))
            DeleteKey(Array_GRP(index).Nome_GRP, "Z-PORTAL_DB_PWD")
        ElseIf RicercaParametriINI("Z-PORTAL_DB_PWD_CRYPT", Array_GRP(index).Nome_GRP, True) <> "" Then
            Array_GRP(index).DB_Password = Tw_DeCode(RicercaParametriINI("Z-PORTAL_DB_PWD_CRYPT", Array_GRP(index).Nome_GRP, True))
        End If

        Array_GRP(index).PROXY_Enabled = RicercaParametriINI("Z-PORTAL_PROXY_ENABLED", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).PROXY_Server = RicercaParametriINI("Z-PORTAL_PROXY_SERVER", Array_GRP(index).Nome_GRP, True)
        ' Port, user and password are read only when the proxy is enabled with Y and a server is
        ' set; otherwise those fields keep whatever values they already had.
        If Array_GRP(index).PROXY_Enabled = "Y" And Array_GRP(index).PROXY_Server <> "" Then

            ' A missing or non-numeric port falls back to 8080.
            If Not IsNumeric(RicercaParametriINI("Z-PORTAL_PROXY_PORT", Array_GRP(index).Nome_GRP, True)) Then
                Array_GRP(index).PROXY_Port = 8080
            Else
                Array_GRP(index).PROXY_Port = RicercaParametriINI("Z-PORTAL_PROXY_PORT", Array_GRP(index).Nome_GRP, True)
            End If
            Array_GRP(index).PROXY_USER = RicercaParametriINI("Z-PORTAL_PROXY_USER", Array_GRP(index).Nome_GRP, True)
            If RicercaParametriINI("Z-PORTAL_PROXY_PWD", Array_GRP(index).Nome_GRP, True).Trim = "" Then
                Array_GRP(index).PROXY_PWD = ""
            Else
                ' The proxy password has no plain-text migration and is always passed through
                ' Tw_DeCode.
                Array_GRP(index).PROXY_PWD = Tw_DeCode(RicercaParametriINI("Z-PORTAL_PROXY_PWD", Array_GRP(index).Nome_GRP, True))
            End If
        End If

        Array_GRP(index).WL_Path = RicercaParametriINI("Z-PORTAL_WHITE_LIST", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).WL_TERM_Type = RicercaParametriINI("TERM_MODEL", "GLOBAL", False)
        ' Any value other than exactly Y is stored as N.
        If RicercaParametriINI("Z-PORTAL_RIC_ANAG", Array_GRP(index).Nome_GRP, True) = "Y" Then
            Array_GRP(index).Ric_Anag = "Y"
        Else
            Array_GRP(index).Ric_Anag = "N"
        End If
        Array_GRP(index).Ric_Anag_TIME = RicercaParametriINI("Z-PORTAL_RIC_ANAG_TIME", Array_GRP(index).Nome_GRP, True)
        Array_GRP(index).NO_URL_GAW = IIf(RicercaParametriINI("NO_GAW_URL", Array_GRP(index).Nome_GRP, True) = "Y", True, False)

        ' SE PRESENTE RIPULISCO L'INDIRIZZO PER LA FORMA DA USARE

        Dim Url As String
        ' A non-empty URL gets a trailing slash if it lacks one and then servlet/, so values
        ' ending in /app and /app/ both become /app/servlet/.
        Url = RicercaParametriINI("Z-PORTAL_URL", Array_GRP(index).Nome_GRP, True)
        If Url <> "" Then
            If Right(Url, 1) <> "/" Then Url = Url & "/"
            Url = Url & "servlet/"
        End If
        Array_GRP(index).URL = Url
        Url = ""
        Url = RicercaParametriINI("Z-PORTAL_GAW_URL", Array_GRP(index).Nome_GRP, True)
        If Url <> "" Then
            If Right(Url, 1) <> "/" Then Url = Url & "/"
            Url = Url & "servlet/"
        End If
        Array_GRP(index).GAW_URL = Url
        'SE SCARICO GAW_URL ALLO START SALVO ANCHE SU Array_GRP(index).GAW_Ottenuto_URL
        If Array_GRP(index).NO_URL_GAW Then
            If Array_GRP(index).GAW_URL <> "" Then
                Array_GRP(index).GAW_Ottenuto_URL = True
            End If
        End If

        ' The folder names are built by plain concatenation, so Path must end with a separator; an
        ' empty Path creates them relative to the current directory.
        If Not System.IO.Directory.Exists(Array_GRP(index).Path & "ERR") Then System.IO.Directory.CreateDirectory(Array_GRP(index).Path & "ERR")
        If Not System.IO.Directory.Exists(Array_GRP(index).Path & "SENT") Then System.IO.Directory.CreateDirectory(Array_GRP(index).Path & "SENT")
        If Not System.IO.Directory.Exists(Array_GRP(index).Path & "LOG") Then System.IO.Directory.CreateDirectory(Array_GRP(index).Path & "LOG")

    End Sub
    Public Shared Function Invio_WS_CDATA(ByVal xml As String, ByVal index As Integer, url As String) As String
        Dim utf8Encoding As System.Text.UTF8Encoding
        Dim requestByteStream As Byte()
        Dim requestStream As IO.Stream
        Dim response As System.Net.HttpWebResponse
        Dim responseStream As IO.Stream
        Dim responseStreamReader As StreamReader
        Dim responseContent As String
        Dim webRequest As System.Net.HttpWebRequest
        Dim proxyobject As System.Net.WebProxy
        Try

            ' Posts xml to url and returns the raw response text, or the marker
            ' <return>FALSE</return> on any exception.
            webRequest = System.Net.WebRequest.Create(url)
            utf8Encoding = New System.Text.UTF8Encoding
            requestByteStream = utf8Encoding.GetBytes(xml)
            ' With write buffering off the body is streamed directly, so ContentLength must be the
            ' exact UTF-8 byte count, which can exceed the character count for accented text.
            webRequest.AllowWriteStreamBuffering = False
            webRequest.Method = "POST"
            webRequest.ContentType = "text/xml; charset=UTF-8"
            webRequest.ContentLength = requestByteStream.Length
            webRequest.Headers.Add("SOAPAction", ControlChars.Quote & url & ControlChars.Quote)
            webRequest.PreAuthenticate = True
            ' The 300000 ms timeout is five minutes.
            webRequest.Timeout = 300000
            ' The proxy and its credentials come from the fields Popola_Elementi_Thread_WS filled
            ' for the same index.
            If Array_GRP(index).PROXY_Enabled = "Y" And Array_GRP(index).PROXY_Server <> "" Then
                proxyobject = New System.Net.WebProxy(Array_GRP(index).PROXY_Server, Array_GRP(index).PROXY_Port)
                Dim proxycredential As System.Net.NetworkCredential
                proxycredential = New System.Net.NetworkCredential(Array_GRP(index).PROXY_USER, Array_GRP(index).PROXY_PWD)
                proxyobject.Credentials = proxycredential
                webRequest.Proxy = proxyobject
            End If
            ' The certificate callback on ServicePointManager is process-wide, which is why it is
            ' reset to Nothing on both the success path and the error path.
            If SSL_DISABLED = "Y" Then System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors) True
            requestStream = webRequest.GetRequestStream()
            requestStream.Write(requestByteStream, 0, requestByteStream.Length)
            requestStream.Close()

            ' Call the Web service.
            response = webRequest.GetResponse()

            responseStream = response.GetResponseStream()
            responseStreamReader = New StreamReader(responseStream)
            responseContent = responseStreamReader.ReadToEnd()
            responseStreamReader.Close()
            response.Close()
            If SSL_DISABLED = "Y" Then System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
            Invio_WS_CDATA = responseContent
        Catch ex As System.Exception
            If SSL_DISABLED = "Y" Then System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
            ' Any failure, including HTTP error statuses that GetResponse raises as exceptions, is
            ' logged at level 0 to the group's LOG folder and to the default log.
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Invio_WS_CDATA = "<return>FALSE</return>"
        End Try
    End Function
    Public Shared Function Copia_Comandi_Keep_Alive(ByVal percorso As String, ByVal Comando As String) As Boolean
        Try
            ' File names are appended directly to percorso, so it must end with a separator.
            If Directory.Exists(percorso) Then
                For i = 1 To 3
                    ' While keep_alive.lck exists the write waits one second and retries, up to
                    ' three times; False is returned after the third wait.
                    If Not File.Exists(percorso & "keep_alive.lck") Then
                        ' A new command file starts with a TRUE line before the first command;
                        ' appending to an existing file adds only the command.
                        If Not File.Exists(percorso & "keep_alive.cmd") Then
                            ' Aggiungo il valore booleano che permette di stabilire se modificare o meno l'orario
                            ' Per farlo lo specifico nella enqueue del ws nella inbox.cmd (ad esempio GUI o ZPORTAL_WS)
                            Comando = "TRUE" & vbCrLf & Comando
                        End If
                        System.IO.File.AppendAllText(percorso & "keep_alive.cmd", Comando & vbCrLf)
                        Return True
                    Else
                        Threading.Thread.Sleep(1000)
                        If i = 3 Then
                            Return False
                        End If
                    End If
                Next
            Else
                Support.WriteToEventLog("La cartella " & percorso & " non esiste, impossibile inviare al gruppo il comando!", "", 0)
                Return False
            End If
        Catch ex As Exception
            Support.WriteToEventLog("Copia_Comandi_Keep_Alive " & ex.Message, "", 0)
            Return False
        End Try
    End Function
#End Region
End Class
