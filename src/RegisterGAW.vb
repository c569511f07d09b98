''' <summary>
''' Worker bound to one group slot of ZPORTAL.Array_GRP; it keeps trying to register that group's
''' terminals until a reply starting with OK clears its Thread_GAW flag.
''' </summary>
Public Class RegisterGAW
    ''' <summary>
    ''' Position in ZPORTAL.Array_GRP that every read and write in Register goes through.
    ''' </summary>
    Private index As Integer
    Public Sub New(id As Integer)
        index = id
    End Sub
    ''' <summary>
    ''' Each pass builds the terminal list, sends it as a SOAP request and reads the reply. On
    ''' success Thread_GAW is cleared, so the loop ends after this pass. On any other reply it waits
    ''' Time_Out_Rec seconds and tries again. An exception is logged and the loop goes on at once,
    ''' with no wait.
    ''' </summary>
    Public Sub Register()

        Dim j As Integer
        Dim termID As Integer
        Dim ris As String
        Dim sSoap As String

        Dim Term_List As String

        Do While ZPORTAL.Array_GRP(index).Thread_GAW
            Try
                ' Reset on every pass so the list always reflects the current sent-terminal list
                ' and FUSO value.
                Term_List = ""

                ' Check_FUSO_GAW sets this list to Nothing when the time zone changes; in that
                ' case Term_List stays empty and the request carries empty register info.
                If Not ZPORTAL.Array_GRP(index).Elenco_Term_GAW_Inviato Is Nothing Then
                    For termID = 0 To ZPORTAL.Array_GRP(index).Elenco_Term_GAW_Inviato.Count - 1
                        ' Entries ending in "|D" are skipped. Each kept entry gets a leading line
                        ' feed and the current FUSO appended, so "A|B" becomes vbLf + "A|B|" +
                        ' FUSO.
                        If Not Microsoft.VisualBasic.Right(ZPORTAL.Array_GRP(index).Elenco_Term_GAW_Inviato(termID), 2) = "|D" Then Term_List += vbLf + ZPORTAL.Array_GRP(index).Elenco_Term_GAW_Inviato(termID) + "|" + ZPORTAL.FUSO
                    Next
                End If

                Support.WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP + " - INVIATO RICHIESTA REGISTRAZIONE TERMINALI GAW: " + ZPORTAL.Array_GRP(index).ID_Group + " TERMINALI: " + Term_List.Replace(Chr(10), "-"), ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 1)

                sSoap = "<?xml version=""1.0"" encoding=""utf-8""?> "
                sSoap += "<SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">"
                sSoap += "<SOAP-ENV:Body>"
                sSoap += "<gaws_fregisterterminal_Run xmlns=""http://gaws_fregisterterminal.ws.localhost/"">"
                sSoap += "<m_UserName>" + System.Security.SecurityElement.Escape(ZPORTAL.Array_GRP(index).UserName) + "</m_UserName>"
                sSoap += "<m_Password>" + System.Security.SecurityElement.Escape(ZPORTAL.Array_GRP(index).Password) + "</m_Password>"
                sSoap += "<m_Company>" + ZPORTAL.Array_GRP(index).codiceAmbiente + "</m_Company>"
                sSoap += "<pANMACTER>" + ZPORTAL.Array_GRP(index).ID_Group + "</pANMACTER>"
                sSoap += "<pIDSYSTEM>" + ZPORTAL.Array_GRP(index).codiceImpianto + "</pIDSYSTEM>"
                ' Time_Out_Rec is sent as the keep-alive value and is also the retry delay in
                ' seconds used below.
                sSoap += "<pKEEPALIVE>" + CStr(ZPORTAL.Array_GRP(index).Time_Out_Rec) + "</pKEEPALIVE>"
                ' The terminal list goes inside CDATA so its line feeds and pipes are passed as
                ' raw text.
                sSoap += "<pRegisterInfo><![CDATA[" + Term_List + "]]></pRegisterInfo>"
                sSoap += "</gaws_fregisterterminal_Run>"
                sSoap += "</SOAP-ENV:Body>"
                sSoap += "</SOAP-ENV:Envelope>"

                Dim strURL As String = ZPORTAL.Array_GRP(index).GAW_URL + "gaws_fregisterterminal"

                ris = Support.Invio_WS_CDATA(sSoap, index, strURL)

                ' Both tags must be present; a reply missing either one takes the failure branch.
                If InStr(ris, "<return>") > 0 And InStr(ris, "</return>") > 0 Then
                    ' The 8 is the length of "<return>". For "x<return>OK</return>": the start tag
                    ' is at 2 and the end tag at 12, so Mid(ris, 10, 12-2-8=2) gives "OK".
                    ris = Mid(ris, InStr(ris, "<return>") + 8, InStr(ris, "</return>") - InStr(ris, "<return>") - 8)
                    ' The prefix check ignores case, so "ok" or "Ok" followed by any text counts
                    ' as success.
                    If UCase(Left(ris, 2)) = "OK" Then
                        Support.WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP + " - REGISTRAZIONE TERMINALI GAW: " + ZPORTAL.Array_GRP(index).ID_Group + " AVVENUTA CON SUCCESSO", ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 1)
                        ZPORTAL.Array_GRP(index).Thread_GAW = False
                        ' This walks Elenco_Term_GAW, not the sent list used to build the request.
                        If Not ZPORTAL.Array_GRP(index).Elenco_Term_GAW Is Nothing Then
                            For j = 0 To ZPORTAL.Array_GRP(index).Elenco_Term_GAW.Count - 1
                                If Not Microsoft.VisualBasic.Right(ZPORTAL.Array_GRP(index).Elenco_Term_GAW(j), 2) = "|D" Then
                                    ' Takes the text between the first and second "|". For
                                    ' "1|T01|X" the bars are at 2 and 6, so Mid(s, 3, 3) gives
                                    ' "T01". With no second bar the length goes negative and Mid
                                    ' throws; the Catch logs it, and the loop still ends because
                                    ' Thread_GAW is already False.
                                    Dim nomeTerm As String = Microsoft.VisualBasic.Mid(ZPORTAL.Array_GRP(index).Elenco_Term_GAW(j), InStr(ZPORTAL.Array_GRP(index).Elenco_Term_GAW(j), "|") + 1, InStr(InStr(ZPORTAL.Array_GRP(index).Elenco_Term_GAW(j), "|") + 1, ZPORTAL.Array_GRP(index).Elenco_Term_GAW(j), "|") - InStr(ZPORTAL.Array_GRP(index).Elenco_Term_GAW(j), "|") - 1)
                                    ' When the NEW_CONF value read for this terminal is "Y", it is
                                    ' rewritten as "R".
                                    If Support.GetINIString("NEW_CONF", "", nomeTerm, "") = "Y" Then Support.WriteINIString(nomeTerm, "NEW_CONF", "R", "")
                                End If
                            Next
                        End If
                    Else
                        ' Waits first and then logs, so each failed attempt is followed by a pause
                        ' of Time_Out_Rec seconds.
                        System.Threading.Thread.Sleep(ZPORTAL.Array_GRP(index).Time_Out_Rec * 1000)
                        Support.WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP + " - REGISTRAZIONE TERMINALI GAW: " + ZPORTAL.Array_GRP(index).ID_Group + " FALLITA " + ris, ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 0)
                    End If
                Else
                    System.Threading.Thread.Sleep(ZPORTAL.Array_GRP(index).Time_Out_Rec * 1000)
                    Support.WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP + " - REGISTRAZIONE TERMINALI GAW: " + ZPORTAL.Array_GRP(index).ID_Group + " FALLITA " + ris, ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 0)
                End If

            Catch ex As Exception
                ' Written with an empty log path, unlike the group-log writes above.
                Support.WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP + " - " + ex.Message, "", 0)
            End Try
        Loop
    End Sub
End Class
