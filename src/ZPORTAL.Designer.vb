<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ZPORTAL
    Inherits System.ServiceProcess.ServiceBase

    'UserService esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Il punto di ingresso principale del processo
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main(ByVal args() As String)
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        Try
            Dim myPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
            Dim instArgs() As String = Nothing
            Select Case args.Length
                Case Is > 0
                    Select Case args(0).ToUpper
                        Case "-I"
                            instArgs = New String() {myPath}
                        Case "-U"
                            instArgs = New String() {"/u", myPath}
                        Case Else
                            Throw New ArgumentException("Invalid command line argument.")
                    End Select
                    System.Configuration.Install.ManagedInstallerClass.InstallHelper(instArgs)
                Case Else
                    ServicesToRun = New System.ServiceProcess.ServiceBase() {New ZPORTAL}
                    System.ServiceProcess.ServiceBase.Run(ServicesToRun)
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "peServiceTest Service Install")
        End Try

    End Sub

    'Richiesto da Progettazione componenti
    Private components As System.ComponentModel.IContainer

    ' NOTA: e' possibile modificare questa procedura tramite lo strumento Progettazione componenti.  
    ' Non modificarla utilizzando l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'ZPORTAL
        '
        Me.ServiceName = "Z-PORTAL"

    End Sub

End Class
