Imports System.IO
Imports System.Net
Public Class GetURLGAW
    ''' <summary>
    ''' Position of this worker's group in ZPORTAL.Array_GRP, set once by the constructor; every
    ''' read and write of group data below goes through it.
    ''' </summary>
    Private index As Integer
    Sub GET_URL_GAW()
        ' Repeats until the group's GAW_Ottenuto_URL flag is True, which happens only when a
        ' non-empty address is found or the group is not enabled with "A"; there is no wait
        ' between passes.
        While Not ZPORTAL.Array_GRP(index).GAW_Ottenuto_URL
            Try
                Dim Risposta As String

                Dim url_gaw As String
                Dim ws_url As String
                Dim oWSGAW As getfederatedapplication.usws_fwbgetfederatedapplicationinfoWSService
                '#########################################################################################################################################################################################
                'chiamata WS getfederatedapplicationinfo x acquisizione GAW

                oWSGAW = New getfederatedapplication.usws_fwbgetfederatedapplicationinfoWSService

                '********************************PROXY*******************************
                Dim newProxy As System.Net.WebProxy
                Dim nc2 As System.Net.NetworkCredential
                ' A proxy with the group's credentials is attached only when PROXY_Enabled is "Y"
                ' and a server is given; otherwise the client's Proxy is not set here.
                If ZPORTAL.Array_GRP(index).PROXY_Enabled = "Y" And (ZPORTAL.Array_GRP(index).PROXY_Server <> "") Then
                    newProxy = New System.Net.WebProxy(ZPORTAL.Array_GRP(index).PROXY_Server, ZPORTAL.Array_GRP(index).PROXY_Port)
                    nc2 = New System.Net.NetworkCredential(ZPORTAL.Array_GRP(index).PROXY_USER, ZPORTAL.Array_GRP(index).PROXY_PWD)
                    newProxy.Credentials = nc2
                    oWSGAW.Proxy = newProxy
                End If
                '********************************************************************

                If ZPORTAL.Array_GRP(index).Abilitazione = "A" Then
                    url_gaw = ""
                    ws_url = ZPORTAL.Array_GRP(index).URL
                    If ZPORTAL.SSL_DISABLED = "Y" Then
                        ' The callback is set on ServicePointManager, so it applies to every HTTPS
                        ' request in the process until it is cleared after the call below.
                        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf AcceptAllCertificationsCallbackCA)
                    End If
                    ' The method name is appended without a delimiter, so the group's URL must
                    ' already end with "/" for the endpoint path to be formed correctly.
                    oWSGAW.Url = ws_url & "usws_fwbgetfederatedapplicationinfo"

                    Risposta = oWSGAW.usws_fwbgetfederatedapplicationinfo_Run(ZPORTAL.Array_GRP(index).UserName, ZPORTAL.Array_GRP(index).Password, ZPORTAL.Array_GRP(index).codiceAmbiente, ZPORTAL.Array_GRP(index).ID_Group, ZPORTAL.Array_GRP(index).codiceImpianto)
                    WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - INVIATO RICHIESTA GETFEDERATEDAPPLICATIONINFO: " & ZPORTAL.Array_GRP(index).ID_Group, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)

                    If ZPORTAL.SSL_DISABLED = "Y" Then
                        System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
                    End If

                    Dim aa_aziende() As String
                    ' The reply is read as lines separated by line feeds. Only the first line
                    ' starting with "GAW" is used, and the second of its pipe-separated fields
                    ' holds the address.
                    aa_aziende = Risposta.Split(vbLf)
                    For i As Integer = 0 To aa_aziende.Count - 1
                        If Left(aa_aziende(i), 3) = "GAW" Then
                            Dim aa_aziende_indirizzi() As String
                            aa_aziende_indirizzi = aa_aziende(i).Split("|"c)
                            For j As Integer = 0 To aa_aziende_indirizzi.Count - 1
                                If j = 1 Then
                                    ' Removing "servlet/" from the service URL makes the portal
                                    ' base the root for resolving that field. A line with fewer
                                    ' than two fields leaves url_gaw empty.
                                    url_gaw = GestioneURL.GetUri(ws_url.Replace("servlet/", ""), aa_aziende_indirizzi(j))
                                    Exit For
                                End If
                            Next

                            ' The INI entry and log line are written even when url_gaw is still
                            ' empty.
                            WriteINIString(ZPORTAL.Array_GRP(index).Nome_GRP, "Z-PORTAL_GAW_URL", url_gaw, "")
                            WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - " & ZPORTAL.Array_GRP(index).ID_Group & " URL GAW " & url_gaw, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                            Exit For
                        End If
                    Next

                    ' For an enabled group only a non-empty address ends the loop, so an empty
                    ' reply causes the whole request to be sent again.
                    If url_gaw <> "" Then
                        Popola_Elementi_Thread_WS(index)
                        ZPORTAL.Array_GRP(index).GAW_Ottenuto_URL = True
                    End If
                Else
                    ZPORTAL.Array_GRP(index).GAW_Ottenuto_URL = True
                End If
            Catch ex As Exception
                ' Any failure is logged with its message, including a proxy error, a SOAP fault or
                ' a rejected certificate. The flag is then reset, so the loop tries
                ' again.
                WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - " & ex.Message, "", 0)
                ZPORTAL.Array_GRP(index).GAW_Ottenuto_URL = False
            End Try
        End While
    End Sub
    Public Sub New(ByVal id As Integer)
        Me.index = id
    End Sub

    Private Shared Function AcceptAllCertificationsCallbackCA(ByVal se As Object, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslerror As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accepts every server certificate, whatever its name or chain errors.
        Return True
    End Function
End Class
