Imports System.Globalization
Public Class Check_FUSO_GAW

    ''' <summary>
    ''' Runs while ZPORTAL.Thread_FUSO is set. It polls each minute until minute 03, checks the zone
    ''' only at 02:03, 03:03 or 04:03, then sleeps an hour.
    ''' </summary>
    Sub GET_FUSO()
        Dim j As Integer
        Dim ris As String = ""
        Do While ZPORTAL.Thread_FUSO
            Try
                While Format(Now, "mm") <> "03"
                    System.Threading.Thread.Sleep(60000)
                End While

                If Format(Now, "HH:mm") = "02:03" Or Format(Now, "HH:mm") = "03:03" Or Format(Now, "HH:mm") = "04:03" Then
                    ' Clears the cached culture and time zone data so Elabora_Fuso_Pc sees the
                    ' current zone instead of the one cached at start.
                    CultureInfo.CurrentCulture.ClearCachedData()

                    ris = Support.Elabora_Fuso_Pc
                    If ZPORTAL.FUSO <> ris Then
                        ZPORTAL.FUSO = ris
                        For j = 0 To ZPORTAL.Array_GRP.Count - 1
                            ' Dropping every group's sent list makes RegisterGAW send an empty
                            ' terminal list on its next pass.
                            ZPORTAL.Array_GRP(j).Elenco_Term_GAW_Inviato = Nothing
                        Next
                        Support.WriteToEventLog("RILEVATO CAMBIO FUSO ORARIO PC", "", 1)
                    End If
                End If
                System.Threading.Thread.Sleep(3600000)
            Catch ex As Exception
                Support.WriteToEventLog("GET FUSO - " + ex.Message, "", 0)
            End Try
        Loop
    End Sub
End Class
