' STAND-IN, not the real portal: a small replacement of the portal and GAW SOAP web services for
' running Z-PORTAL on a machine that can't reach them. It listens with HttpListener and answers each
' operation the service calls from the files of its data folder (see README.md):
'   users.txt                 user|password lines; any other pair gets FALSE (KO on GAW operations)
'   tables\<NAME>.txt         pipe-separated rows served by usws_fwbgettable
'   <group>\commands.txt      command lines handed out, once, on the next keep-alive
'   <group>\conf_<term>.txt   configuration handed out by gaws_fgetconf S
' where <group> is the group's UID|GROUP_NR with "|" turned into "_". What it receives (keep-alive
' status, acknowledgements, transaction files, registrations) is stored under <group>\, punch files under punches\.
Public Module PortalStub
    Dim Dati As String

    Sub Main(ByVal args() As String)
        Dim Prefisso As String = If(args.Length > 0, args(0), "http://127.0.0.1:8085/")
        Dati = If(args.Length > 1, args(1), "stub-data")
        Directory.CreateDirectory(Dati)
        Dim Ascolto As New System.Net.HttpListener
        Ascolto.Prefixes.Add(Prefisso)
        Ascolto.Start()
        Console.WriteLine("Portal stand-in on " & Prefisso & ", data in " & Path.GetFullPath(Dati))
        Do
            Dim Contesto As System.Net.HttpListenerContext = Ascolto.GetContext()
            Try
                Dim Risposta As Byte() = System.Text.Encoding.UTF8.GetBytes(Rispondi(New StreamReader(Contesto.Request.InputStream).ReadToEnd()))
                Contesto.Response.ContentType = "text/xml; charset=utf-8"
                Contesto.Response.OutputStream.Write(Risposta, 0, Risposta.Length)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Contesto.Response.StatusCode = 500
            End Try
            Contesto.Response.Close()
        Loop
    End Sub

    ' Answers one SOAP request with the envelope and <return> element the service parses.
    Function Rispondi(ByVal Richiesta As String) As String
        Dim Corpo As XElement = XDocument.Parse(Richiesta).Descendants().First(Function(x) x.Name.LocalName = "Body").Elements().First()
        Dim Par = Function(Nome As String) If(Corpo.Elements().FirstOrDefault(Function(x) x.Name.LocalName = Nome)?.Value, "")
        Dim Operazione As String = Corpo.Name.LocalName.Replace("_Run", "")
        Console.WriteLine(Now.ToString("HH:mm:ss") & " " & Operazione & " " & Par("pANMACTER"))
        Dim Esito As String = Esegui(Operazione, Par)
        Dim Ns As XNamespace = Corpo.Name.Namespace
        Dim Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Return New XDocument(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName),
            New XElement(Soap + "Body", New XElement(Ns + (Corpo.Name.LocalName & "Response"), New XElement(Ns + "return", Esito))))).ToString(SaveOptions.DisableFormatting)
    End Function

    Function Esegui(ByVal Operazione As String, ByVal Par As Func(Of String, String)) As String
        Dim GAW As Boolean = Operazione.StartsWith("gaws_")
        Dim Utenti As String = Path.Combine(Dati, "users.txt")
        If Not File.Exists(Utenti) OrElse Not File.ReadAllLines(Utenti).Contains(Par("m_UserName") & "|" & Par("m_Password")) Then
            Return If(GAW, "KO|WRONG USER OR PASSWORD", "FALSE|WRONG USER OR PASSWORD")
        End If
        Dim Gruppo As String = Path.Combine(Dati, Par("pANMACTER").Replace("|", "_"))
        Directory.CreateDirectory(Gruppo)
        Dim Registra = Sub(Nome As String, Testo As String) File.AppendAllText(Path.Combine(Gruppo, Nome), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Testo & vbLf)
        Select Case Operazione
            Case "usws_fwbkeepalive"
                Registra("status.txt", Par("pStatusInfo"))
                For Each Ack As String In Par("pAckMessages").Split("|"c).Where(Function(a) a <> "")
                    Registra("acks.txt", Ack)
                Next
                Dim Coda As String = Path.Combine(Gruppo, "commands.txt")
                Dim Comandi As String() = {}
                If File.Exists(Coda) Then
                    Comandi = File.ReadAllLines(Coda).Where(Function(r) r.Trim <> "").ToArray()
                    File.Delete(Coda)
                End If
                Return String.Join(vbLf, {"TRUE"}.Concat(Comandi))
            Case "usws_fwbgettable"
                Dim Tabella As String = Path.Combine(Dati, "tables", Par("pTableName") & ".txt")
                If Not File.Exists(Tabella) Then Return "FALSE|UNKNOWN TABLE " & Par("pTableName")
                ' A parameter (the holidays' year) keeps the rows whose second field equals it.
                Dim Righe = File.ReadAllLines(Tabella).Where(Function(r) r.Trim <> "" AndAlso (Par("pInfo") = "" OrElse r.Split("|"c).ElementAtOrDefault(1) = Par("pInfo")))
                Return String.Join(vbLf, {"TRUE"}.Concat(Righe))
            Case "usws_fwbregisterterminal"
                If File.Exists(Path.Combine(Gruppo, "registered.txt")) Then Return "FALSE|ALREADY REGISTERED"
                Registra("registered.txt", Par("pIDSYSTEM") & " " & Par("pDESCRIPTION"))
                Return "TRUE"
            Case "usws_fwbgetfederatedapplicationinfo"
                Return "TRUE" & vbLf & "GAW|/gaw/"
            Case "usws_fwbterminals"
                Directory.CreateDirectory(Path.Combine(Gruppo, "punches"))
                File.WriteAllText(Path.Combine(Gruppo, "punches", Now.ToString("yyyyMMddHHmmssfff") & "_" & Par("nomeFile")), Par("file"))
                Return "TRUE"
            Case "gaws_ftransbatch"
                Directory.CreateDirectory(Path.Combine(Gruppo, "transactions"))
                File.WriteAllText(Path.Combine(Gruppo, "transactions", Par("pFileName")), Par("pTransactions"))
                Return "OK"
            Case "gaws_fregisterterminal"
                Registra("gaw_register.txt", Par("pRegisterInfo").Replace(vbLf, " ").Trim)
                If Par("pRegisterInfo") = "DELETE" Then
                    File.Delete(Path.Combine(Gruppo, "gaw_terminals.txt"))
                Else
                    File.WriteAllText(Path.Combine(Gruppo, "gaw_terminals.txt"), Par("pRegisterInfo").Trim(vbLf(0)))
                End If
                Return "OK"
            Case "gaws_fgetconf"
                Dim Conf As String = Path.Combine(Gruppo, "conf_" & Par("pIDTERM") & ".txt")
                Select Case Par("pANCHECK")
                    Case "S"
                        If Not File.Exists(Conf) Then Return "KO|NO CONFIGURATION FOR " & Par("pIDTERM")
                        Return File.ReadAllText(Conf).Replace(vbCr, "")
                    Case "R"
                        Registra("conf_done.txt", Par("pIDTERM") & " " & Par("pIDPUSH"))
                        File.Delete(Conf)
                    Case Else
                        Registra("conf_requests.txt", Par("pIDTERM") & " " & Par("pIDPUSH"))
                End Select
                Return "OK"
        End Select
        Return "FALSE|UNKNOWN OPERATION " & Operazione
    End Function
End Module
