''' <summary>
''' Tests the GAW path against PortalStub: getting the GAW address from the portal and storing it,
''' registering a terminal, and the same calls over TLS with a self-signed certificate. Each test
''' builds its group with Ambiente.Gruppo. Long-running workers go through Ambiente.Lavora, whose
''' stop action clears the flag that keeps the worker's loop alive. Shared statics such as
''' SSL_DISABLED are put back after use.
''' </summary>
Public Class GawTests
    <Test>
    Public Sub The_GAW_address_is_asked_to_the_portal_and_kept_in_the_INI()
        Ambiente.Gruppo("A")
        Call New GetURLGAW(1).GET_URL_GAW()
        Assert.That(Support.GetINIString("Z-PORTAL_GAW_URL", "", "GRP1"), [Is].EqualTo(Ambiente.Portale & "/gaw/"))
        Assert.That(ZPORTAL.Array_GRP(1).GAW_URL, [Is].EqualTo(Ambiente.Portale & "/gaw/servlet/"))
        Assert.That(ZPORTAL.Array_GRP(1).GAW_Ottenuto_URL)
    End Sub

    <Test>
    Public Sub Terminal_registration_on_GAW_turns_NEW_CONF_from_Y_to_R()
        ' Extra gives the group a fixed GAW URL with NO_GAW_URL=Y. Terminale sets NEW_CONF=Y,
        ' IP_ADD and TERM_TYPE on AA:01.
        Ambiente.Gruppo("A", "NO_GAW_URL=Y" & vbCrLf & "Z-PORTAL_GAW_URL=" & Ambiente.Portale & "/gaw", "NEW_CONF=Y" & vbCrLf & "IP_ADD=10.0.0.5" & vbCrLf & "TERM_TYPE=BATCH")
        ' A password with XML's special characters.
        File.AppendAllText(Path.Combine(Ambiente.DatiStub, "users.txt"), "demo|p&w<1" & vbLf)
        ' A password with "&" and "<" checks that the request carries it escaped, since PortalStub
        ' must match it literally against users.txt.
        ZPORTAL.Array_GRP(1).Password = "p&w<1"
        Ambiente.Chiama("CheckOnline", 1, "AA:01")
        Ambiente.Chiama("Resetta_inviati", 1)
        ZPORTAL.FUSO = "+0100"
        ZPORTAL.Array_GRP(1).Thread_GAW = True
        Assert.That(Ambiente.Lavora(AddressOf New RegisterGAW(1).Register, Function() Support.GetINIString("NEW_CONF", "", "AA:01") = "R", Sub() ZPORTAL.Array_GRP(1).Thread_GAW = False))
        ' The registered line follows TERM_NR, the MAC section, IP_ADD, NAME and, at the end,
        ' FUSO.
        Assert.That(File.ReadAllText(Path.Combine(Ambiente.Stub_Gruppo(), "gaw_terminals.txt")), [Is].EqualTo("0001|AA:01|10.0.0.5|Entrance|OF|O|+0100"))
    End Sub

    <Test>
    Public Sub With_SSL_DISABLED_the_calls_take_a_self_signed_certificate()
        Dim Tls As String = "https://127.0.0.1:" & Ambiente.Server(True) & "/zportal"
        Ambiente.Gruppo("A", "Z-PORTAL_URL=" & Tls)
        ZPORTAL.SSL_DISABLED = "Y"
        Try
            Assert.That(Ambiente.Chiama("Registra_Gruppo_Zportal", 1), [Is].EqualTo("Y"))
            ' The stop action switches the group to mode W, which is what ends this worker here.
            Assert.That(Ambiente.Lavora(AddressOf New GetURLGAW(1).GET_URL_GAW, Function() ZPORTAL.Array_GRP(1).GAW_URL = Tls & "/gaw/servlet/", Sub() ZPORTAL.Array_GRP(1).Abilitazione = "W"))
            Assert.That(Ambiente.Chiama("Richiedi_Configurazione_Terminale", 1, "0001"))
            Ambiente.Chiama("CheckOnline", 1, "AA:01")
            Ambiente.Chiama("Resetta_inviati", 1)
            ZPORTAL.Array_GRP(1).Thread_GAW = True
            Assert.That(Ambiente.Lavora(AddressOf New RegisterGAW(1).Register, Function() File.Exists(Path.Combine(Ambiente.Stub_Gruppo(), "gaw_terminals.txt")), Sub() ZPORTAL.Array_GRP(1).Thread_GAW = False))
        Finally
            ' SSL_DISABLED is shared static state, so it is put back even when an assertion fails.
            ZPORTAL.SSL_DISABLED = "N"
        End Try
    End Sub
End Class
