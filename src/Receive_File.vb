' Converts one group's exchanges with the cloud portal into memory tables and terminal files; the
' group is the Array_GRP entry picked by the index given to the constructor. Chiamata_WS is the
' single entry point: in keep-alive mode it sends terminal status and pending acknowledgements and
' stores the returned lines in Ricevuti; with a Tipo code it registers or deletes the group,
' fetches a terminal configuration, or downloads a table. Downloaded tables go from Ricevuti
' either into per-terminal files (alarms, reasons) or into the group's Feste, Soggetti and Badge
' arrays, which Crea_File_FESTE and Crea_File_Anagrafiche later turn into CALENDAR.TXT, CARDS.TXT
' and USERS.TXT. Path_Terminali and Path_Anagrafiche decide which folders receive each file, and
' Gestione_Msg_Relays turns a relay message into relay.cmd lines. Ricevuti must be filled by
' Chiamata_WS before any loader runs, and both Badge and Soggetti must be loaded before the
' personnel files are built.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' Each instance works on exactly one group; all state it reads and writes lives in the shared
''' Array_GRP entry, not in the instance.
''' </summary>
Public Class Receive_File
    ''' <summary>
    ''' Position of this instance's group in Array_GRP; every method uses Array_GRP(index), so a
    ''' wrong value makes it read and write another group's data.
    ''' </summary>
    Dim index As Integer
    Dim allarmi As String = "alarmschanged"
    Dim causali As String = "reasonschanged"
    Dim festivita As String = "holidayschanged"
    Dim anagrafiche1 As String = "subjectschanged"
    Dim anagrafiche2 As String = "whitelistchanged"
    Dim Stato_Terminali_GAW As String = "GAWgetterminalstatus"
    Dim Riscarica_GAW As String = "GAWreleasetransactions"
    Dim Get_Conf_GAW As String = "GAWaclchanged"
    Dim Get_Rele_GAW As String = "GAWsetrelays"
    ''' <summary>
    ''' Compared with ID_PUSH in Chiamata_WS when Tipo is 99, to send a group deletion instead of a
    ''' terminal registration.
    ''' </summary>
    Dim Delete_GROUP As String = "GAWdelgroup"

    ''' <summary>
    ''' Shared, so the group is passed in explicitly. The message is "GAWsetrelays|" followed by
    ''' commands separated by "-", each with "_" fields: terminal number, relay, time value, result.
    ''' For example "GAWsetrelays|0003_02_005_2" appends "relay=02,50" to relay.cmd in the folder of
    ''' every terminal whose TERM_NR, padded to four digits, is 0003. Messages without the keyword
    ''' are ignored.
    ''' </summary>
    Public Shared Sub Gestione_Msg_Relays(ByVal Risp_Gaw As String, index As Integer)
        Dim Comandi(), Risposta() As String
        Dim Comando As String = ""
        Dim wRisposta As String = ""
        If Risp_Gaw.Contains("GAWsetrelays") Then
            Dim tmpStr As String = ""
            Dim w_relais As String = ""
            Dim s_relais As String = ""
            Dim risultato As String = ""
            Dim num_relais As String = ""

            tmpStr = Risp_Gaw.Replace("GAWsetrelays|", "")
            Comandi = tmpStr.Split("-")
            ' Each command's fields are reset first, so a short command cannot inherit values from
            ' the previous one.
            For I = 0 To Comandi.Count - 1
                num_relais = ""
                w_relais = ""
                s_relais = ""
                risultato = ""
                Risposta = Comandi(I).Split("_")
                For K = 0 To Risposta.Count - 1
                    ' The file write happens only when the fourth field (K = 3) is reached, so a
                    ' command with fewer than four fields produces nothing, and fields after the
                    ' fourth are ignored.
                    Select Case K
                        Case 0
                            num_relais = Risposta(K)
                        Case 1
                            w_relais = Risposta(K)
                        Case 2
                            s_relais = Risposta(K)
                        Case 3
                            risultato = Risposta(K)
                            ' Every terminal in the list is checked, so two terminals that share a
                            ' number both receive the line.
                            For H = 0 To Array_GRP(index).Terminali_On_Off_Line.Count - 1
                                ' TERM_NR is left-padded to four digits before the match, e.g. "3"
                                ' becomes "0003"; a value longer than four digits keeps only its
                                ' last four.
                                If num_relais = Right("0000" + RicercaParametriINI_MAC(Array_GRP(index).Terminali_On_Off_Line(H).MacAddress, "TERM_NR", Array_GRP(index).Nome_GRP), 4) Then
                                    ' AppendAllText creates relay.cmd but not its folder, so
                                    ' terminals without an existing folder are skipped silently.
                                    If IO.Directory.Exists(Array_GRP(index).Terminali_On_Off_Line(H).Percorso) Then
                                        ' Result "0" gives value 1; result "1" with time "000"
                                        ' gives 255; anything else gives the time times ten, e.g.
                                        ' "012" gives 120. Val returns 0 for non-numeric text, so
                                        ' such a time gives 0.
                                        If risultato = "0" Then
                                            System.IO.File.AppendAllText(Array_GRP(index).Terminali_On_Off_Line(H).Percorso & "\relay.cmd", "relay=" & w_relais & ",1" & vbCrLf)
                                        ElseIf risultato = "1" And s_relais = "000" Then
                                            System.IO.File.AppendAllText(Array_GRP(index).Terminali_On_Off_Line(H).Percorso & "\relay.cmd", "relay=" & w_relais & ",255" & vbCrLf)
                                        Else
                                            System.IO.File.AppendAllText(Array_GRP(index).Terminali_On_Off_Line(H).Percorso & "\relay.cmd", "relay=" & w_relais & "," & CStr(Val(s_relais) * 10) & vbCrLf)
                                        End If
                                    End If
                                End If
                            Next
                    End Select
                Next

            Next
        End If
    End Sub

    ''' <summary>
    ''' Binds the instance to one group; it must be a valid index into Array_GRP before any other
    ''' method runs.
    ''' </summary>
    Public Sub New(ByVal id As Integer)
        index = id
    End Sub

    ''' <summary>
    ''' Worker of the group: every Time_Out_Rec seconds sends the keep-alive and carries out each command
    ''' line received after the header, "<id>|<terminal>-<event>" or "<id>|GAWsetrelays|...", acknowledging
    ''' the id of each command carried out. Table names: ALARMS, REASONS, HOLIDAYS, SUBJECTS, BADGES,
    ''' WL_SUBJECTS, WL_BADGES.
    ''' </summary>
    Public Sub Receive()
        Do While Array_GRP(index).Thread_Rec
            Try
                If Chiamata_WS(True, "", 0, "0000") And Not Array_GRP(index).Ricevuti Is Nothing Then
                    Dim Comandi() As String = Array_GRP(index).Ricevuti
                    For I = 1 To Comandi.Count - 1
                        Dim riga As String = Comandi(I).Trim
                        If InStr(riga, "|") > 0 Then
                            Dim id_comando As String = Left(riga, InStr(riga, "|") - 1)
                            Dim evento As String = Mid(riga, InStr(riga, "|") + 1)
                            Dim terminale As String = "0000"
                            Dim eseguito As Boolean = False
                            If Mid(evento, 5, 1) = "-" Then
                                terminale = Left(evento, 4)
                                evento = Mid(evento, 6)
                            End If
                            If evento = allarmi Then
                                eseguito = Chiamata_WS(False, "ALARMS", 1, terminale)
                            ElseIf evento = causali Then
                                eseguito = Chiamata_WS(False, "REASONS", 2, terminale)
                            ElseIf evento = festivita Then
                                If Chiamata_WS(False, "HOLIDAYS", 3, terminale) Then
                                    Dim bAnnoCorr As Boolean = Chiamata_WS(False, "HOLIDAYS", 4, terminale) AndAlso Array_GRP(index).Ricevuti.Count > 1
                                    Dim bAnnoSucc As Boolean = Chiamata_WS(False, "HOLIDAYS", 5, terminale) AndAlso Array_GRP(index).Ricevuti.Count > 1
                                    Crea_File_FESTE(bAnnoCorr Or bAnnoSucc, terminale, bAnnoCorr, bAnnoSucc)
                                    eseguito = True
                                End If
                            ElseIf evento = anagrafiche1 Or evento = anagrafiche2 Then
                                ' subjectschanged serves the terminals without white list, whitelistchanged those with it.
                                Dim W_List As String = IIf(evento = anagrafiche2, "Y", "N")
                                Dim Tabella As String = IIf(W_List = "Y", "WL_", "")
                                Dim Tipo As Integer = IIf(W_List = "Y", 8, 6)
                                eseguito = Chiamata_WS(False, Tabella & "SUBJECTS", Tipo, terminale) AndAlso Chiamata_WS(False, Tabella & "BADGES", Tipo + 1, terminale)
                                If eseguito And Cerca_Parametro_Terminali(W_List, "Y") Then Crea_File_Anagrafiche(W_List, "Y", terminale)
                            ElseIf evento = Get_Conf_GAW Then
                                eseguito = Chiamata_WS(False, "", 98, terminale, id_comando)
                            ElseIf evento.StartsWith(Get_Rele_GAW) Then
                                Gestione_Msg_Relays(evento, index)
                                eseguito = True
                            ElseIf evento = Delete_GROUP Then
                                eseguito = Chiamata_WS(False, "", 99, terminale, Delete_GROUP)
                            ElseIf evento = Riscarica_GAW Then
                                Call New SendFile(index, "A", True, terminale).Send_File()
                                eseguito = True
                            ElseIf evento = Stato_Terminali_GAW Then
                                eseguito = Chiamata_WS(False, "", 99, terminale)
                            End If
                            If eseguito Then Inserisci_Risposta_Processata(id_comando)
                        End If
                    Next
                End If
            Catch ex As Exception
                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Receive - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            End Try
            System.Threading.Thread.Sleep(Array_GRP(index).Time_Out_Rec * 1000)
        Loop
    End Sub

    ''' <summary>
    ''' Queues a processed command ID so the next keep-alive sends it as an acknowledgement; ID "0"
    ''' is never queued. The list is cleared after each keep-alive call returns.
    ''' </summary>
    Private Sub Inserisci_Risposta_Processata(ByVal id_comando As String)
        If id_comando <> "0" Then
            If Not Array_GRP(index).Inviati Is Nothing Then
                'estendi di uno l'array dei risultati
                ReDim Preserve Array_GRP(index).Inviati(Array_GRP(index).Inviati.Count)
                Array_GRP(index).Inviati(Array_GRP(index).Inviati.Count - 1) = id_comando
            Else
                ' ReDim Preserve on Nothing creates a one-element array.
                ReDim Preserve Array_GRP(index).Inviati(0)
                Array_GRP(index).Inviati(0) = id_comando
            End If
        End If
    End Sub

    ''' <summary>
    ''' With bkeepAlive True it sends a keep-alive whatever Tipo is. Otherwise Tipo picks the
    ''' action: 99 registers or deletes the group, 98 fetches a terminal configuration, and 1 to 9
    ''' download the table named by Tabella and pass it to a loader. Nr_Terminale is a four-digit
    ''' terminal number, where "0000" means every terminal when paths are resolved. Any exception is
    ''' passed to Support.WriteToEventLog and the function returns False.
    ''' </summary>
    Private Function Chiamata_WS(ByVal bkeepAlive As Boolean, ByVal Tabella As String, ByVal Tipo As Integer, ByVal Nr_Terminale As String, Optional ByVal ID_PUSH As String = "") As Boolean
        Dim wsGType As New Z_PORTAL.gettable.usws_fwbgettableWSService
        Dim wsKeep As Z_PORTAL.keepalive.usws_fwbkeepaliveWSService = New Z_PORTAL.keepalive.usws_fwbkeepaliveWSService
        Dim webProxyDefined As System.Net.WebProxy
        Dim credentialDefined As System.Net.NetworkCredential
        Dim keepAliveResult As String = ""

        Dim wsGET_CONF_GAW As New Z_PORTAL.getconfGAW.gaws_fgetconfWSService
        Dim par As String = ""
        Dim w_par_offline As String = ""
        Dim w_key As String = ""
        Try
            Dim result As Boolean = False
            Dim inviati As String = ""
            ' The proxy is put only on the keep-alive or gettable client; Tipo 98 puts it on its
            ' own client further down, and Tipo 99 sends through Invio_WS_CDATA.
            If Array_GRP(index).PROXY_Enabled = "Y" And Array_GRP(index).PROXY_Server <> "" Then
                webProxyDefined = New System.Net.WebProxy(Array_GRP(index).PROXY_Server, Array_GRP(index).PROXY_Port)
                credentialDefined = New System.Net.NetworkCredential(Array_GRP(index).PROXY_USER, Array_GRP(index).PROXY_PWD)
                webProxyDefined.Credentials = credentialDefined

                If bkeepAlive Then
                    wsKeep.Proxy = webProxyDefined
                Else
                    wsGType.Proxy = webProxyDefined
                End If
            End If
            If bkeepAlive Then
                ' Timeout is in milliseconds, so each call may wait up to 120 seconds.
                wsKeep.Timeout = 120 * 1000
                wsKeep.Url = Array_GRP(index).URL & "usws_fwbkeepalive"

                ' Pending acknowledgements are joined with a trailing pipe, e.g. Inviati
                ' {"15","16"} becomes "15|16|".
                If Not Array_GRP(index).Inviati Is Nothing Then
                    For I = 0 To Array_GRP(index).Inviati.Count - 1
                        inviati = inviati & Array_GRP(index).Inviati(I) & "|"
                    Next
                End If

                par = ""
                ' Terminals with Stato "O" are listed after "OFFLINE: " and those with "X" after
                ' "ONLINE: "; other states are left out. For example T1 = "O" and T2 = "X" give
                ' "OFFLINE: T1  ONLINE: T2 ".
                If Not Array_GRP(index).Terminali_On_Off_Line Is Nothing Then
                    For I = 0 To Array_GRP(index).Terminali_On_Off_Line.Count - 1
                        If Array_GRP(index).Terminali_On_Off_Line(I).Stato = "O" Then
                            If LTrim(par) = "" Then
                                par = "OFFLINE: "
                            End If
                            par = par & Array_GRP(index).Terminali_On_Off_Line(I).Descrizione & " "
                        End If
                    Next
                    w_par_offline = par
                    par = ""

                    For I = 0 To Array_GRP(index).Terminali_On_Off_Line.Count - 1
                        If Array_GRP(index).Terminali_On_Off_Line(I).Stato = "X" Then
                            If LTrim(par) = "" Then
                                par = "ONLINE: "
                            End If
                            par = par & Array_GRP(index).Terminali_On_Off_Line(I).Descrizione & " "
                        End If
                    Next
                    par = w_par_offline & " " & par
                End If
                ' Each version part is formatted to two digits, e.g. version 1.2.3 gives "Z-GATE:
                ' 01.02.03 " before the status text.
                par = "Z-GATE: " & Format(My.Application.Info.Version.Major, "00") & "." & _
                    Format(My.Application.Info.Version.Minor, "00") & "." & Format(My.Application.Info.Version.Build, "00") & " " & par
                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - " & "INVIATO KEEP_ALIVE:" & IIf(par.Trim <> "", par, "") & IIf(inviati.Trim <> "", " - ACK: " & inviati, ""), Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                ' ServicePointManager's callback is process-wide, so it is set only around this
                ' call and reset to Nothing straight after. The lambda accepts every certificate.
                If SSL_DISABLED = "Y" Then
                    ServicePointManager.ServerCertificateValidationCallback = Function(se As Object, cert As X509Certificate, chain As X509Chain, sslerror As SslPolicyErrors) True
                End If
                keepAliveResult = wsKeep.usws_fwbkeepalive_Run(Array_GRP(index).UserName, Array_GRP(index).Password, Array_GRP(index).codiceAmbiente, Array_GRP(index).ID_Group, Array_GRP(index).codiceImpianto, par, inviati)
                If SSL_DISABLED = "Y" Then
                    ServicePointManager.ServerCertificateValidationCallback = Nothing
                End If
                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - " & "RISPOSTA KEEP_ALIVE: " & Replace(keepAliveResult, vbLf, " "), Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)

                ' Acknowledgements are sent only once, so they are cleared after the call whatever
                ' its result. If the call throws, execution jumps to Catch and Inviati is kept for
                ' the next attempt.
                Array_GRP(index).Inviati = Nothing
                Array_GRP(index).Ricevuti = Nothing

                ' A reply beginning with "TRUE" in any case counts as success. Its lines are split
                ' on LF, so Ricevuti(0) holds the header line; a reply with no LF leaves Ricevuti
                ' as Nothing.
                If UCase(Left(keepAliveResult, 4)) = "TRUE" Then
                    If keepAliveResult.Contains(vbLf) Then
                        Array_GRP(index).Ricevuti = keepAliveResult.Split(vbLf)
                    End If
                    result = True
                Else
                    'chiamata fallita
                    result = False
                End If

                ' controllo presenza di file da ricevuto
                If System.IO.File.Exists(Array_GRP(index).Path & "keep_alive.cmd") Then

                    ' keep_alive.lck exists only while keep_alive.cmd is being consumed. If an
                    ' exception happens before the deletes, the lock file stays behind.
                    System.IO.File.WriteAllText(Array_GRP(index).Path & "keep_alive.lck", "")
                    ' Each local line is appended after any lines from the portal, so the file's
                    ' commands are processed together with the remote ones.
                    Dim tmpCMD() As String = IO.File.ReadAllLines(Array_GRP(index).Path & "keep_alive.cmd")
                    For I = 0 To tmpCMD.Count - 1

                        If Array_GRP(index).Ricevuti Is Nothing Then
                            ReDim Preserve Array_GRP(index).Ricevuti(0)
                        Else
                            'estendi di uno l'array dei risultati
                            ReDim Preserve Array_GRP(index).Ricevuti(Array_GRP(index).Ricevuti.Count)
                        End If
                        Array_GRP(index).Ricevuti(Array_GRP(index).Ricevuti.Count - 1) = tmpCMD(I)

                        ' Lines equal to "TRUE" are stored but not logged.
                        If tmpCMD(I) <> "TRUE" Then
                            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - " & "RICEVUTO COMANDO DA FILE: " & tmpCMD(I), Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                        End If
                    Next


                    ' If the SENT subfolder is missing, Copy throws, keep_alive.cmd is not
                    ' deleted, and the whole call returns False through Catch.
                    IO.File.Copy(Array_GRP(index).Path & "keep_alive.cmd", Array_GRP(index).Path & "\SENT\keep_alive.cmd", True)
                    IO.File.Delete(Array_GRP(index).Path & "keep_alive.cmd")
                    IO.File.Delete(Array_GRP(index).Path & "keep_alive.lck")

                    ' A local command file forces True, even when the portal call itself failed.
                    result = True

                End If

                Return result
            ElseIf Tipo = 99 Then
                ' The register list takes every entry of Elenco_Term_GAW_Inviato that does not end
                ' in "|D". Each entry is prefixed with LF and suffixed with "|" and FUSO, e.g.
                ' "0001|ABC" becomes LF & "0001|ABC|" & FUSO, so the list always starts with LF.
                Dim w_ID_Term As String = ""
                If Not Array_GRP(index).Elenco_Term_GAW_Inviato Is Nothing Then
                    For I = 0 To Array_GRP(index).Elenco_Term_GAW_Inviato.Count - 1
                        If Not Right(Array_GRP(index).Elenco_Term_GAW_Inviato(I), 2) = "|D" Then
                            w_ID_Term = w_ID_Term & vbLf & Array_GRP(index).Elenco_Term_GAW_Inviato(I) & "|" & ZPORTAL.FUSO
                        End If
                    Next
                End If

                ' For a deletion the terminal list is replaced by "DELETE".
                If ID_PUSH = Delete_GROUP Then
                    w_ID_Term = "DELETE"
                    Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - INVIATO RICHIESTA ELIMINAZIONE GRUPPO GAW: " & Array_GRP(index).ID_Group & " TERMINALI: " & w_ID_Term.Replace(vbCrLf, "-"), Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                Else
                    Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - INVIATO RICHIESTA REGISTRAZIONE TERMINALI GAW: " & Array_GRP(index).ID_Group & " TERMINALI: " & w_ID_Term.Replace(vbCrLf, "-"), Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                End If

                ' The envelope is built by hand; the register info is wrapped in CDATA so its
                ' LF-separated lines reach the service as plain text.
                Dim paramBf As New StringBuilder
                paramBf.Append("<?xml version=""1.0"" encoding=""utf-8""?> ")
                paramBf.Append("<SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")

                paramBf.Append("<SOAP-ENV:Body>")
                paramBf.Append("<gaws_fregisterterminal_Run xmlns=""http://gaws_fregisterterminal.ws.localhost/"">")
                paramBf.Append("<m_UserName>" & System.Security.SecurityElement.Escape(Array_GRP(index).UserName) & "</m_UserName>")
                paramBf.Append("<m_Password>" & System.Security.SecurityElement.Escape(Array_GRP(index).Password) & "</m_Password>")
                paramBf.Append("<m_Company>" & Array_GRP(index).codiceAmbiente & "</m_Company>")
                paramBf.Append("<pANMACTER>" & Array_GRP(index).ID_Group & "</pANMACTER>")
                paramBf.Append("<pIDSYSTEM>" & Array_GRP(index).codiceImpianto & "</pIDSYSTEM>")

                ' Time_Out_Rec is sent as the keep-alive interval parameter.
                paramBf.Append("<pKEEPALIVE>" & Array_GRP(index).Time_Out_Rec & "</pKEEPALIVE>")

                paramBf.Append("<pRegisterInfo><![CDATA[" & w_ID_Term & "]]></pRegisterInfo>")
                paramBf.Append("</gaws_fregisterterminal_Run>")
                paramBf.Append("</SOAP-ENV:Body>")
                paramBf.Append("</SOAP-ENV:Envelope>")

                Dim w_URL As String = Array_GRP(index).GAW_URL & "gaws_fregisterterminal"

                Dim strMSG As String = Invio_WS_CDATA(paramBf.ToString, index, w_URL)
                ' Takes the text between the first <return> and </return>; 8 is the length of
                ' "<return>". For "xx<return>OK 1</return>", the tag starts at 3 and the closing
                ' tag at 15, so Mid(s, 11, 15 - 3 - 8) gives "OK 1".
                If InStr(strMSG, "<return>") > 0 And InStr(strMSG, "</return>") > 0 Then
                    strMSG = Mid(strMSG, InStr(strMSG, "<return>") + 8, InStr(strMSG, "</return>") - InStr(strMSG, "<return>") - 8)
                    ' Any reply beginning with "OK", in any case, counts as success for both
                    ' registration and deletion.
                    If UCase(Left(strMSG, 2)) = "OK" Then
                        If ID_PUSH = Delete_GROUP Then
                            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - RICHIESTA ELIMINAZIONE GRUPPO GAW: " & Array_GRP(index).ID_Group & " AVVENUTA CON SUCCESSO", Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                            ' Elimino directory
                            Dim filePath As String = (Support.GetINIString("OUTPUT_PATH", "", Array_GRP(index).Nome_GRP, "")) & Array_GRP(index).Nome_GRP
                            ' On a confirmed deletion, the group's output folder (OUTPUT_PATH plus
                            ' the group name) is removed recursively.
                            If IO.Directory.Exists(filePath) Then
                                IO.Directory.Delete(filePath, True)
                            End If
                            ' Elimino dal file INI la sezione
                            Dim elimina_Group As Boolean = False
                            ' The loop ends only once GROUP_NR no longer reads a value from the
                            ' group's INI section, so it repeats DeleteKey until that section is
                            ' gone.
                            Do Until elimina_Group
                                DeleteKey(Array_GRP(index).Nome_GRP, "", "")
                                If GetINIString("GROUP_NR", "", Array_GRP(index).Nome_GRP, "") = "" Then
                                    elimina_Group = True
                                End If
                            Loop
                        Else
                            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - REGISTRAZIONE TERMINALI GAW: " & Array_GRP(index).ID_Group & " AVVENUTA CON SUCCESSO", Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                        End If
                        ' Success returns True; the group's entry in Array_GRP is not removed
                        ' here.
                        Return True
                    Else
                        If ID_PUSH = Delete_GROUP Then
                            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - RICHIESTA ELIMINAZIONE GRUPPO GAW: " & Array_GRP(index).ID_Group & " FALLITA " & strMSG, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                        Else
                            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - REGISTRAZIONE TERMINALI GAW: " & Array_GRP(index).ID_Group & " FALLITA " & strMSG, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                        End If
                        Return False
                    End If
                Else
                    If ID_PUSH = Delete_GROUP Then
                        Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - RICHIESTA ELIMINAZIONE GRUPPO GAW: " & Array_GRP(index).ID_Group & " FALLITA " & strMSG, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                    Else
                        Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - REGISTRAZIONE TERMINALI GAW: " & Array_GRP(index).ID_Group & " FALLITA " & strMSG, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                    End If
                End If

                ' A reply without a <return> element counts as a failure.
                Return False
            ElseIf Tipo = 98 Then 'relè
                ' The configuration fetch uses two calls with the same request number: "S"
                ' retrieves the commands, which are written to the terminal's command.cmd, and "R"
                ' follows. Only a reply beginning "KO" from the first call stops the sequence.
                Dim w_ReqRisp_proxy As String = ""
                w_key = ""

                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " -  GAW: " & Array_GRP(index).ID_Group & " INVIATA RICHIESTA CONFIGURAZIONE Nr. " & ID_PUSH, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)

                ' The proxy is set again here because the one built above went only to the
                ' keep-alive or gettable client.
                If Array_GRP(index).PROXY_Enabled = "Y" And Array_GRP(index).PROXY_Server <> "" Then
                    webProxyDefined = New System.Net.WebProxy(Array_GRP(index).PROXY_Server, Array_GRP(index).PROXY_Port)
                    credentialDefined = New System.Net.NetworkCredential(Array_GRP(index).PROXY_USER, Array_GRP(index).PROXY_PWD)
                    webProxyDefined.Credentials = credentialDefined
                    wsGET_CONF_GAW.Proxy = webProxyDefined
                End If

                wsGET_CONF_GAW.Timeout = 120 * 1000
                wsGET_CONF_GAW.Url = Array_GRP(index).GAW_URL & "gaws_fgetconf"
                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & Nr_Terminale & " -  GAW: " & Array_GRP(index).ID_Group & " RICHIESTA CONFIGURAZIONE Nr. " & ID_PUSH & " parametro: (S)", Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                w_ReqRisp_proxy = wsGET_CONF_GAW.gaws_fgetconf_Run(Array_GRP(index).UserName, Array_GRP(index).Password, Array_GRP(index).codiceAmbiente, Array_GRP(index).ID_Group, Array_GRP(index).codiceImpianto, Nr_Terminale, ID_PUSH, "S")

                ' Any reply not beginning with "KO", an empty one included, is treated as success.
                If UCase(Left(w_ReqRisp_proxy, 2)) <> "KO" Then
                    Support.WriteToEventLog(Array_GRP(index).Nome_GRP & Nr_Terminale & " -  GAW: " & Array_GRP(index).ID_Group & " RICHIESTA CONFIGURAZIONE Nr. " & ID_PUSH & " parametro: (S) AVVENUTA CON SUCCESSO", Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)

                    ' Elenco_Term_GAW entries are "number|ID|...". Entries ending "|D" are
                    ' skipped, and the number before the first pipe must equal Nr_Terminale.
                    For I = 0 To Array_GRP(index).Elenco_Term_GAW.Count - 1
                        If Not Right(Array_GRP(index).Elenco_Term_GAW(I), 2) = "|D" Then
                            If Nr_Terminale = Left(Array_GRP(index).Elenco_Term_GAW(I), InStr(Array_GRP(index).Elenco_Term_GAW(I), "|") - 1) Then
                                ' Extracts the text between the first and second pipe, e.g.
                                ' "0003|00AABB|X" gives "00AABB". An entry without a second pipe
                                ' gives a negative length to Mid, which throws, so the call
                                ' returns False.
                                Dim w_Term_GAW_ID As String = Mid(Array_GRP(index).Elenco_Term_GAW(I), InStr(Array_GRP(index).Elenco_Term_GAW(I), "|") + 1, InStr((InStr(Array_GRP(index).Elenco_Term_GAW(I), "|")) + 1, Array_GRP(index).Elenco_Term_GAW(I), "|") - InStr(Array_GRP(index).Elenco_Term_GAW(I), "|") - 1)
                                ' The ID is used as an INI section name; only terminals with
                                ' TERM_NR configured there are processed.
                                If Not (Support.GetINIString("TERM_NR", "", w_Term_GAW_ID, "")) = "" Then

                                    Dim w_file_Comand As String = ""
                                    Dim w_file_key As String = ""
                                    ' Folder is OUTPUT_PATH plus FOLDER plus a trailing backslash,
                                    ' so file names can be appended directly.
                                    w_file_key = RicercaParametriINI_MAC(w_Term_GAW_ID, "OUTPUT_PATH", Array_GRP(index).Nome_GRP) & RicercaParametriINI_MAC(w_Term_GAW_ID, "FOLDER", Array_GRP(index).Nome_GRP) & "\"
                                    w_file_Comand = w_file_key & "command.cmd"

                                    If IO.Directory.Exists(w_file_key) Then
                                        Dim w_Comando As String() = w_ReqRisp_proxy.Split(vbLf)
                                        For J = 0 To w_Comando.Count - 1
                                            ' A TIMEOFFSET line stores the text after the keyword
                                            ' as OFFSET_HOUR when it is numeric. Replace is
                                            ' case-sensitive, so only the upper-case keyword
                                            ' leaves a number behind.
                                            If UCase(w_Comando(J)).Contains("TIMEOFFSET") Then
                                                If IsNumeric(w_Comando(J).Replace("TIMEOFFSET", "")) Then
                                                    If Not (Support.GetINIString("TERM_NR", "", w_Term_GAW_ID, "")) = "" Then
                                                        Support.WriteINIString(w_Term_GAW_ID, "OFFSET_HOUR", w_Comando(J).Replace("TIMEOFFSET", ""), "")
                                                    End If
                                                End If
                                            Else
                                                If w_Comando(J) <> "" Then
                                                    ' OFFLINE=1, 2 and 3 set TERM_TYPE to BATCH, ON-LINE
                                                    ' and SEMI-ON-LINE; any other value leaves TERM_TYPE
                                                    ' as it was.
                                                    If UCase(w_Comando(J)).Contains("OFFLINE=") Then
                                                        If Not (Support.GetINIString("TERM_NR", "", w_Term_GAW_ID, "")) = "" Then
                                                            If UCase(w_Comando(J)).Contains("OFFLINE=1") Then
                                                                Support.WriteINIString(w_Term_GAW_ID, "TERM_TYPE", "BATCH", "")
                                                            ElseIf UCase(w_Comando(J)).Contains("OFFLINE=2") Then
                                                                Support.WriteINIString(w_Term_GAW_ID, "TERM_TYPE", "ON-LINE", "")
                                                            ElseIf UCase(w_Comando(J)).Contains("OFFLINE=3") Then
                                                                Support.WriteINIString(w_Term_GAW_ID, "TERM_TYPE", "SEMI-ON-LINE", "")
                                                            End If
                                                        End If
                                                    End If
                                                    ' Holds only the last non-empty line that is not a
                                                    ' time offset. It serves as a flag that the reply
                                                    ' contains real commands.
                                                    w_key = w_Comando(J) & vbCrLf
                                                End If
                                            End If
                                        Next
                                        ' The whole reply, time-offset lines included, is
                                        ' appended. For example "TIMEOFFSET2" LF "OFFLINE=1" sets
                                        ' OFFSET_HOUR to 2 and TERM_TYPE to BATCH, and both lines
                                        ' go into command.cmd.
                                        If w_key.Trim <> "" Then
                                            IO.File.AppendAllText(w_file_Comand, w_ReqRisp_proxy)
                                            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " -  GAW: " & Array_GRP(index).ID_Group & " RICHIESTA CONFIGURAZIONE Nr. " & ID_PUSH & " COMANDI INVIATI " & Replace(w_ReqRisp_proxy, vbCrLf, " - "), Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' The second call repeats the request with parameter "R"; its reply is only
                    ' logged and does not change the result.
                    Support.WriteToEventLog(Array_GRP(index).Nome_GRP & Nr_Terminale & " -  GAW: " & Array_GRP(index).ID_Group & " RICHIESTA CONFIGURAZIONE Nr. " & ID_PUSH & " parametro: (R)", Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)

                    Dim wsGETCONF2 As New Z_PORTAL.getconfGAW.gaws_fgetconfWSService
                    wsGETCONF2.Timeout = 120 * 1000
                    wsGETCONF2.Url = Array_GRP(index).GAW_URL & "gaws_fgetconf"
                    w_ReqRisp_proxy = wsGETCONF2.gaws_fgetconf_Run(Array_GRP(index).UserName, Array_GRP(index).Password, Array_GRP(index).codiceAmbiente, Array_GRP(index).ID_Group, Array_GRP(index).codiceImpianto, Nr_Terminale, ID_PUSH, "R")

                    If Not Left(w_ReqRisp_proxy, 2) = "OK" Then
                        Support.WriteToEventLog(Array_GRP(index).Nome_GRP & Nr_Terminale & " -  GAW: " & Array_GRP(index).ID_Group & " RICHIESTA CONFIGURAZIONE Nr. " & ID_PUSH & " COMANDI INVIATI AL TERMINALE - ERRORE RISPOSTA GAW: " & w_ReqRisp_proxy, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)

                    Else
                        Support.WriteToEventLog(Array_GRP(index).Nome_GRP & Nr_Terminale & " -  GAW: " & Array_GRP(index).ID_Group & " RICHIESTA CONFIGURAZIONE Nr. " & ID_PUSH & " parametro: (R) AVVENUTA CON SUCCESSO", Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                    End If
                    ' Returns True once the "S" call succeeded, whatever the "R" reply was.
                    Return True
                Else
                    Support.WriteToEventLog(Array_GRP(index).Nome_GRP & Nr_Terminale & " -  GAW: " & Array_GRP(index).ID_Group & " RICHIESTA CONFIGURAZIONE Nr. " & ID_PUSH & " parametro: (S) ERRORE RISPOSTA GAW: " & w_ReqRisp_proxy, Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                End If

                Return False
            ElseIf Tipo = 97 Then 'risposta relays

            Else
                ' Only the holiday tables take a parameter: Tipo 3 sends "9999", 4 the current
                ' year and 5 the next year as four digits; other Tipo values send an empty
                ' parameter.
                If Tipo = 3 Then
                    par = "9999"
                End If
                If Tipo = 4 Then
                    par = CStr(Year(Now()))
                End If

                If Tipo = 5 Then
                    par = CStr(Year(Now()) + 1)
                End If

                wsGType.Timeout = 120 * 1000
                wsGType.Url = Array_GRP(index).URL & "usws_fwbgettable"
                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - " & "INVIATO GETTABLE - TABELLA: " & Tabella & IIf(par.Trim <> "", " - PARAMETRO: " & par, ""), Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                Dim getTableResult As String = wsGType.usws_fwbgettable_Run(Array_GRP(index).UserName, Array_GRP(index).Password, Array_GRP(index).codiceAmbiente, Array_GRP(index).ID_Group, Array_GRP(index).codiceImpianto, Tabella, par)
                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - " & "RISPOSTA GETTABLE: " & Replace(getTableResult, vbLf, " "), Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)

                If UCase(Left(getTableResult, 4)) = "TRUE" Then
                    Array_GRP(index).Ricevuti = Nothing
                    Array_GRP(index).Ricevuti = getTableResult.Split(vbLf)
                    ' Tipo 1 writes alarms, 2 writes reasons, 3 to 5 load holidays, 6 and 8 load
                    ' subjects, and 7 and 9 load badges. Any other Tipo leaves result False.
                    Select Case Tipo
                        Case 1
                            result = Crea_File_Allarmi(Nr_Terminale)
                        Case 2
                            result = Crea_File_Causali(Nr_Terminale)
                        Case 3, 4, 5 'feste
                            ' par is converted to the Integer parameter; it is always numeric here
                            ' because only Tipo 3 to 5 reach this case.
                            result = Carica_Festività(par)
                        Case 6
                            result = Carica_Soggetti()
                        Case 7
                            result = Carica_Badge()
                        Case 8
                            result = Carica_Soggetti()
                        Case 9
                            result = Carica_Badge()
                    End Select
                    Return result
                Else
                    Return False
                End If
            End If

            ' Reached only by Tipo 97, which does nothing and returns False.
            Return result

        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - " & "Chiamata_WS " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each line after the header loses its first field, and its remaining pipes become commas,
    ''' e.g. "X|01|ABC|S" becomes "01,ABC,S". The same file, named by OUTPUT_CAUS, is written to
    ''' every folder from Path_Terminali. With only the header the array keeps its single empty
    ''' string, so each file holds one blank line.
    ''' </summary>
    Private Function Crea_File_Causali(ByVal Nr_Terminale As String) As Boolean
        Dim w_file_key As String = RicercaParametriINI("OUTPUT_CAUS", Array_GRP(index).Nome_GRP, True)
        Dim w_causali() As String = Nothing

        ReDim Preserve w_causali(0)
        w_causali(0) = ""

        Try
            For I = 1 To Array_GRP(index).Ricevuti.Count - 1
                ' The upper bound tracks the line count, so the array ends exactly as long as the
                ' data lines.
                ReDim Preserve w_causali(I - 1)
                w_causali(I - 1) = Replace(Right(Array_GRP(index).Ricevuti(I), Len(Array_GRP(index).Ricevuti(I)) - InStr(Array_GRP(index).Ricevuti(I), "|")), "|", ",")
            Next

            Dim w_Array_Terminali As String() = Path_Terminali(Nr_Terminale)

            If Not w_Array_Terminali Is Nothing Then
                For I = 0 To w_Array_Terminali.Count - 1
                    System.IO.File.WriteAllLines(w_Array_Terminali(I) & "\" & w_file_key, w_causali)
                Next
            Else
                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Crea_File_Causali - Nessun percorso valido trovato, file  causali non creato", Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            End If

            Return True
        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Crea_File_Causali " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return False
        End Try
    End Function

    Private Function Crea_File_Allarmi(ByVal Nr_Terminale As String) As Boolean
        ' After the first field is dropped, each alarm must have at least 11 fields; a shorter
        ' line throws, and no file is written for any terminal.
        Dim w_file_key As String = RicercaParametriINI("OUTPUT_ALARM", Array_GRP(index).Nome_GRP, True)
        Dim w_allarmi() As String = Nothing
        Dim w_autori_param() As String

        ReDim Preserve w_allarmi(0)
        w_allarmi(0) = ""

        Try
            For I = 1 To Array_GRP(index).Ricevuti.Count - 1
                ReDim Preserve w_allarmi(I - 1)
                w_allarmi(I - 1) = Replace(Right(Array_GRP(index).Ricevuti(I), Len(Array_GRP(index).Ricevuti(I)) - InStr(Array_GRP(index).Ricevuti(I), "|")), "|", ",")

                w_autori_param = w_allarmi(I - 1).Split(",")
                ' Fields 0, 2 and 1 are written in that order, then eight flags follow. IIf
                ' returns 1 or 0, concatenated as text in the order of fields 9, 3 to 8, and 10,
                ' e.g. "A,B,C,S,N,N,N,N,N,S,N" becomes "A,C,B,11000000".
                w_allarmi(I - 1) = w_autori_param(0) & "," & w_autori_param(2) & "," & w_autori_param(1) & ","

                w_allarmi(I - 1) = w_allarmi(I - 1) &
                            IIf(w_autori_param(9) = "S", 1, 0) &
                            IIf(w_autori_param(3) = "S", 1, 0) &
                            IIf(w_autori_param(4) = "S", 1, 0) &
                            IIf(w_autori_param(5) = "S", 1, 0) &
                            IIf(w_autori_param(6) = "S", 1, 0) &
                            IIf(w_autori_param(7) = "S", 1, 0) &
                            IIf(w_autori_param(8) = "S", 1, 0) &
                            IIf(w_autori_param(10) = "S", 1, 0)
            Next

            Dim w_Array_Terminali As String() = Path_Terminali(Nr_Terminale)

            If Not w_Array_Terminali Is Nothing Then
                For I = 0 To w_Array_Terminali.Count - 1
                    System.IO.File.WriteAllLines(w_Array_Terminali(I) & "\" & w_file_key, w_allarmi)
                Next
            Else
                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Crea_File_Allarmi - Nessun percorso valido trovato, file allarmi non creato", Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            End If

            Return True
        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Crea_File_Allarmi - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The 9999 call clears Feste, and the year-specific calls append to it, so the 9999 table must
    ''' be loaded first. A record is kept only when field 4 is "S", and it is stored as field 0 plus
    ''' the last two characters of field 1, e.g. "AAAA" and "B07" give "AAAA07".
    ''' </summary>
    Private Function Carica_Festività(ByVal anno As Integer) As Boolean
        If anno = 9999 Then
            Array_GRP(index).Feste = Nothing
        End If
        Try
            Dim w_Array_Festa() As String
            For I = 1 To Array_GRP(index).Ricevuti.Count - 1
                'se la festività è valida la memorizzo
                w_Array_Festa = Array_GRP(index).Ricevuti(I).Split("|")

                If w_Array_Festa(4) = "S" Then
                    If Array_GRP(index).Feste Is Nothing Then
                        ReDim Preserve Array_GRP(index).Feste(0)
                    Else
                        ReDim Preserve Array_GRP(index).Feste(Array_GRP(index).Feste.Count)
                    End If
                    Array_GRP(index).Feste(Array_GRP(index).Feste.Count - 1) = w_Array_Festa(0) & Right(w_Array_Festa(1), 2)
                End If
            Next
            Return True
        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Carica_Festività - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes CALENDAR.TXT to every folder from Path_Terminali as one line of six-character entries
    ''' joined by "_". Entries ending "99" are expanded: with bAnno False only they are written,
    ''' once each for the current and the next year; with bAnno True the other entries are copied as
    ''' stored. A Feste of Nothing throws and is only logged.
    ''' </summary>
    Private Sub Crea_File_FESTE(ByVal bAnno As Boolean, ByVal Nr_Terminale As String, ByVal bAnnoCorr As Boolean, ByVal bAnnoSucc As Boolean)
        Dim wfesteStr As String = "CALENDAR.TXT"
        Dim w_feste() As String = Nothing
        Dim w_feste_str As String = ""
        Dim I As Integer
        Dim N As Integer

        Try
            For I = 0 To Array_GRP(index).Feste.Count - 1
                If bAnno Then
                    If Not Right(Array_GRP(index).Feste(I), 2) = "99" Then
                        If w_feste Is Nothing Then
                            ReDim Preserve w_feste(0)
                        Else
                            ReDim Preserve w_feste(w_feste.Count)
                        End If
                        w_feste(w_feste.Count - 1) = Array_GRP(index).Feste(I)
                    Else
                        ' With bAnno True, a "99" entry yields one copy: the current year when
                        ' bAnnoCorr is False, otherwise the next year. If both flags are True, it
                        ' is dropped.
                        If Not bAnnoCorr Or Not bAnnoSucc Then
                            If w_feste Is Nothing Then
                                ReDim Preserve w_feste(0)
                            Else
                                ReDim Preserve w_feste(w_feste.Count)
                            End If
                            w_feste(w_feste.Count - 1) = Left(Array_GRP(index).Feste(I), 4) & _
                                IIf(Not bAnnoCorr, Right(CStr(Year(Now())), 2), Right(CStr(Year(Now()) + 1), 2))
                        End If
                    End If
                Else
                    If Right(Array_GRP(index).Feste(I), 2) = "99" Then
                        If w_feste Is Nothing Then
                            ReDim Preserve w_feste(0)
                        Else
                            ReDim Preserve w_feste(w_feste.Count)
                        End If
                        w_feste(w_feste.Count - 1) = Left(Array_GRP(index).Feste(I), 4) & Right(CStr(Year(Now())), 2)
                        ReDim Preserve w_feste(w_feste.Count)
                        w_feste(w_feste.Count - 1) = Left(Array_GRP(index).Feste(I), 4) & Right(CStr(Year(Now()) + 1), 2)
                    End If
                End If
            Next

            I = 1
            If Not w_feste Is Nothing Then
                For I = 0 To w_feste.Count - 1
                    If w_feste_str <> "" Then
                        w_feste_str = w_feste_str & "_" & w_feste(I)
                    Else
                        w_feste_str = w_feste(I)
                    End If
                Next
            Else
                w_feste_str = "000000"
            End If

            For N = I To 94
                w_feste_str = w_feste_str & "_" & "000000"
            Next

            w_feste_str = w_feste_str & vbCrLf

            Dim arrTerminali As String() = Path_Terminali(Nr_Terminale)

            If Not arrTerminali Is Nothing Then
                For I = 0 To arrTerminali.Count - 1
                    System.IO.File.WriteAllText(arrTerminali(I) & "\" & wfesteStr, w_feste_str)
                Next
            Else
                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Crea_File_Feste - Nessun percorso valido trovato, file feste non creato", Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            End If

        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Crea_File_Feste - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces Soggetti with the reply lines after the header, kept unparsed. A reply with only
    ''' the header leaves Soggetti as Nothing.
    ''' </summary>
    Private Function Carica_Soggetti() As Boolean
        Array_GRP(index).Soggetti = Nothing
        Try
            For n = 1 To Array_GRP(index).Ricevuti.Count - 1
                If Array_GRP(index).Soggetti Is Nothing Then
                    ReDim Preserve Array_GRP(index).Soggetti(0)
                Else
                    'estendi di uno l'array dei risultati
                    ReDim Preserve Array_GRP(index).Soggetti(Array_GRP(index).Soggetti.Count)
                End If
                Array_GRP(index).Soggetti(Array_GRP(index).Soggetti.Count - 1) = Array_GRP(index).Ricevuti(n)
            Next
            Return True
        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Carica_Soggetti - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as Carica_Soggetti, but for Badge; it must run before Crea_File_Anagrafiche, which
    ''' needs both arrays.
    ''' </summary>
    Private Function Carica_Badge() As Boolean
        Array_GRP(index).Badge = Nothing
        Try
            For n = 1 To Array_GRP(index).Ricevuti.Count - 1
                If Array_GRP(index).Badge Is Nothing Then
                    ReDim Preserve Array_GRP(index).Badge(0)
                Else
                    'estendi di uno l'array dei risultati
                    ReDim Preserve Array_GRP(index).Badge(Array_GRP(index).Badge.Count)
                End If
                Array_GRP(index).Badge(Array_GRP(index).Badge.Count - 1) = Array_GRP(index).Ricevuti(n)
            Next
            Return True
        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Carica_Badge - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Joins badges to subjects on fields 0 and 1, trimmed, then appends the lines converted from
    ''' WL_Path. It writes CARDS.TXT, USERS.TXT and command.cmd lines into each folder from
    ''' Path_Anagrafiche. If either array is Nothing, only the WL_Path lines are used.
    ''' </summary>
    Private Sub Crea_File_Anagrafiche(ByVal W_List As String, ByVal User_Port As String, ByVal NR_Terminale As String)
        Dim w_File_Name_Cards As String = "CARDS.TXT"
        Dim w_File_Name_Users As String = "USERS.TXT"
        Dim w_Badge() As String
        Dim w_Array_File_Cards() As String = Nothing, w_Array_File_Users() As String = Nothing
        Dim w_Anagrafiche() As String

        Try
            If Not Array_GRP(index).Badge Is Nothing And Not Array_GRP(index).Soggetti Is Nothing Then
                For I = 0 To Array_GRP(index).Badge.Count - 1
                    For A = 0 To Array_GRP(index).Soggetti.Count - 1
                        w_Badge = Array_GRP(index).Badge(I).Split("|")
                        w_Anagrafiche = Array_GRP(index).Soggetti(A).Split("|")
                        ' The count check covers only fields 0 and 1, but the lines below also
                        ' read badge field 3 and subject fields 2 and 3; a missing one throws, and
                        ' no files are written.
                        If w_Badge.Count >= 2 And w_Anagrafiche.Count >= 2 Then
                            If w_Badge(0).Trim = w_Anagrafiche(0).Trim And w_Badge(1).Trim = w_Anagrafiche(1).Trim Then
                                If w_Array_File_Cards Is Nothing Then
                                    ReDim Preserve w_Array_File_Cards(0)
                                Else
                                    ReDim Preserve w_Array_File_Cards(w_Array_File_Cards.Count)
                                End If

                                ' The card code is badge field 3, zero-padded to 16 characters.
                                ' The user number is the badge's position plus one, padded to 10,
                                ' e.g. index 4 gives "0000000005"; USERS.TXT uses the same number
                                ' so the two files match.
                                w_Array_File_Cards(w_Array_File_Cards.Count - 1) = "0_" & Right(New String("0", 16) & w_Badge(3), 16) & "_0000000000_" & Right(New String("0", 10) & I + 1, 10) & "_0000000000_0000000000_1_00"

                                If w_Array_File_Users Is Nothing Then
                                    ReDim Preserve w_Array_File_Users(0)
                                Else
                                    ReDim Preserve w_Array_File_Users(w_Array_File_Users.Count)
                                End If
                                ' The name is subject fields 2 and 3 with a space between, padded
                                ' or cut to exactly 20 characters.
                                w_Array_File_Users(w_Array_File_Users.Count - 1) = Right(New String("0", 10) & I + 1, 10) & "_0000_" & Left(w_Anagrafiche(2) & " " & w_Anagrafiche(3) & New String(" ", 20), 20) & "_0000000000_0000000000_1_0_0000000000"
                            End If
                        End If
                    Next
                Next
            End If
            ' ByRef lets the converter append its lines after the matched badges.
            Converti_File_Anagrafiche_FILE(Array_GRP(index).WL_Path, w_Array_File_Cards, w_Array_File_Users, Array_GRP(index).WL_TERM_Type)
            ' WriteAllLines needs an array, so an empty result becomes a single empty line.
            If w_Array_File_Cards Is Nothing Then
                ReDim Preserve w_Array_File_Cards(0)
                w_Array_File_Cards(0) = ""
            End If
            If w_Array_File_Users Is Nothing Then
                ReDim Preserve w_Array_File_Users(0)
                w_Array_File_Users(0) = ""
            End If
            Dim w_Array_Anag As String() = Path_Anagrafiche(W_List, User_Port, NR_Terminale)

            If Not w_Array_Anag Is Nothing Then
                For I = 0 To w_Array_Anag.Count - 1
                    System.IO.File.WriteAllLines(w_Array_Anag(I) & w_File_Name_Cards, w_Array_File_Cards)
                    System.IO.File.WriteAllLines(w_Array_Anag(I) & w_File_Name_Users, w_Array_File_Users)
                    ' The command paths already end with a backslash. Each folder gets the enable
                    ' line, and then either a card-range line when W_List is not "Y" or a line
                    ' deleting CARDRNGE.TXT.
                    System.IO.File.AppendAllText(w_Array_Anag(I) & "command.cmd", "SETPAR [AccessControl]" & vbTab & vbTab & "Enabled=1" & vbCrLf)
                    If Not W_List = "Y" Then
                        System.IO.File.AppendAllText(w_Array_Anag(I) & "command.cmd", "RM 0000000001 CARDRNGE 0000000001_0000000000000001_9999999999999999_0000000000_0001010000_9912312359_1" & vbCrLf)
                    Else
                        System.IO.File.AppendAllText(w_Array_Anag(I) & "command.cmd", "DEL CARDRNGE.TXT" & vbCrLf)
                    End If
                Next
            Else
                Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Crea_File_Anagrafiche - Nessun percorso valido trovato, file anagrafiche non creato", Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            End If

        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Crea_File_Anagrafiche - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Lista_Term entries end in "W|U", so the last three characters are compared with W_List &amp;
    ''' "|" &amp; User_Port; this only matches single-character values.
    ''' </summary>
    Private Function Cerca_Parametro_Terminali(ByVal W_List As String, ByVal User_Port As String) As Boolean
        Try
            If Array_GRP(index).Lista_Term Is Nothing Then
                Return False
            End If
            For I = 0 To Array_GRP(index).Lista_Term.Count - 1
                If Right(Array_GRP(index).Lista_Term(I), 3) = W_List & "|" & User_Port Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Cerca_Parametro_Terminali - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects the folders of terminals whose last three characters match W_List and User_Port and
    ''' whose padded TERM_NR equals NR_Terminale ("0000" matches any). When every entry passes both
    ''' checks, the list is replaced by the group's Path alone. With two matching terminals out of
    ''' two it returns {Path}; with one out of two it returns that terminal's folder; with none it
    ''' returns Nothing.
    ''' </summary>
    Private Function Path_Anagrafiche(ByVal W_List As String, ByVal User_Port As String, ByVal NR_Terminale As String) As String()
        Dim w_Array_Path() As String = Nothing
        Dim w_controllo_Term As Boolean = True
        Try
            ' An empty but non-Nothing list skips the loop, so the flag stays True and the group's
            ' Path is returned.
            If Array_GRP(index).Lista_Term Is Nothing Then Return Nothing
            For I = 0 To Array_GRP(index).Lista_Term.Count - 1
                If Right(Array_GRP(index).Lista_Term(I), 3) = W_List & "|" & User_Port Then
                    If Right("0000" & RicercaParametriINI_MAC(Left(Array_GRP(index).Lista_Term(I), InStr(Array_GRP(index).Lista_Term(I), "|") - 1), "TERM_NR", Array_GRP(index).Nome_GRP), 4) = NR_Terminale Or NR_Terminale = "0000" Then
                        If w_Array_Path Is Nothing Then
                            ReDim Preserve w_Array_Path(0)
                        Else
                            ReDim Preserve w_Array_Path(w_Array_Path.Count)
                        End If
                        w_Array_Path(w_Array_Path.Count - 1) = RicercaParametriINI_MAC(Left(Array_GRP(index).Lista_Term(I), InStr(Array_GRP(index).Lista_Term(I), "|") - 1), "OUTPUT_PATH", Array_GRP(index).Nome_GRP) & RicercaParametriINI_MAC(Left(Array_GRP(index).Lista_Term(I), InStr(Array_GRP(index).Lista_Term(I), "|") - 1), "FOLDER", Array_GRP(index).Nome_GRP) & "\"
                    Else
                        w_controllo_Term = False
                    End If
                Else
                    w_controllo_Term = False
                End If
            Next

            If w_controllo_Term Then
                w_Array_Path = Nothing
                ReDim Preserve w_Array_Path(0)
                w_Array_Path(0) = Array_GRP(index).Path
            End If

            Return w_Array_Path
        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Path_Anagrafiche - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like Path_Anagrafiche with the W_List and User_Port filter left out. When every
    ''' terminal matches, as with "0000", the files go only to the group's Path, not to each
    ''' terminal's folder.
    ''' </summary>
    Private Function Path_Terminali(ByVal NR_Terminale As String) As String()
        Dim w_Array_Path() As String = Nothing
        Dim w_controllo_Term As Boolean = True
        Try
            If Array_GRP(index).Lista_Term Is Nothing Then Return Nothing
            For I = 0 To Array_GRP(index).Lista_Term.Count - 1
                If Right("0000" & RicercaParametriINI_MAC(Left(Array_GRP(index).Lista_Term(I), InStr(Array_GRP(index).Lista_Term(I), "|") - 1), "TERM_NR", Array_GRP(index).Nome_GRP), 4) = NR_Terminale Or NR_Terminale = "0000" Then
                    If w_Array_Path Is Nothing Then
                        ReDim Preserve w_Array_Path(0)
                    Else
                        ReDim Preserve w_Array_Path(w_Array_Path.Count)
                    End If
                    w_Array_Path(w_Array_Path.Count - 1) = RicercaParametriINI_MAC(Left(Array_GRP(index).Lista_Term(I), InStr(Array_GRP(index).Lista_Term(I), "|") - 1), "OUTPUT_PATH", Array_GRP(index).Nome_GRP) & RicercaParametriINI_MAC(Left(Array_GRP(index).Lista_Term(I), InStr(Array_GRP(index).Lista_Term(I), "|") - 1), "FOLDER", Array_GRP(index).Nome_GRP) & "\"
                Else
                    w_controllo_Term = False
                End If
            Next

            If w_controllo_Term Then
                w_Array_Path = Nothing
                ReDim Preserve w_Array_Path(0)
                w_Array_Path(0) = Array_GRP(index).Path
            End If

            Return w_Array_Path
        Catch ex As Exception
            Support.WriteToEventLog(Array_GRP(index).Nome_GRP & " - Path_Terminali - " & ex.Message, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the file at input and appends one card line and one user line for each usable line,
    ''' using the same layouts as Crea_File_Anagrafiche. A missing file adds nothing. Here the user
    ''' number is the line's own code, not a position.
    ''' </summary>
    Public Sub Converti_File_Anagrafiche_FILE(ByVal input As String, ByRef file_cards() As String, ByRef file_Users() As String, ByVal Term_Model As String)
        Dim codice As String
        Dim i As Integer
        Dim desc_app As String
        Dim w_campi() As String
        Dim w_prima_riga, w_seconda_riga As String
        Dim w_tmp_file_users As String = ""
        Dim w_tmp_file_cards As String = ""
        Dim w_riga_input() As String
        Dim x As Integer
        Dim w_array_users() As String
        Dim w_array_cards() As String
        Try
            If System.IO.File.Exists(input) Then
                w_riga_input = IO.File.ReadAllLines(input)
                w_prima_riga = ""
                w_seconda_riga = ""
                w_tmp_file_cards = ""
                Dim num_z As String = ""
                w_tmp_file_users = ""
                For I = 0 To w_riga_input.Count - 1
                    'file cards
                    '|CODFISSO|CODATTIVO|
                    w_prima_riga = ""
                    w_seconda_riga = ""
                    desc_app = ""
                    If w_riga_input(I).Contains(",") Then
                        w_campi = w_riga_input(I).Split(",")
                        For X = 0 To w_campi.Count - 1
                            ' With six or more comma fields, a line is converted only when field 5
                            ' begins with "00". Field 2 is the code and field 3 the description.
                            If w_campi.Count >= 5 Then
                                If Left(w_campi(5), 2) = "00" Then
                                    If X = 2 Then
                                        ' The code is padded to 10 characters for the user number
                                        ' and to 16 for the card code, e.g. "123" gives
                                        ' "0000000123".
                                        num_z = Right(New String("0", 10) & w_campi(X), 10)
                                        w_seconda_riga = num_z
                                        w_prima_riga = "0_" & Right(New String("0", 16) & w_campi(X), 16) & "_0000000000_" & num_z & "_0000000000_0000000000_1_00"
                                    ElseIf X = 3 Then
                                        desc_app = w_campi(X)
                                        desc_app = Replace(desc_app, "�", "e'")
                                        w_seconda_riga = w_seconda_riga & "_" & "0000" & "_" & Left(desc_app & New String(" ", 20), 20) & "_0000000000_0000000000_1_0_0000000000"
                                    End If
                                End If
                            Else
                                If X = 2 Then
                                    num_z = Right(New String("0", 10) & w_campi(X), 10)
                                    w_seconda_riga = num_z
                                    w_prima_riga = "0_" & Right(New String("0", 16) & w_campi(X), 16) & "_0000000000_" & num_z & "_0000000000_0000000000_1_00"
                                ElseIf X = 3 Then
                                    desc_app = w_campi(X)
                                    desc_app = Replace(desc_app, "�", "e'")
                                    w_seconda_riga = w_seconda_riga & "_" & "0000" & "_" & Left(desc_app & New String(" ", 20), 20) & "_0000000000_0000000000_1_0_0000000000"
                                End If
                            End If
                        Next
                    Else
                        ' For T-CONF lines split on spaces, word 1 is the code and word 2 the
                        ' name. Word 3 is appended to the name only when it is not numeric.
                        If Term_Model = "T-CONF" Then
                            Dim w_codice As String = ""
                            Dim w_nome As String = ""

                            If w_riga_input(I).Contains(" ") Then
                                w_campi = w_riga_input(I).Split(" ")
                                For J = 0 To w_campi.Count - 1

                                    If J = 1 Then
                                        w_codice = w_campi(J)
                                    End If

                                    If J = 2 Then
                                        w_nome = Trim(w_campi(J))
                                    End If
                                    If J = 3 And IsNumeric(Trim(w_campi(J))) = False Then
                                        w_nome = w_nome & " " & Trim(w_campi(J))
                                    End If
                                Next
                                w_nome = Replace(w_nome, "�", "e'")
                                num_z = Right(New String("0", 10) & w_codice, 10)
                                w_seconda_riga = num_z
                                w_prima_riga = "0_" & Right(New String("0", 16) & w_codice, 16) & "_0000000000_" & num_z & "_0000000000_0000000000_1_00"
                                w_seconda_riga = w_seconda_riga & "_" & "0000" & "_" & Left(w_nome & New String(" ", 20), 20) & "_0000000000_0000000000_1_0_0000000000"

                            End If
                        Else
                            If w_riga_input(I).Contains(" ") Then
                                ' For other models the first word is the code and the rest is the
                                ' description, leading space included, e.g. "123 ABC" gives code
                                ' "123" and description " ABC" before padding to 20.
                                codice = Left(w_riga_input(I), InStr(w_riga_input(I), " ") - 1)
                                desc_app = Right(w_riga_input(I), Len(w_riga_input(I)) - (InStr(w_riga_input(I), " ") - 1))
                                num_z = Right(New String("0", 10) & codice, 10)
                                w_seconda_riga = num_z
                                desc_app = Replace(desc_app, "�", "e'")
                                w_prima_riga = "0_" & Right(New String("0", 16) & codice, 16) & "_0000000000_" & num_z & "_0000000000_0000000000_1_00"
                                w_seconda_riga = w_seconda_riga & "_" & "0000" & "_" & Left(desc_app & New String(" ", 20), 20) & "_0000000000_0000000000_1_0_0000000000"
                            End If

                        End If
                    End If

                    ' A line is kept only when both the card and the user row were built.
                    If w_prima_riga <> "" And w_seconda_riga <> "" Then
                        w_tmp_file_cards = w_tmp_file_cards & w_prima_riga & vbCrLf
                        w_tmp_file_users = w_tmp_file_users & w_seconda_riga & vbCrLf
                    End If

                    'file users
                    ' |COD|DESCRIZIONE|
                Next

                ' Rows are joined with CRLF and then split on CR; Trim removes the leftover LF,
                ' and empty pieces are skipped.
                If Not w_tmp_file_cards = "" And Not w_tmp_file_users = "" Then
                    w_array_cards = w_tmp_file_cards.Split(vbCr)
                    w_array_users = w_tmp_file_users.Split(vbCr)
                    For J = 0 To w_array_cards.Count - 1
                        'Exclude null and empty entries:
                        If Not w_array_cards(J).Trim = "" Then
                            If file_cards Is Nothing Then
                                ReDim Preserve file_cards(0)
                            Else
                                ReDim Preserve file_cards(file_cards.Count)
                            End If
                            file_cards(file_cards.Count - 1) = w_array_cards(J).Trim
                        End If
                    Next
                    For Y = 0 To w_array_users.Count - 1
                        'Exclude null and empty entries:
                        If Not w_array_users(Y).Trim = "" Then
                            If file_Users Is Nothing Then
                                ReDim Preserve file_Users(0)
                            Else
                                ReDim Preserve file_Users(file_Users.Count)
                            End If
                            file_Users(file_Users.Count - 1) = w_array_users(Y).Trim
                        End If
                    Next
                End If
            End If

        Catch
            ' The catch uses Err.Description, so the log line carries no group name, and arrays
            ' filled so far stay as they are.
            Support.WriteToEventLog(Err.Description, Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
        End Try
    End Sub


End Class
