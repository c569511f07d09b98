Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Reflection
Imports System.ServiceProcess
Imports System.IO
Imports System.XML
Imports Microsoft.Win32

''' <summary>
''' RunInstaller(True) lets installation tools such as InstallUtil find and run this installer when
''' the assembly is installed.
''' </summary>
<RunInstaller(True)> _
Public Class MyProjectInstaller
    Inherits System.Configuration.Install.Installer

    Private serviceInstaller1 As ServiceInstaller
    Private processInstaller As ServiceProcessInstaller

    Public Sub New()
        Dim aa_serviceName As String = ""
        ' The service name is the full text of InstallZP.txt next to the assembly, or else
        ' "Z-PORTAL ON PORT " followed by the text of porta.txt, without leading or trailing
        ' blanks and line breaks.
        If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location()) & "\InstallZP.txt") = True Then
            aa_serviceName = File.ReadAllText(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location()) & "\InstallZP.txt").Trim
        Else
            If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location()) & "\porta.txt") = True Then
                aa_serviceName = "Z-PORTAL ON PORT " & File.ReadAllText(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location()) & "\porta.txt").Trim
            End If
        End If

        Me.processInstaller = New ServiceProcessInstaller
        Me.serviceInstaller1 = New ServiceInstaller
        ' Il service avrà i diritti di amministratore del sistema
        Me.processInstaller.Account = ServiceAccount.LocalSystem
        ' Il service verrà fatto partire automaticamente all'avvio del sistema (preceduto da eventuali NetDriver)
        Me.serviceInstaller1.StartType = ServiceStartMode.Automatic

        ' Vengono impostati il Nome e la Descrizione del service
        Me.serviceInstaller1.ServiceName = aa_serviceName
        Me.serviceInstaller1.Description = "Programma di interfaccia tra i terminali ed il portale Valnotia"

        ' Aggiunge i due tipi di installer appena creati alla collection Instanllers, in modo che
        ' vengano lanciati quando viene runnato l'installer
        Me.Installers.Add(Me.serviceInstaller1)
        ' Both installers must be in Installers so that the install step registers the service to
        ' run under the LocalSystem account with automatic start.
        Me.Installers.Add(Me.processInstaller)
    End Sub

End Class
