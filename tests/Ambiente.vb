' Shared set-up of the tests: the portal stand-in in this process on a free port of this machine, a
' temporary folder, and the Z-GATE.ini where the program looks for it (beside the test assembly).
<SetUpFixture>
Public Class Ambiente
    ''' <summary>
    ''' Set once in Avvia. Radice is the run's temporary root, DatiStub is PortalStub's data folder
    ''' and Portale is the base URL the groups are pointed at.
    ''' </summary>
    Public Shared Radice, DatiStub, Portale As String
    ''' <summary>
    ''' BaseDirectory ends with a separator, so GetDirectoryName drops only that separator and
    ''' yields the test assembly's folder itself.
    ''' </summary>
    Public Shared ReadOnly Cartella_Programma As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory)
    Public Shared ReadOnly INI As String = Path.Combine(Cartella_Programma, "Z-GATE.ini")
    ''' <summary>
    ''' The one program instance whose non-public methods Chiama invokes.
    ''' </summary>
    Public Shared Servizio As ZPORTAL

    ''' <summary>
    ''' As a SetUpFixture, this runs once before every test under it. The static state it sets is
    ''' shared by all of them.
    ''' </summary>
    <OneTimeSetUp>
    Public Sub Avvia()
        ' A new GUID folder per run keeps stub data from earlier runs out of the assertions.
        Radice = Path.Combine(Path.GetTempPath(), "zportal-tests-" & Guid.NewGuid().ToString("N"))
        DatiStub = Path.Combine(Radice, "stub")
        Directory.CreateDirectory(Path.Combine(DatiStub, "tables"))
        ' demo|secret is the only pair PortalStub accepts. Gruppo writes that user and that
        ' password, so calls with other credentials get FALSE or KO.
        File.WriteAllText(Path.Combine(DatiStub, "users.txt"), "demo|secret" & vbLf)
        ' Port 0 makes the OS pick a free loopback port. The listener is stopped at once so
        ' PortalStub can bind that port.
        Dim Libera As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Libera.Start()
        Dim Porta As Integer = CType(Libera.LocalEndpoint, Net.IPEndPoint).Port
        Libera.Stop()
        ' PortalStub's Main loops forever. A background thread lets the test process exit without
        ' stopping it.
        Dim Stub As New Threading.Thread(Sub() PortalStub.PortalStub.Main({"http://127.0.0.1:" & Porta & "/", DatiStub}))
        Stub.IsBackground = True
        Stub.Start()
        ' The HttpListener prefix is the bare root, so both /zportal and /zportal/gaw reach the
        ' same PortalStub.
        Portale = "http://127.0.0.1:" & Porta & "/zportal"
        Servizio = New ZPORTAL
        ' Gives the listener time to start before the first test calls it.
        Threading.Thread.Sleep(500)
    End Sub

    ' Writes Z-GATE.ini with GLOBAL, group GRP1 (mode, extra keys) and terminal AA:01 (folder T1), in a
    ' new folder; Array_GRP(1) is then filled by the program's Popola_Elementi_Thread_WS.
    Public Shared Function Gruppo(ByVal Modo As String, Optional ByVal Extra As String = "", Optional ByVal Terminale As String = "") As String
        ' A fresh UID gives each group a new ID_Group, and so a new PortalStub folder without
        ' earlier registered.txt, commands or configurations.
        Dim Uid As String = "U" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Ends with "/" because callers append "GRP1/", "T1/" and file names directly.
        Dim Base As String = Path.Combine(Radice, Uid) & "/"
        Directory.CreateDirectory(Base & "T1/LOG")
        ' Extra and Terminale are spliced in as single lines. Callers join several keys with
        ' vbCrLf, and an empty value only adds a blank line.
        File.WriteAllText(INI, String.Join(vbCrLf, {"[GLOBAL]", "UID=" & Uid, "LOG_LEVEL=1", "Z-PORTAL_URL=" & Portale, "Z-PORTAL_USER=demo",
            "Z-PORTAL_AMBIENTE=ENV", "Z-PORTAL_IMP=IMP", "Z-PORTAL_KEEP_ALIVE=1", "Z-PORTAL_TIME=1",
            "OUTPUT_ALARM=ALARMS.TXT", "OUTPUT_CAUS=REASONS.TXT", "", "[GRP1]", "GROUP_NR=1", "GROUP_PATH=" & Base & "GRP1/", "OUTPUT_PATH=" & Base,
            "Z-PORTAL_ENABLED=Y", "Z-PORTAL_MODE=" & Modo, "Z-PORTAL_PWD=secret", "Z-PORTAL_FILENAME=TIMB.TXT", Extra, "",
            "[AA:01]", "GROUP=GRP1", "TERM_NR=0001", "NAME=Entrance", "FOLDER=T1", "WHITE_LIST=N", "USERS_PORTAL=Y", Terminale}))
        ' Indices 0 and 1 exist, and only index 1 is used as the group.
        ZPORTAL.Array_GRP = New ZPORTAL.GRUPPI(1) {}
        ZPORTAL.Array_GRP(1).Nome_GRP = "GRP1"
        ZPORTAL.Array_GRP(1).Abilitazione = Modo
        Support.Popola_Elementi_Thread_WS(1)
        Return Base
    End Function

    ' The stand-in's folder for the group written by Gruppo.
    Public Shared Function Stub_Gruppo() As String
        ' Mirrors PortalStub's own folder rule for a group: ID_Group with "|" turned into "_".
        Return Path.Combine(DatiStub, ZPORTAL.Array_GRP(1).ID_Group.Replace("|", "_"))
    End Function

    ''' <summary>
    ''' Finds a non-public instance method by name and runs it on Servizio. An exception thrown
    ''' inside arrives wrapped in a TargetInvocationException.
    ''' </summary>
    Public Shared Function Chiama(ByVal Nome As String, ByVal ParamArray Argomenti() As Object) As Object
        Return GetType(ZPORTAL).GetMethod(Nome, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Servizio, Argomenti)
    End Function

    ''' <summary>
    ''' Polls up to 100 times at 200 ms, about 20 s in all. It returns as soon as the condition
    ''' holds.
    ''' </summary>
    Public Shared Function Attendi(ByVal Condizione As Func(Of Boolean)) As Boolean
        For i = 1 To 100
            If Condizione() Then Return True
            Threading.Thread.Sleep(200)
        Next
        Return False
    End Function

    ' A small HTTP server on a free port of this machine that answers with the stand-in's Rispondi: over TLS
    ' with the self-signed certificate selfsigned.pfx, or as a proxy that wants the credentials pu:pp.
    Public Shared Function Server(ByVal TLS As Boolean) As Integer
        Dim Ascolto As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Ascolto.Start()
        Dim Servi = Sub(Flusso As Stream)
                        If TLS Then
                            Dim Ssl As New Net.Security.SslStream(Flusso)
                            Ssl.AuthenticateAsServer(New Security.Cryptography.X509Certificates.X509Certificate2(Path.Combine(Cartella_Programma, "selfsigned.pfx"), "test"))
                            Flusso = Ssl
                        End If
                        Dim Testa As String = ""
                        ' Reads the request head one byte at a time until the blank line, so no
                        ' body bytes are consumed early.
                        Do Until Testa.EndsWith(vbCrLf & vbCrLf)
                            Testa &= Chr(Flusso.ReadByte())
                        Loop
                        ' VB array bounds are inclusive. An upper bound of Content-Length minus
                        ' one gives exactly Content-Length bytes, for example 0..511 for 512.
                        Dim Corpo(CInt(Text.RegularExpressions.Regex.Match(Testa, "Content-Length: (\d+)").Groups(1).Value) - 1) As Byte
                        Dim Letti As Integer = 0
                        Do While Letti < Corpo.Length
                            ' Read may return fewer bytes than asked, so it loops until the body
                            ' is full.
                            Letti += Flusso.Read(Corpo, Letti, Corpo.Length - Letti)
                        Loop
                        Dim Risposta As Byte() = {}
                        Dim Stato As String = "407 Proxy Authentication Required" & vbCrLf & "Proxy-Authenticate: Basic realm=""p"""
                        ' Over TLS every request is answered. As a proxy, only a request carrying
                        ' that exact Basic Proxy-Authorization header gets PortalStub's reply. Any
                        ' other gets the 407 with an empty body, which makes the client retry with
                        ' credentials.
                        If TLS OrElse Testa.Contains("Proxy-Authorization: Basic cHU6cHA=") Then
                            Risposta = Text.Encoding.UTF8.GetBytes(PortalStub.PortalStub.Rispondi(Text.Encoding.UTF8.GetString(Corpo)))
                            Stato = "200 OK" & vbCrLf & "Content-Type: text/xml; charset=utf-8"
                        End If
                        ' Connection: close matches the stream being closed after this single
                        ' response.
                        Dim Intestazione As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & Stato & vbCrLf & "Content-Length: " & Risposta.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                        Flusso.Write(Intestazione.Concat(Risposta).ToArray(), 0, Intestazione.Length + Risposta.Length)
                        Flusso.Close()
                    End Sub
        ' The accept loop never ends. Each client is served on its own task, so a slow TLS
        ' handshake doesn't block the others.
        Threading.Tasks.Task.Run(Sub()
                     Do
                         Dim Cliente As Net.Sockets.TcpClient = Ascolto.AcceptTcpClient()
                         Threading.Tasks.Task.Run(Sub() Servi(Cliente.GetStream()))
                     Loop
                 End Sub)
        Return CType(Ascolto.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    ' Runs a worker on its own thread until Fatto holds (or 20 s), then ends its loop with Ferma.
    Public Shared Function Lavora(ByVal Lavoro As Threading.ThreadStart, ByVal Fatto As Func(Of Boolean), ByVal Ferma As Action) As Boolean
        ' Ferma must make the worker leave its loop, or Join blocks forever. The result is the
        ' Attendi outcome taken before Ferma runs.
        Dim Filo As New Threading.Thread(Lavoro)
        Filo.Start()
        Dim Esito As Boolean = Ambiente.Attendi(Fatto)
        Ferma()
        Filo.Join()
        Return Esito
    End Function

    ''' <summary>
    ''' Returns an empty string for a missing file, so Contains checks fail instead of throwing.
    ''' </summary>
    Public Shared Function Leggi(ByVal Percorso As String) As String
        Return If(File.Exists(Percorso), File.ReadAllText(Percorso), "")
    End Function
End Class
