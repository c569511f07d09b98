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
        Ambiente.Gruppo("A", "NO_GAW_URL=Y" & vbCrLf & "Z-PORTAL_GAW_URL=" & Ambiente.Portale & "/gaw", "NEW_CONF=Y" & vbCrLf & "IP_ADD=10.0.0.5" & vbCrLf & "TERM_TYPE=BATCH")
        Ambiente.Chiama("CheckOnline", 1, "AA:01")
        Ambiente.Chiama("Resetta_inviati", 1)
        ZPORTAL.FUSO = "+0100"
        ZPORTAL.Array_GRP(1).Thread_GAW = True
        Call New RegisterGAW(1).Register()
        Assert.That(Support.GetINIString("NEW_CONF", "", "AA:01"), [Is].EqualTo("R"))
        Assert.That(File.ReadAllText(Path.Combine(Ambiente.Stub_Gruppo(), "gaw_terminals.txt")), [Is].EqualTo("0001|AA:01|10.0.0.5|Entrance|OF|O|+0100"))
    End Sub
End Class
