''' <summary>
''' Tests the INI reader and writer on a private file and the program's Z-GATE.ini. They check
''' case-insensitive sections and keys, trimming, insertion points for new keys and sections,
''' deletion of keys and whole sections, lookup from the terminal to the group to GLOBAL, and how
''' plain passwords are replaced by encoded ones.
''' </summary>
Public Class IniTests
    <Test>
    Public Sub Reader_and_writer_keep_the_INI_rules()
        Dim File_Ini As String = Path.Combine(Ambiente.Radice, "rules.ini")
        ' The file doesn't exist yet, so the default comes back.
        Assert.That(Support.GetINIString("KEY", "dflt", "SEC", File_Ini), [Is].EqualTo("dflt"))
        File.WriteAllText(File_Ini, "; comment" & vbCrLf & "[Sec]" & vbCrLf & " Key = one " & vbCrLf & "Other=x" & vbCrLf & vbCrLf & "[NEXT]" & vbCrLf & "Key=two" & vbCrLf)
        ' Section and key match regardless of case, and the spaces around key and value are
        ' trimmed.
        Assert.That(Support.GetINIString("key", "", "SEC", File_Ini), [Is].EqualTo("one"))
        Assert.That(Support.GetINIString("MISSING", "dflt", "SEC", File_Ini), [Is].EqualTo("dflt"))

        ' Rewrites the matching line as "KEY=uno" with the caller's key spelling and keeps the
        ' "[Sec]" header as written.
        Support.WriteINIString("sec", "KEY", "uno", File_Ini)
        ' A new key goes after the section's last key and before the blank line that ends it.
        Support.WriteINIString("SEC", "NEW", "3", File_Ini)
        Support.WriteINIString("THIRD", "A", "b", File_Ini)
        Assert.That(File.ReadAllLines(File_Ini), [Is].EqualTo({"; comment", "[Sec]", "KEY=uno", "Other=x", "NEW=3", "", "[NEXT]", "Key=two", "[THIRD]", "A=b"}))

        Support.DeleteKey("SEC", "other", File_Ini)
        ' An empty key removes the whole section with its keys. The blank line before it stays.
        Support.DeleteKey("NEXT", "", File_Ini)
        Assert.That(File.ReadAllLines(File_Ini), [Is].EqualTo({"; comment", "[Sec]", "KEY=uno", "NEW=3", "", "[THIRD]", "A=b"}))
    End Sub

    <Test>
    Public Sub Terminal_lookup_goes_terminal_then_group_then_GLOBAL()
        File.WriteAllText(Ambiente.INI, "[GLOBAL]" & vbLf & "A=global" & vbLf & "B=global" & vbLf & "C=global" & vbLf & "[GRP1]" & vbLf & "A=group" & vbLf & "B=group" & vbLf & "[AA:01]" & vbLf & "A=term" & vbLf)
        Assert.That(Support.RicercaParametriINI_MAC("AA:01", "A", "GRP1"), [Is].EqualTo("term"))
        Assert.That(Support.RicercaParametriINI_MAC("AA:01", "B", "grp1"), [Is].EqualTo("group"))
        Assert.That(Support.RicercaParametriINI_MAC("AA:01", "C", "GRP1"), [Is].EqualTo("global"))
        ' Naming GLOBAL as the group skips the group section, so B resolves to global.
        Assert.That(Support.RicercaParametriINI_MAC("AA:01", "B", "GLOBAL"), [Is].EqualTo("global"))
        Assert.That(Support.RicercaParametriINI_MAC("AA:01", "D", "GRP1"), [Is].EqualTo(""))
    End Sub

    <Test>
    Public Sub Plain_passwords_are_stored_encoded_and_removed()
        ' Loading the group encodes Z-PORTAL_PWD into Z-PORTAL_PWD_CRYPT and removes the plain
        ' password keys from the INI.
        Ambiente.Gruppo("W", "Z-PORTAL_DB_PWD=dbpw")
        Assert.That(ZPORTAL.Array_GRP(1).Password, [Is].EqualTo("secret"))
        Assert.That(Support.GetINIString("Z-PORTAL_PWD", "", "GRP1"), [Is].EqualTo(""))
        Assert.That(Support.GetINIString("Z-PORTAL_PWD_CRYPT", "", "GRP1"), [Is].EqualTo(Support.Tw_EnCode("secret")))
        Assert.That(Support.GetINIString("Z-PORTAL_DB_PWD", "", "GRP1"), [Is].EqualTo(""))

        ZPORTAL.Array_GRP(1).Password = ""
        ' Reloading with only the encoded keys left still yields both plain values.
        Support.Popola_Elementi_Thread_WS(1)
        Assert.That(ZPORTAL.Array_GRP(1).Password, [Is].EqualTo("secret"))
        Assert.That(ZPORTAL.Array_GRP(1).DB_Password, [Is].EqualTo("dbpw"))
    End Sub
End Class
