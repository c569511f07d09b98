Public Class Ricevi_Anagrafiche
    Private index As Integer
    Public Sub New(id As Integer)
        index = id
    End Sub
    ''' <summary>
    ''' Runs while Thread_Ricevi_Anag is set, and acts only when Ric_Anag is "Y" and Abilitazione is
    ''' "W".
    ''' </summary>
    Public Sub Ricevi()
        Dim strModulo As String
        Do While ZPORTAL.Array_GRP(index).Thread_Ricevi_Anag
            Try
                If ZPORTAL.Array_GRP(index).Ric_Anag = "Y" And ZPORTAL.Array_GRP(index).Abilitazione = "W" Then
                    ' Polls each minute until the clock reads minute 00 or 30. Because of this,
                    ' Ric_Anag_TIME can only match a time on the hour or the half hour.
                    While Format(Now, "mm") <> "00" And Format(Now, "mm") <> "30"
                        System.Threading.Thread.Sleep(60000)
                    End While

                    ' The match is on "HH:mm" text. A setting of "06:30" fires once at 06:30; a
                    ' setting of "06:15" never fires.
                    If ZPORTAL.Array_GRP(index).Ric_Anag_TIME = Format(Now, "HH:mm") Then
                        Dim tab As String
                        tab = "0000"
                        ' Two command lines joined by CR+LF, each of the form "0|0000-<event>".
                        strModulo = "0|" + tab + "-subjectschanged" + Chr(13) + Chr(10) + "0|" + tab + "-whitelistchanged"
                        ' A False return from Copia_Comandi_Keep_Alive is logged as an error; the
                        ' request is not retried until the next matching time.
                        If Not Support.Copia_Comandi_Keep_Alive(ZPORTAL.Array_GRP(index).Path, strModulo) Then
                            Support.WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP + " - ERRORE DURANTE L'INVIO RICHIESTA RICEZIONE ANAGRAFICHE DA PORTALE", ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 0)
                        Else
                            Support.WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP + " - INVIATO RICHIESTA RICEZIONE ANAGRAFICHE DA PORTALE", ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 1)
                        End If
                    End If
                End If

                ' The sleep to the next hour or half hour runs on every pass, even when the group
                ' is disabled, so the conditions are re-checked at each :00 and :30.
                System.Threading.Thread.Sleep(1800000 - CInt(Now.TimeOfDay.TotalMilliseconds Mod 1800000))
            Catch ex As Exception
                Support.WriteToEventLog("Ricevi_Anagrafiche - " + ZPORTAL.Array_GRP(index).Nome_GRP + " - " + ex.Message, ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 0)
            End Try
        Loop
    End Sub

End Class
