''' <summary>
''' Tests a Windows service's installer naming, its stop routine and its timer tick. The nested
''' subclass exposes the protected stop hook so a test can call it directly. Tests share the static
''' ZPORTAL.Array_GRP and group folders under the path that Ambiente.Gruppo returns. The tick test
''' sets Array_GRP to Nothing first, so the ticks rebuild the groups from configuration.
''' </summary>
Public Class ServiceTests
    Private Class Servizio_Di_Prova
        Inherits ZPORTAL
        Public Sub Ferma()
            OnStop()
        End Sub
    End Class

    <Test>
    Public Sub Installer_takes_the_service_name_from_InstallZP_or_porta()
        Dim Cartella As String = Path.GetDirectoryName(GetType(MyProjectInstaller).Assembly.Location)
        File.WriteAllText(Path.Combine(Cartella, "porta.txt"), "8090")
        ' With only porta.txt present, the service name is built from the port: "8090" gives
        ' "Z-PORTAL ON PORT 8090".
        Assert.That(CType(New MyProjectInstaller().Installers(0), ServiceProcess.ServiceInstaller).ServiceName, [Is].EqualTo("Z-PORTAL ON PORT 8090"))
        File.WriteAllText(Path.Combine(Cartella, "InstallZP.txt"), "ZP-TEST")
        ' Once InstallZP.txt also exists, its text wins over the port name.
        Assert.That(CType(New MyProjectInstaller().Installers(0), ServiceProcess.ServiceInstaller).ServiceName, [Is].EqualTo("ZP-TEST"))
        ' Both files sit beside the assembly, so they are removed to keep later tests from picking
        ' them up.
        File.Delete(Path.Combine(Cartella, "porta.txt"))
        File.Delete(Path.Combine(Cartella, "InstallZP.txt"))
    End Sub

    <Test>
    Public Sub Stop_clears_the_workers_and_marks_each_group_folder()
        Dim Base As String = Ambiente.Gruppo("W")
        File.WriteAllText(Base & "GRP1/Lock.lck", "")
        ' Both flags start True so the assertion after the stop shows that stopping cleared them.
        ZPORTAL.Array_GRP(1).Thread_Rec = True
        ZPORTAL.Array_GRP(1).Thread_GAW = True
        Dim Servizio As New Servizio_Di_Prova()
        Servizio.Ferma()
        Assert.That(File.Exists(Base & "GRP1/LOG/StopPortal.txt"))
        Assert.That(File.Exists(Base & "GRP1/Lock.lck"), [Is].False)
        Assert.That(ZPORTAL.Array_GRP(1).Thread_Rec Or ZPORTAL.Array_GRP(1).Thread_GAW, [Is].False)

        ' A tick after the stop starts no worker and leaves its timer off.
        Dim Timer As New Timers.Timer
        ' Timer1_Tick is a non-public instance method, so it is invoked through reflection with
        ' the test timer as sender.
        GetType(ZPORTAL).GetMethod("Timer1_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Servizio, {Timer, Nothing})
        Assert.That(ZPORTAL.Array_GRP(1).Thread Or ZPORTAL.Array_GRP(1).Thread_Rec Or ZPORTAL.Thread_FUSO Or Timer.Enabled, [Is].False)
    End Sub

    <Test>
    Public Sub A_tick_configures_the_groups_and_starts_each_worker_once()
        Dim Base As String = Ambiente.Gruppo("W", "", vbCrLf & "[AA:02]" & vbCrLf & "GROUP=grp1" & vbCrLf & "TERM_NR=0002" & vbCrLf & "NAME=Back" & vbCrLf & "FOLDER=T2")
        ' Writes the current time in ddMMyyyyHHmmss form to T1's LastMsg.txt before the first
        ' tick.
        File.WriteAllText(Base & "T1/LOG/LastMsg.txt", Now.ToString("ddMMyyyyHHmmss"))
        ZPORTAL.Array_GRP = Nothing
        Dim Timer As New Timers.Timer
        Ambiente.Chiama("Timer1_Tick", Timer, Nothing)
        ' A second tick must not configure the group again, so the log holds exactly one "GRUPPO
        ' CONFIGURATO" line.
        Ambiente.Chiama("Timer1_Tick", Timer, Nothing)

        Assert.That(ZPORTAL.Array_GRP.Count, [Is].EqualTo(2))
        Dim Gruppo As ZPORTAL.GRUPPI = ZPORTAL.Array_GRP(1)
        Assert.That(Gruppo.Nome_GRP, [Is].EqualTo("GRP1"))
        Assert.That(Gruppo.Thread And Gruppo.Thread_Rec And Gruppo.Thread_Ricevi_Anag And ZPORTAL.Thread_FUSO And Timer.Enabled)
        Assert.That(Gruppo.Terminali_On_Off_Line.Select(Function(t) t.MacAddress & "=" & t.Stato), [Is].EqualTo({"AA:01=X", "AA:02=O"}))
        Assert.That(Support.GetINIString("Z-PORTAL_REGISTERED", "", "GRP1"), [Is].EqualTo("Y"))
        Assert.That(File.ReadAllLines(Base & "GRP1/LOG/ZPORTAL.log").Count(Function(r) r.Contains("GRUPPO CONFIGURATO")), [Is].EqualTo(1))
        Assert.That(Ambiente.Attendi(Function() Ambiente.Leggi(Path.Combine(Ambiente.Stub_Gruppo(), "status.txt")).Contains("ONLINE: Entrance")))

        ' A group that is no longer enabled has its workers stopped.
        Support.WriteINIString("GRP1", "Z-PORTAL_ENABLED", "N")
        ' With Z-PORTAL_ENABLED set to "N", one more tick must stop GRP1's three workers.
        Ambiente.Chiama("Timer1_Tick", Timer, Nothing)
        Assert.That(ZPORTAL.Array_GRP(1).Thread Or ZPORTAL.Array_GRP(1).Thread_Rec Or ZPORTAL.Array_GRP(1).Thread_Ricevi_Anag, [Is].False)
        Threading.Thread.Sleep(1500)
    End Sub
End Class
