' Polls one group's working folder for punch or transaction files, cuts them into chunks, archives
' each chunk under SENT\ and delivers it by one of three routes chosen by the mode letter given to
' the constructor: SQL Server rows, a SOAP envelope built here, or an access-transaction SOAP
' call. Send_File is the loop: each pass retries files left in ERR\, then handles a ".$$$" file,
' then the main file, using the marker files Lock.$$$ and Lock.lck while it works. Chunks go
' through Prepara_Invio_File to Invio_File, which calls Send_WebService and moves the file to
' SENT\ or ERR\ according to its "TRUE"/"FALSE" string. Leggi_TMB reads and deletes a source file,
' and Elabora_Tracciato expands a format.dat pattern into the column layout that Scrivi_DB uses to
' cut fields. All methods share the four fields set in the constructor and the shared state in
' ZPORTAL.
Imports System.IO.File
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.VisualBasic
Public Class SendFile

    ''' <summary>
    ''' Position of this worker's group in ZPORTAL.Array_GRP. Every path, credential and setting is
    ''' read through it on each use, so it must stay a valid index for the life of the object.
    ''' </summary>
    Private index As Integer
    ''' <summary>
    ''' Mode letter. "D" writes through Scrivi_DB and "A" sends through Invia_Accessi. Any other
    ''' value makes Send_WebService build its own SOAP envelope, and "W" also makes Invio_File wrap
    ''' the payload in CDATA.
    ''' </summary>
    Private DB_WS As String
    ''' <summary>
    ''' When True, Send_File returns after a single full pass instead of sleeping and looping.
    ''' </summary>
    Private One_Loop As Boolean
    ''' <summary>
    ''' Terminal filter taken from the first four characters of each line. The default "0000" means
    ''' no filter. With any other value in mode "A", only matching lines are sent and the rest are
    ''' written back for later passes.
    ''' </summary>
    Private Term_NR As String

    ''' <summary>
    ''' Classe per l'invio del File al DB o Web Service
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Send_File()

        ' The group's Thread flag is read again before every pass, so code outside this class
        ' stops the worker by clearing it. Exceptions are caught inside the loop, so one failed
        ' pass never ends the worker.
        While ZPORTAL.Array_GRP(index).Thread
            Try

                If DB_WS = "D" Then
                    ' In mode "D" the layout is rebuilt on every pass, so edits to format.dat
                    ' apply without a restart. Elabora_Tracciato also sets DB_Entrata and
                    ' DB_Uscita as a side effect. An empty result makes Scrivi_DB reject every
                    ' standard write with a format error.
                    ZPORTAL.Array_GRP(index).DB_Tracciato = Elabora_Tracciato(RicercaParametriINI("FMT_OUTPUT_TMB_PORTAL", ZPORTAL.Array_GRP(index).Nome_GRP, True))
                End If

                ' Nothing is processed unless the LOG\ folder exists. A ManualStopPortal.txt file
                ' in it pauses all work while the thread keeps looping and sleeping.
                If Directory.Exists(ZPORTAL.Array_GRP(index).Path & "LOG\") Then
                    If Not File.Exists(ZPORTAL.Array_GRP(index).Path & "LOG\" & "ManualStopPortal.txt") Then
                        ' ERR\ retries take one of two forms. With no terminal filter, each file
                        ' is resent whole in any mode. The ElseIf runs only when a filter is set
                        ' and the mode is "A". With a filter in any other mode, ERR\ is not
                        ' retried at all.
                        If Term_NR = "0000" Then
                            If Directory.Exists(ZPORTAL.Array_GRP(index).Path & "ERR\") Then

                                Dim dir_scarichi As New IO.DirectoryInfo(ZPORTAL.Array_GRP(index).Path & "ERR\")
                                Dim scarichi() As IO.FileInfo = dir_scarichi.GetFiles("*.*")

                                For Each strFiles As FileInfo In scarichi
                                    WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - File found: " & strFiles.FullName, ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 1)
                                    Dim str As String = File.ReadAllText(strFiles.FullName)
                                    ' The path passed in is the file's own ERR\ path. On success
                                    ' Invio_File copies it to SENT\ and deletes it. On failure the
                                    ' path already equals the ERR\ target, so the file stays where
                                    ' it is and is tried again on the next pass.
                                    Invio_File(ZPORTAL.Array_GRP(index).Path & "ERR\" & strFiles.Name, str)
                                Next

                            End If
                        ElseIf DB_WS = "A" Then

                            ' Filtered retry. Leggi_TMB reads and deletes each ERR\ file. Lines
                            ' for this terminal become one new SENT\ file, and the other lines are
                            ' written back to the same ERR\ path so they remain for later.
                            If Directory.Exists(ZPORTAL.Array_GRP(index).Path & "ERR\") Then

                                Dim dir_scarichi As New IO.DirectoryInfo(ZPORTAL.Array_GRP(index).Path & "ERR\")
                                Dim scarichi() As IO.FileInfo = dir_scarichi.GetFiles("*.*")

                                For Each strFiles As FileInfo In scarichi
                                    WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - File found: " & strFiles.FullName, ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 1)
                                    Dim linee() As String = Leggi_TMB(strFiles.FullName)
                                    Dim data As String = ""
                                    Dim File_da_inviare As String = ""
                                    Dim Contatore As Integer = 1
                                    ' Timestamp prefix for chunk names in the form day, month,
                                    ' year, hours, minutes, seconds, milliseconds, which gives 17
                                    ' digits. The counter is padded to three digits with
                                    ' Right("000" & n, 3): 1 gives "0001", then "001", and 12
                                    ' gives "012".
                                    Dim HHmmss As String = DateTime.Now().ToString("ddMMyyyyHHmmssfff")
                                    ' Leggi_TMB returns Nothing when all three read attempts fail.
                                    ' The file was then not deleted, so it is simply met again on
                                    ' the next pass.
                                    If Not linee Is Nothing Then
                                        For t = 0 To linee.Count - 1
                                            ' This is the same split used in the main-file loops
                                            ' below. A line goes to the send buffer when its first
                                            ' four characters equal Term_NR, and otherwise to the
                                            ' keep buffer. Each line keeps a CRLF ending.
                                            If Term_NR <> "0000" And DB_WS = "A" Then
                                                If Left(linee(t), 4) = Term_NR Then
                                                    File_da_inviare = File_da_inviare & linee(t) & vbCrLf
                                                Else
                                                    data = data & linee(t) & vbCrLf
                                                End If
                                            Else
                                                File_da_inviare = File_da_inviare & linee(t) & vbCrLf
                                            End If
                                        Next
                                        If File_da_inviare <> "" Then
                                            ' The chunk is written to SENT\ before sending so that
                                            ' Invio_File always has a file to move. On failure it
                                            ' moves the file to ERR\, so the lines are not lost.
                                            ' There is no MAX_LINES_ZP splitting here: all
                                            ' matching lines go out as counter 001.
                                            File.WriteAllText(ZPORTAL.Array_GRP(index).Path & "SENT\" & HHmmss & "." & Right("000" & Contatore, 3) & "." & ZPORTAL.Array_GRP(index).nomeFile, File_da_inviare)
                                            Invio_File(ZPORTAL.Array_GRP(index).Path & "SENT\" & HHmmss & "." & Right("000" & Contatore, 3) & "." & ZPORTAL.Array_GRP(index).nomeFile, File_da_inviare)
                                        End If
                                        If data <> "" Then
                                            ' Runs only when some lines did not match. If every
                                            ' line matched, the ERR\ file stays deleted by
                                            ' Leggi_TMB.
                                            File.WriteAllText(strFiles.FullName, data)
                                        End If
                                    End If
                                Next

                            End If
                        End If
                        If Directory.Exists(ZPORTAL.Array_GRP(index).Path) Then
                            ' The ".$$$" file is taken only when the main file is absent, Lock.lck
                            ' is absent and the ".$$$" file exists. This keeps it from being
                            ' handled while the main file is being worked on.
                            If Not File.Exists(ZPORTAL.Array_GRP(index).Path & ZPORTAL.Array_GRP(index).nomeFile) And Not File.Exists(ZPORTAL.Array_GRP(index).Path & "Lock.lck") And File.Exists(ZPORTAL.Array_GRP(index).Path & ZPORTAL.Array_GRP(index).nomeFile & ".$$$") Then

                                WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - File found: " & ZPORTAL.Array_GRP(index).Path + ZPORTAL.Array_GRP(index).nomeFile & ".$$$", ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 1)
                                ' Empty marker that shows the ".$$$" file is being processed. It
                                ' is removed after the block, or by the Catch of Send_File if
                                ' anything throws.
                                File.WriteAllText(ZPORTAL.Array_GRP(index).Path & "Lock.$$$", "")

                                ' Reading deletes the ".$$$" file. Lines that are kept are written
                                ' by Prepara_Invio_File to the main file name, not back to ".$$$".
                                ' The main-file block below can then find them in the same pass.
                                Dim linee() As String = Leggi_TMB(ZPORTAL.Array_GRP(index).Path + ZPORTAL.Array_GRP(index).nomeFile & ".$$$")
                                'Scrive il TMB rimanente al file di partenza
                                Dim data As String = ""
                                ' Numero_Linee_ZP counts every line, whether sent or kept. When it
                                ' reaches ZPORTAL.MAX_LINES_ZP, the current buffers are flushed
                                ' and the counter goes up. For example, with a limit of 500 and
                                ' 1200 unfiltered lines, the chunks are 001 with 500 lines, 002
                                ' with 500 and 003 with 200. A limit of 0 or less never matches,
                                ' so all lines form one chunk.
                                Dim Numero_Linee_ZP As Int64 = 0
                                Dim File_da_Inviare As String = ""
                                Dim Contatore As Integer = 1
                                Dim hhmmss As String = DateTime.Now().ToString("ddMMyyyyHHmmssfff")

                                If Not linee Is Nothing Then
                                    For t = 0 To linee.Count - 1
                                        If Term_NR <> "0000" And DB_WS = "A" Then
                                            If Left(linee(t), 4) = Term_NR Then
                                                File_da_Inviare = File_da_Inviare & linee(t) & vbCrLf
                                            Else
                                                data = data & linee(t) & vbCrLf
                                            End If
                                        Else
                                            File_da_Inviare = File_da_Inviare & linee(t) & vbCrLf
                                        End If
                                        Numero_Linee_ZP = Numero_Linee_ZP + 1
                                        If Numero_Linee_ZP = ZPORTAL.MAX_LINES_ZP Then
                                            ' The flush writes the chunk to SENT\, sends it, and
                                            ' writes the kept lines to the main file. Contatore
                                            ' then moves on so the next chunk gets its own file
                                            ' name under the same timestamp.
                                            Prepara_Invio_File(File_da_Inviare, hhmmss, Contatore, data)
                                            Contatore = Contatore + 1
                                            Numero_Linee_ZP = 0
                                            File_da_Inviare = ""
                                            data = ""
                                        End If
                                    Next
                                    'Invio File 
                                    Prepara_Invio_File(File_da_Inviare, hhmmss, Contatore, data)

                                End If

                                ' Clears the ".$$$" marker after all chunks are handed off,
                                ' whether or not each send succeeded. Failed chunks have already
                                ' been moved to ERR\ by Invio_File.
                                If File.Exists(ZPORTAL.Array_GRP(index).Path & "Lock.$$$") Then
                                    File.Delete(ZPORTAL.Array_GRP(index).Path & "Lock.$$$")
                                End If

                                If File.Exists(ZPORTAL.Array_GRP(index).Path & "Lock.$$$") Then
                                    File.Delete(ZPORTAL.Array_GRP(index).Path & "Lock.$$$")
                                End If

                            End If
                        End If
                        If Directory.Exists(ZPORTAL.Array_GRP(index).Path) Then
                            ' The main file is handled whenever it exists. Lock.lck is written
                            ' while it is read and chunked, and the ".$$$" branch above will not
                            ' start while that marker is present.
                            If (File.Exists(ZPORTAL.Array_GRP(index).Path & ZPORTAL.Array_GRP(index).nomeFile)) Then
                                WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - File found: " + ZPORTAL.Array_GRP(index).Path & ZPORTAL.Array_GRP(index).nomeFile, ZPORTAL.Array_GRP(index).Path + "LOG\ZPORTAL.log", 1)
                                File.WriteAllText(ZPORTAL.Array_GRP(index).Path & "Lock.lck", "")
                                ' The file is deleted once read. Kept lines come back under the
                                ' same name through Prepara_Invio_File, so with a terminal filter
                                ' the remaining lines are found and split again on every pass.
                                Dim linee() As String = Leggi_TMB(ZPORTAL.Array_GRP(index).Path + ZPORTAL.Array_GRP(index).nomeFile)

                                'Scrive il TMB rimanente al file di partenza
                                Dim data As String = ""
                                Dim Numero_Linee_ZP As Int64 = 0
                                Dim File_da_Inviare As String = ""
                                Dim Contatore As Integer = 1


                                Dim hhmmss As String = DateTime.Now().ToString("ddMMyyyyHHmmssfff")

                                If Not linee Is Nothing Then
                                    For t = 0 To linee.Count - 1

                                        If Term_NR <> "0000" And DB_WS = "A" Then
                                            If Left(linee(t), 4) = Term_NR Then
                                                File_da_Inviare = File_da_Inviare & linee(t) & vbCrLf
                                            Else
                                                data = data & linee(t) & vbCrLf
                                            End If
                                        Else
                                            File_da_Inviare = File_da_Inviare & linee(t) & vbCrLf
                                        End If

                                        Numero_Linee_ZP = Numero_Linee_ZP + 1
                                        ' The count is reset before the flush here, the reverse of
                                        ' the ".$$$" loop. The effect is the same, because
                                        ' Prepara_Invio_File does not read the line count.
                                        If Numero_Linee_ZP = ZPORTAL.MAX_LINES_ZP Then
                                            Numero_Linee_ZP = 0
                                            Prepara_Invio_File(File_da_Inviare, hhmmss, Contatore, data)
                                            Contatore = Contatore + 1
                                            File_da_Inviare = ""
                                            data = ""
                                        End If
                                    Next
                                    ' Final flush for the last partial chunk. When both buffers
                                    ' are empty, for example right after an exact multiple of
                                    ' MAX_LINES_ZP, Prepara_Invio_File writes nothing.
                                    Prepara_Invio_File(File_da_Inviare, hhmmss, Contatore, data)
                                End If

                                ' Removes the busy marker so the ".$$$" branch can run on a later
                                ' pass. If anything above threw, the Catch of Send_File removes it
                                ' instead.
                                If File.Exists(ZPORTAL.Array_GRP(index).Path & "Lock.lck") Then
                                    File.Delete(ZPORTAL.Array_GRP(index).Path & "Lock.lck")
                                End If
                                If File.Exists(ZPORTAL.Array_GRP(index).Path & "Lock.lck") Then
                                    File.Delete(ZPORTAL.Array_GRP(index).Path & "Lock.lck")
                                End If
                            End If
                        End If
                    End If
                End If

                ' One-shot callers return here after one pass with no sleep. Exit Sub from inside
                ' the Try skips the Catch, so no locks are touched on this path.
                If One_Loop Then
                    Exit Sub
                End If

                ' Time_Out is in seconds; for example, a value of 5 waits 5000 ms between passes.
                ' The sleep also runs when processing is paused by the stop file or the missing
                ' LOG\ folder.
                System.Threading.Thread.Sleep(ZPORTAL.Array_GRP(index).Time_Out * 1000)

            Catch ex As Exception
                ' The error is logged with an empty log path, unlike the per-group log used
                ' elsewhere. Both markers are then deleted so a failed pass cannot leave the next
                ' pass blocked.
                WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - " & ex.Message, "", 0)
                If File.Exists(ZPORTAL.Array_GRP(index).Path & "Lock.lck") Then
                    File.Delete(ZPORTAL.Array_GRP(index).Path & "Lock.lck")
                End If
                If File.Exists(ZPORTAL.Array_GRP(index).Path & "Lock.$$$") Then
                    File.Delete(ZPORTAL.Array_GRP(index).Path & "Lock.$$$")
                End If


            End Try
        End While
    End Sub

    ''' <summary>
    ''' Preparazione Invio File
    ''' </summary>
    ''' <param name="File_Da_Inviare">File da inviare al WS</param>
    ''' <param name="hhmmss">Ultimo aggiornamento hhMMss</param>
    ''' <param name="Contatore">numero da cui parte il filename</param>
    ''' <param name="File_Rimanente">File rimanente</param>
    ''' <remarks></remarks>
    Private Sub Prepara_Invio_File(ByVal File_Da_Inviare As String, ByVal hhmmss As String, ByVal Contatore As Integer, ByVal File_Rimanente As String)
        Try
            ' The chunk name is <Path>SENT\<timestamp>.<3-digit counter>.<nomeFile>. The file is
            ' written before Invio_File runs. On success its path already equals the SENT\ target,
            ' so it stays, and on failure it is moved to ERR\.
            If File_Da_Inviare <> "" Then
                File.WriteAllText(ZPORTAL.Array_GRP(index).Path & "SENT\" & hhmmss & "." & Right("000" & Contatore, 3) & "." & ZPORTAL.Array_GRP(index).nomeFile, File_Da_Inviare)
                Invio_File(ZPORTAL.Array_GRP(index).Path & "SENT\" & hhmmss & "." & Right("000" & Contatore, 3) & "." & ZPORTAL.Array_GRP(index).nomeFile, File_Da_Inviare)
            End If
            ' WriteAllText replaces the main file with the kept lines. An empty remainder writes
            ' nothing, so an existing main file is left untouched.
            If File_Rimanente <> "" Then
                File.WriteAllText(ZPORTAL.Array_GRP(index).Path & ZPORTAL.Array_GRP(index).nomeFile, File_Rimanente)
            End If
        Catch ex As Exception
            ' Errors are logged and both markers are removed, but the exception is not rethrown.
            ' Send_File therefore carries on with the next chunk as if this one had been handled.
            WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - " & ex.Message, "", 0)
            If File.Exists(ZPORTAL.Array_GRP(index).Path & "Lock.lck") Then
                File.Delete(ZPORTAL.Array_GRP(index).Path & "Lock.lck")
            End If
            If File.Exists(ZPORTAL.Array_GRP(index).Path & "Lock.$$$") Then
                File.Delete(ZPORTAL.Array_GRP(index).Path & "Lock.$$$")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Costruzione Classe
    ''' </summary>
    ''' <param name="id">GRP_Indice</param>
    ''' <param name="Tipo">DB = D -- WS = W -- ACCESSI = A</param>
    ''' <param name="One_Shot">Eseguir in subrutine una sola volta</param>
    ''' <param name="NR_Term">NR Terminale se sotto corrente</param>
    ''' <remarks></remarks>
    Public Sub New(id As Integer, ByVal Tipo As String, ByVal One_Shot As Boolean, Optional ByVal NR_Term As String = "0000")
        ' Only stores the settings. Work starts when Send_File is called. Omitting NR_Term gives
        ' "0000", which disables the terminal filter in every branch of Send_File.
        index = id
        DB_WS = Tipo
        One_Loop = One_Shot
        Term_NR = NR_Term
    End Sub
    ''' <summary>
    ''' Sends one payload and files its source file by the outcome. Nome_File must exist on disk,
    ''' because it is copied to SENT\ on "TRUE" and to ERR\ otherwise. Comparing the path with the
    ''' target folder leaves the file in place when it already sits there.
    ''' </summary>
    Private Sub Invio_File(ByVal Nome_File As String, ByVal File_Da_Inviare As String)
        Try

            If DB_WS = "W" Then
                File_Da_Inviare = "<![CDATA[" + File_Da_Inviare + "]]>"
            End If

            ' Send_WebService returns the strings "TRUE" or "FALSE". The comparison is
            ' case-insensitive, and any other text counts as failure.
            If UCase(Send_WebService(File_Da_Inviare, Path.GetFileName(Nome_File))) = "TRUE" Then
                If Nome_File <> ZPORTAL.Array_GRP(index).Path & "SENT\" & Path.GetFileName(Nome_File) Then
                    IO.File.Copy(Nome_File, ZPORTAL.Array_GRP(index).Path & "SENT\" & Path.GetFileName(Nome_File), True)
                    IO.File.Delete(Nome_File)
                End If
                If DB_WS = "W" Then
                    ' The logged URL is built exactly as Send_WebService builds the endpoint, so
                    ' the log shows where the envelope was posted.
                    WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - File Sent: " & Nome_File & " URL: " & ZPORTAL.Array_GRP(index).URL & "usws_fwbterminals", ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                Else
                    WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - File Inserted: " & Nome_File, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                End If
            Else
                If Nome_File <> ZPORTAL.Array_GRP(index).Path & "ERR\" & Path.GetFileName(Nome_File) Then
                    IO.File.Copy(Nome_File, ZPORTAL.Array_GRP(index).Path & "ERR\" & Path.GetFileName(Nome_File), True)
                    IO.File.Delete(Nome_File)
                End If
                If DB_WS = "W" Then
                    WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - Error sending file: " & Nome_File & " URL: " & ZPORTAL.Array_GRP(index).URL & "usws_fwbterminals", ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
                Else
                    WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - Error inserting file: " & Nome_File, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
                End If
            End If
        Catch ex As Exception
            ' If the send throws, the file goes to ERR\, where the ERR\ scan in Send_File retries
            ' it. If the copy itself throws here, the exception reaches the caller's Catch and is
            ' not handled locally.
            If Nome_File <> ZPORTAL.Array_GRP(index).Path & "ERR\" & Path.GetFileName(Nome_File) Then
                IO.File.Copy(Nome_File, ZPORTAL.Array_GRP(index).Path & "ERR\" & Path.GetFileName(Nome_File), True)
                IO.File.Delete(Nome_File)
            End If
            WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - " & ex.Message, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Routes by mode. "D" goes to Scrivi_DB and "A" goes to Invia_Accessi, the only route that
    ''' uses nome_file_GAW. Every other mode posts the envelope built below. The result is always
    ''' the text "TRUE" or "FALSE".
    ''' </summary>
    Private Function Send_WebService(ByVal File_Da_Inviare As String, ByVal nome_file_GAW As String) As String
        Try

            If DB_WS = "D" Then
                Return Scrivi_DB(File_Da_Inviare)
            ElseIf DB_WS = "A" Then
                'Invio Accessi
                Return Invia_Accessi(File_Da_Inviare, nome_file_GAW)
            End If

            Dim xmlTosend As String = "<?xml version=""1.0"" encoding=""utf-8""?> "
            xmlTosend = xmlTosend & "<SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">"
            ' Only the user name and password are XML-escaped through SecurityElement.Escape. The
            ' other settings are inserted as they are. The payload arrives already wrapped in
            ' CDATA from Invio_File in "W" mode. <nomeFile> carries the group's base file name,
            ' not the chunk's timestamped name.
            xmlTosend = xmlTosend & "<SOAP-ENV:Body><usws_fwbterminals_Run xmlns=""http://usws_fwbterminals.ws.localhost/"">" &
                                                                       "<m_UserName>" & System.Security.SecurityElement.Escape(ZPORTAL.Array_GRP(index).UserName) & "</m_UserName>" & _
                                                                       "<m_Password>" & System.Security.SecurityElement.Escape(ZPORTAL.Array_GRP(index).Password) & "</m_Password>" & _
                                                                       "<m_Company>" & ZPORTAL.Array_GRP(index).Company & "</m_Company>" & _
                                                                       "<codiceAmbiente>" & ZPORTAL.Array_GRP(index).codiceAmbiente & _
                                                                       "</codiceAmbiente><applicativo>" & ZPORTAL.Array_GRP(index).applicativo & _
                                                                       "</applicativo><codiceTracciato>" & ZPORTAL.Array_GRP(index).codiceTracciato & _
                                                                       "</codiceTracciato><codiceImpianto>" & ZPORTAL.Array_GRP(index).codiceImpianto & _
                                                                       "</codiceImpianto><postazione>" & ZPORTAL.Array_GRP(index).Nome_GRP & _
                                                                       "</postazione><nomeFile>" & ZPORTAL.Array_GRP(index).nomeFile & _
                                                                       "</nomeFile>" & "<file>" & File_Da_Inviare & "</file>" & "</usws_fwbterminals_Run></SOAP-ENV:Body></SOAP-ENV:Envelope>"

            ' The service name is appended directly to the configured URL, so any path separator
            ' must already be at the end of URL.
            Dim url As String = ZPORTAL.Array_GRP(index).URL & "usws_fwbterminals"

            ' Invio_WS_CDATA posts the envelope for this group and returns the response text,
            ' which is parsed below.
            Dim result As String = Invio_WS_CDATA(xmlTosend, index, url)

            'TRATTAR IL TOKEN RICEVUTO

            If InStr(result, "<return>") > 0 And InStr(result, "</return>") > 0 Then
                ' Takes the text between the first "<return>" and "</return>". The start is the
                ' tag position plus 8, the length of "<return>". For example, with "<return>" at
                ' 10 and "</return>" at 22, Mid starts at 18 with length 22-10-8=4. That yields
                ' "true", which becomes "TRUE".
                result = Mid(result, InStr(result, "<return>") + 8, InStr(result, "</return>") - InStr(result, "<return>") - 8)
                If UCase(result) = "TRUE" Then
                    Return "TRUE"
                Else
                    Return "FALSE"
                End If
            End If

            ' A response without both tags counts as failure, so the file goes to ERR\.
            Return "FALSE"
        Catch ex As Exception
            ' Exceptions become "FALSE" here rather than reaching Invio_File's Catch. The file
            ' still ends up in ERR\, but through the normal failure path, with its own log entry.
            WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - " & ex.Message, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return "FALSE"
        End Try
    End Function


    ''' <summary>
    ''' Reads all lines and then deletes the file. It makes up to three attempts with no pause.
    ''' Check_Cont goes 1, then 2 and 3 (both retried), then 4 (give up). It returns Nothing when
    ''' every attempt fails. A failure on Delete after a good read also discards the lines and tries
    ''' again.
    ''' </summary>
    Private Function Leggi_TMB(ByVal tmb_path As Object) As String()
        Dim linee() As String
        Dim Check_Cont As Integer = 1
        Dim found As Boolean = False
        Do Until found
            Try
                linee = File.ReadAllLines(tmb_path)
                ' Deleting right after reading keeps the same lines from being processed twice.
                ' Callers write back the lines they keep.
                File.Delete(tmb_path)
                found = True
            Catch ex As Exception
                linee = Nothing
                Check_Cont = Check_Cont + 1
                If Check_Cont <= 3 Then
                    found = False
                Else
                    found = True
                End If
                Err.Clear()
            End Try
        Loop
        Return linee
    End Function
    ''' <summary>
    ''' Has two paths. When DB_Applicativo is "ALTRO" and DB.dat exists, keyed lines become INSERT
    ''' statements taken from DB.dat sections. Otherwise fixed-column punch lines are cut using the
    ''' DB_Tracciato layout. The result is "TRUE" or "FALSE", and any exception aborts the rest of
    ''' the payload.
    ''' </summary>
    Private Function Scrivi_DB(ByVal FILE_DA_INVIARE As String) As String
        Try
            Dim Data As String
            Dim id As String
            Dim causale As String '.= c
            Dim verso As String 'Verso Timbratura = v 
            Dim OraStr As String ' .= hh:mm= H:M
            Dim Terminale As String 'Terminale = t / i

            ' CR characters are removed and the text is split on LF. Because every line ends in
            ' CRLF, the last element is empty, and both paths skip it.
            Dim dataIN() As String = FILE_DA_INVIARE.Replace(vbCr, "").Split(vbLf)
            ' DB.dat is looked up next to the application's base directory, the same place
            ' Elabora_Tracciato reads format.dat from.
            Dim DB_dat As String = IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\DB.dat"

            Dim Sqlstr As String
            'Apro Tracciati ctrl modifica DB
            If ZPORTAL.Array_GRP(index).DB_Applicativo = "ALTRO" And IO.File.Exists(DB_dat) Then
                Dim LastWriteTime_dbDat As DateTime = File.GetLastWriteTime(DB_dat)
                Dim LastTime As String = LastWriteTime_dbDat.ToString("ddMMyyyyHHmmss")
                ' DB.dat is parsed again only when its last-write time, taken to the second,
                ' differs from the value stored in ZPORTAL. Unchanged files reuse the TRACCIATI
                ' entries already loaded.
                If LastTime <> ZPORTAL.LastWriteTimeDbDAT Then
                    ZPORTAL.LastWriteTimeDbDAT = LastTime
                    ' FileShare.ReadWrite lets the file be read while another process has it open
                    ' for writing.
                    Dim fs As New FileStream(DB_dat, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim sr As New StreamReader(fs)
                    Try
                        Dim linea As String = sr.ReadLine()
                        Dim nomeTracciato As String
                        Do While Not linea Is Nothing
                            ' A line starting with "[" is a section header. The name is the line
                            ' with the brackets removed, and each key is then read with
                            ' GetINIString under the upper-cased name.
                            If Left(linea, 1) = "[" Then
                                nomeTracciato = Strings.Replace(linea, "[", "").Replace("]", "")
                                Dim trovato As Boolean
                                ' Index 0 of TRACCIATI is never used or matched. Names match
                                ' case-insensitively. A known entry is refreshed in place, and an
                                ' unknown one is appended below. Resetting Contatore to 0 forces a
                                ' new MAX query on next use.
                                For xx = 1 To ZPORTAL.TRACCIATI.Count - 1
                                    trovato = False
                                    If UCase(ZPORTAL.TRACCIATI(xx).Chiave) = UCase(nomeTracciato) Then
                                        ZPORTAL.TRACCIATI(xx).Istanza = GetINIString("ISTANZA", "", UCase(nomeTracciato), DB_dat)
                                        ZPORTAL.TRACCIATI(xx).Pwd = Tw_DeCode(GetINIString("PWD", "", UCase(nomeTracciato), DB_dat))
                                        ZPORTAL.TRACCIATI(xx).InsertSQL = GetINIString("INSERT_SQL", "", UCase(nomeTracciato), DB_dat)
                                        ZPORTAL.TRACCIATI(xx).Username = GetINIString("USER", "", UCase(nomeTracciato), DB_dat)
                                        ZPORTAL.TRACCIATI(xx).WinAuth = GetINIString("WIN_AUTH", "", UCase(nomeTracciato), DB_dat)
                                        ZPORTAL.TRACCIATI(xx).DB = GetINIString("DB", "", UCase(nomeTracciato), DB_dat)
                                        ZPORTAL.TRACCIATI(xx).Tabella = GetINIString("TABELLA", "", UCase(nomeTracciato), DB_dat)
                                        ZPORTAL.TRACCIATI(xx).Contatore = 0
                                        trovato = True
                                        Exit For
                                    End If
                                Next
                                If Not trovato Then
                                    ' ReDim Preserve to the current Count adds exactly one
                                    ' element. For example, with Count 3 (indices 0 to 2) it gives
                                    ' 4 elements, and the new entry is at index 3, which is
                                    ' Count-1.
                                    ReDim Preserve ZPORTAL.TRACCIATI(ZPORTAL.TRACCIATI.Count)
                                    ZPORTAL.TRACCIATI(ZPORTAL.TRACCIATI.Count - 1).Chiave = UCase(nomeTracciato)
                                    ZPORTAL.TRACCIATI(ZPORTAL.TRACCIATI.Count - 1).Istanza = GetINIString("ISTANZA", "", UCase(nomeTracciato), DB_dat)
                                    ZPORTAL.TRACCIATI(ZPORTAL.TRACCIATI.Count - 1).Pwd = Tw_DeCode(GetINIString("PWD", "", UCase(nomeTracciato), DB_dat))
                                    ZPORTAL.TRACCIATI(ZPORTAL.TRACCIATI.Count - 1).InsertSQL = GetINIString("INSERT_SQL", "", UCase(nomeTracciato), DB_dat)
                                    ZPORTAL.TRACCIATI(ZPORTAL.TRACCIATI.Count - 1).Username = GetINIString("USER", "", UCase(nomeTracciato), DB_dat)
                                    ZPORTAL.TRACCIATI(ZPORTAL.TRACCIATI.Count - 1).WinAuth = GetINIString("WIN_AUTH", "", UCase(nomeTracciato), DB_dat)
                                    ZPORTAL.TRACCIATI(ZPORTAL.TRACCIATI.Count - 1).DB = GetINIString("DB", "", UCase(nomeTracciato), DB_dat)
                                    ZPORTAL.TRACCIATI(ZPORTAL.TRACCIATI.Count - 1).Tabella = GetINIString("TABELLA", "", UCase(nomeTracciato), DB_dat)
                                    ZPORTAL.TRACCIATI(ZPORTAL.TRACCIATI.Count - 1).Contatore = 0
                                End If
                            End If
                            linea = sr.ReadLine()
                        Loop
                        sr.Close()
                        sr.Dispose()
                    Finally
                        If Not sr Is Nothing Then sr.Dispose()
                    End Try
                    fs.Close()
                End If
                Dim conn As SqlConnection = Nothing
                Dim DB_Connect_Str As String
                ' For each configured trace, all input lines are scanned. The connection is opened
                ' only when the first line with that key appears.
                For t As Integer = 1 To ZPORTAL.TRACCIATI.Count - 1
                    Dim aperturaDB As Boolean
                    ' A VB local declared without an initializer inside a loop keeps its value
                    ' between iterations. This line therefore closes the connection opened for the
                    ' previous trace, and the next line clears the flag.
                    If aperturaDB Then conn.Close()
                    aperturaDB = False
                    For j = 0 To dataIn.Count - 1
                        If Not dataIn(j).Trim() = "" Then
                            ' A line has the form "<key>!<values>", and the key is everything
                            ' before the first "!". A non-blank line with no "!" gives InStr 0 and
                            ' Left(..., -1), which throws and fails the whole payload.
                            If Left(dataIn(j), InStr(dataIn(j), "!") - 1) = ZPORTAL.TRACCIATI(t).Chiave Then
                                If Not aperturaDB Then
                                    ZPORTAL.TRACCIATI(t).Contatore = 0
                                    If ZPORTAL.TRACCIATI(t).WinAuth = "Y" Then
                                        DB_Connect_Str = "Data Source=" & ZPORTAL.TRACCIATI(t).Istanza & ";Initial Catalog=" & ZPORTAL.TRACCIATI(t).DB & ";Integrated Security=true;"
                                    Else
                                        DB_Connect_Str = "Data Source=" & ZPORTAL.TRACCIATI(t).Istanza & ";Initial Catalog=" & ZPORTAL.TRACCIATI(t).DB & ";User ID=" & ZPORTAL.TRACCIATI(t).Username & ";Password=" & ZPORTAL.TRACCIATI(t).Pwd & ""
                                    End If
                                    conn = New SqlConnection(DB_Connect_Str)
                                    conn.Open()
                                    aperturaDB = True
                                End If
                                ' The counter field is written between pipes, as in "|ID|". When a
                                ' trace's counter is 0, its next value is MAX(field)+1 from the
                                ' trace's table, and a NULL maximum gives 1. For example, a
                                ' maximum of 41 gives 42 for this line and 43 for the next.
                                If dataIn(j).Contains("|") And ZPORTAL.TRACCIATI(t).Contatore = 0 Then
                                    Dim nome_campo_contatore As String = Mid(dataIn(j), InStr(dataIn(j), "|") + 1)
                                    ' Mid takes the text after the first "|", and Left cuts it
                                    ' before the next "|". For example, "K!'a',|ID|,'b'" gives
                                    ' "ID|,'b'" and then "ID".
                                    nome_campo_contatore = Left(nome_campo_contatore, InStr(nome_campo_contatore, "|") - 1)
                                    nome_campo_contatore = Strings.Replace(nome_campo_contatore, "|", "")
                                    ZPORTAL.TRACCIATI(t).nome_campo_contatore = nome_campo_contatore
                                    Dim Contatore_SQL As String = "Select Max(" & nome_campo_contatore & ") from " & ZPORTAL.TRACCIATI(t).Tabella
                                    Dim cmd_cont As SqlCommand = New SqlCommand(Contatore_SQL, conn)
                                    Dim reader_cont As SqlDataReader = cmd_cont.ExecuteReader()
                                    Dim valore_contatore As Integer = 0
                                    Do While reader_cont.Read()
                                        If IsDBNull(reader_cont(0)) Then
                                            valore_contatore = 0
                                        Else
                                            valore_contatore = reader_cont(0)
                                        End If
                                    Loop
                                    reader_cont.Close()
                                    ZPORTAL.TRACCIATI(t).Contatore = valore_contatore + 1
                                End If
                                ' The "|name|" placeholder is replaced with the current counter. A
                                ' line without the placeholder is left unchanged, but the counter
                                ' still goes up after the insert.
                                dataIn(j) = Strings.Replace(dataIn(j), "|" & ZPORTAL.TRACCIATI(t).nome_campo_contatore & "|", ZPORTAL.TRACCIATI(t).Contatore)
                                ' The statement is InsertSQL, then the line without "<key>!", then
                                ' ")". For example, "INSERT INTO T (A,B) VALUES (" with the line
                                ' "K!1,'x'" gives "INSERT INTO T (A,B) VALUES (1,'x')".
                                Dim cmd As SqlCommand = New SqlCommand(ZPORTAL.TRACCIATI(t).InsertSQL & Strings.Replace(dataIn(j), ZPORTAL.TRACCIATI(t).Chiave & "!", "") & ")", conn)
                                cmd.ExecuteNonQuery()
                                ZPORTAL.TRACCIATI(t).Contatore = ZPORTAL.TRACCIATI(t).Contatore + 1
                            End If
                        End If
                    Next
                Next
                ' The "ALTRO" path ends here and never reaches the standard punch path below.
                Return "TRUE"
            End If

            'Scrivo Timbratura
            If ZPORTAL.Array_GRP(index).DB_Tracciato = "" Or ZPORTAL.Array_GRP(index).DB_Entrata = "" Or ZPORTAL.Array_GRP(index).DB_Uscita = "" Then
                WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - Scrivi_DB - Format Error", ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
                Return "FALSE"
            End If
            Dim DB_Connect_Str_Std As String
            If ZPORTAL.Array_GRP(index).DB_WIN_AUTH = "Y" Then
                DB_Connect_Str_Std = "Data Source=" & ZPORTAL.Array_GRP(index).Istanza & ";Initial Catalog=" & ZPORTAL.Array_GRP(index).Database & ";Integrated Security=true;"
            Else
                DB_Connect_Str_Std = "Data Source=" & ZPORTAL.Array_GRP(index).Istanza & ";Initial Catalog=" & ZPORTAL.Array_GRP(index).Database & ";User ID=" & ZPORTAL.Array_GRP(index).DB_Utente & ";Password=" & ZPORTAL.Array_GRP(index).DB_Password & ""
            End If
            Dim conn_std As SqlConnection = New SqlConnection(DB_Connect_Str_Std)
            conn_std.Open()
            For j = 0 To dataIn.Count - 1
                ' Only completely empty lines are skipped. A line of spaces goes through parsing,
                ' fails on its fields and is logged as not inserted.
                If dataIn(j) <> "" Then
                    Dim DataErrata As Boolean = False
                    If InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "n") > 0 Then
                        ' Each field is located by its letter in DB_Tracciato. The first
                        ' occurrence gives the start and the last occurrence gives the end. For
                        ' example, in the layout "nnnnnnnnnnttttggmmaaHHMM" the id is
                        ' Mid(line,1,10) and the terminal is Mid(line,11,4). A layout without "n"
                        ' marks every line as bad.
                        id = Trim(Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "n"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "n") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "n") + 1))
                    Else
                        DataErrata = True
                    End If
                    If InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "t") > 0 Then
                        ' The terminal is read from "t" columns, or from "i" columns when the
                        ' layout has no "t". With neither, Terminale stays unset.
                        Terminale = Trim(Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "t"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "t") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "t") + 1))
                    ElseIf InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "i") > 0 Then
                        Terminale = Trim(Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "i"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "i") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "i") + 1))
                    End If
                    If InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "c") > 0 Then
                        causale = Trim(Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "c"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "c") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "c") + 1))
                    End If
                    If InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "v") > 0 Then
                        verso = Trim(Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "v"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "v") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "v") + 1))
                    End If
                    ' A date needs all three of "g", "m" and "a" in the layout. Otherwise the line
                    ' is marked bad and skipped.
                    If InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "g") > 0 And InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "m") > 0 And InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "a") > 0 Then
                        Dim day As String = Trim(Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "g"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "g") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "g") + 1))
                        Dim month As String = Trim(Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "m"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "m") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "m") + 1))
                        Dim year As String = Trim(Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "a"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "a") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "a") + 1))
                        ' In the "PTM" branch a two-digit year YY becomes "20YY" and a one-digit
                        ' month gains a leading zero, giving "dd/mm/yyyy". New DateTime throws on
                        ' impossible values, which fails the whole payload rather than only this
                        ' line.
                        If ZPORTAL.Array_GRP(index).DB_Applicativo = "PTM" Then
                            If Len(year) = 2 Then
                                year = "20" & year
                            End If
                            If Len(month) = 1 Then
                                month = Right("00" & month, 2)
                            End If
                            data = day & "/" & month & "/" & year
                            Dim DataTest As New DateTime(year, month, day)
                            If Not IsDate(DataTest) Then
                                DataErrata = True
                            End If
                        Else
                            ' In the other branch the year is cut to its last two digits and a
                            ' one-digit month is padded, giving "yymmdd". The day is used exactly
                            ' as it was cut from the line.
                            If Len(year) >= 2 Then
                                year = Right(year, 2)
                            End If
                            If Len(month) = 1 Then
                                month = Right("00" & month, 2)
                            End If
                            data = year & month & day
                        End If
                    Else
                        DataErrata = True
                    End If
                    ' The time needs both "H" and "M" in the layout. The "PTM" branch gives
                    ' "HH:MM", and the other branch gives "HHMM00", with seconds always zero.
                    If InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "H") > 0 And InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "M") > 0 Then
                        If ZPORTAL.Array_GRP(index).DB_Applicativo = "PTM" Then
                            OraStr = Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "H"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "H") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "H") + 1) & ":" & Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "M"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "M") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "M") + 1)
                        Else
                            OraStr = Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "H"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "H") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "H") + 1) & Mid(dataIn(j), InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "M"), InStrRev(ZPORTAL.Array_GRP(index).DB_Tracciato, "M") - InStr(ZPORTAL.Array_GRP(index).DB_Tracciato, "M") + 1) & "00"
                        End If
                    Else
                        DataErrata = True
                    End If
                    If Not DataErrata Then
                        If ZPORTAL.Array_GRP(index).DB_Applicativo = "PTM" Then
                            ' The employee is looked up by badge in either badge column. The id is
                            ' left-padded with zeros to 10 characters, so "1234" becomes
                            ' "0000001234". All parameters are added once here and reused as
                            ' CommandText changes on the same command.
                            Sqlstr = "Select ID_Dipendente from easy.Anagrafica_Dipendente where Badge=@badge or Badge2= @badge"
                            Dim cmd_id As SqlCommand = New SqlCommand(Sqlstr, conn_std)
                            cmd_id.Parameters.AddWithValue("@badge", Right("0000000000" & id, 10))
                            cmd_id.Parameters.AddWithValue("@data", data)
                            cmd_id.Parameters.AddWithValue("@ora", OraStr)
                            cmd_id.Parameters.AddWithValue("@terminale", Right(Terminale, 10))
                            cmd_id.Parameters.AddWithValue("@causale", Right("0000" & causale, 4))
                            Dim reader_id As SqlDataReader = cmd_id.ExecuteReader()

                            Dim id_dip As Integer = 0
                            Dim id_timbr As Integer = 0
                            ' When several rows match, the last one read wins. No row leaves
                            ' id_dip at 0.
                            Do While reader_id.Read()
                                id_dip = reader_id(0)
                            Loop
                            reader_id.Close()
                            ' A known employee is checked for the same date and time first in
                            ' Timbrature, then in Timbrature_Variate. Only when both counts are 0
                            ' does the punch go to Timbrature. Otherwise it goes to
                            ' Timbrature_Appoggio with status "3022". Direction is -1 when verso
                            ' equals DB_Entrata and 0 otherwise.
                            If id_dip > 0 Then
                                Sqlstr = "Select Count(*) from easy.Timbrature where Cod_Dipendente=" & id_dip & " And Data=@data and Ora=@ora"
                                cmd_id.CommandText = Sqlstr

                                id_timbr = cmd_id.ExecuteScalar()
                                If id_timbr = 0 Then
                                    Sqlstr = "Select Count(*) from easy.Timbrature_Variate where Cod_Dipendente=" & id_dip & " And Data=@data and Ora=@ora"
                                    cmd_id.CommandText = Sqlstr
                                    id_timbr = cmd_id.ExecuteScalar()
                                    If id_timbr = 0 Then
                                        cmd_id.CommandText = "INSERT INTO [easy].[Timbrature] ([COD_DIPENDENTE],[POSIZIONE],[COD_TERMINALE],[DATA],[ORA],[VERSO],[CAUSALE]) " & _
                                                                 "VALUES (" & id_dip & ",0,@terminale,@data,@ora," & IIf(verso = ZPORTAL.Array_GRP(index).DB_Entrata, -1, 0) & ",@causale" & ")"
                                        cmd_id.ExecuteNonQuery()
                                    Else
                                        cmd_id.CommandText = "INSERT INTO [easy].[Timbrature_Appoggio] ([BADGE],[CODICE_TERMINALE],[DATA],[ORA],[VERSO],[CAUSALE],[STATO]) " & _
                                                                 "VALUES (@badge,@terminale,@data,@ora," & IIf(verso = ZPORTAL.Array_GRP(index).DB_Entrata, -1, 0) & ",@causale,'" & "3022" & "')"
                                        cmd_id.ExecuteNonQuery()
                                    End If
                                Else
                                    cmd_id.CommandText = "INSERT INTO [easy].[Timbrature_Appoggio] ([BADGE],[CODICE_TERMINALE],[DATA],[ORA],[VERSO],[CAUSALE],[STATO]) " & _
                                                                 "VALUES (@badge,@terminale,@data,@ora," & IIf(verso = ZPORTAL.Array_GRP(index).DB_Entrata, -1, 0) & ",@causale,'" & "3022" & "')"
                                    cmd_id.ExecuteNonQuery()
                                End If
                            Else
                                ' A badge with no matching employee goes to Timbrature_Appoggio
                                ' with status "1000" instead.
                                cmd_id.CommandText = "INSERT INTO [easy].[Timbrature_Appoggio] ([BADGE],[CODICE_TERMINALE],[DATA],[ORA],[VERSO],[CAUSALE],[STATO]) " & _
                                                                "VALUES (@badge,@terminale,@data,@ora," & IIf(verso = ZPORTAL.Array_GRP(index).DB_Entrata, -1, 0) & ",@causale,'" & "1000" & "')"
                                cmd_id.ExecuteNonQuery()
                            End If
                        Else
                            'SAVI
                            Sqlstr = "Select NBADGE_CODDIP,NBADGE_SOC from NBADGE where " & _
                                            "NBADGE_NBA=@nba and " & _
                                            "NBADGE_DTA_VAL1 <= @dta " & _
                                            "and NBADGE_DTA_VAL2 >=@dta"

                            ' The badge lookup is limited to its validity range. The id is
                            ' right-padded with spaces to 15 characters, and the yymmdd date
                            ' becomes the number 20yymmdd through CLng.
                            Dim cmd_id As SqlCommand = New SqlCommand(Sqlstr, conn_std)
                            cmd_id.Parameters.AddWithValue("@nba", Left(id & Space(15), 15))
                            cmd_id.Parameters.AddWithValue("@dta", CLng("20" & data))
                            Dim reader_id As SqlDataReader = cmd_id.ExecuteReader()

                            Dim id_soc As String = ""
                            Dim id_dip As String = ""
                            Dim id_timbr As Integer = 0
                            ' The last row wins. The two values are zero-padded to 7 and 6
                            ' characters. With no row both stay "", which chooses the second
                            ' INSERT below.
                            Do While reader_id.Read()
                                id_soc = Right("0000000" & reader_id(0), 7)
                                id_dip = Right("000000" & Trim(reader_id(1)), 6)
                            Loop
                            reader_id.Close()

                            ' The key is " 0000", then the first two characters of the line, then
                            ' the id padded to 16, then yymmdd and HHMM00, then "13" when the
                            ' trimmed line ends in "M" and "09" otherwise.
                            Dim key_timbr As String = " 0000" & Left(dataIn(j), 2) & Left(id & Space(16), 16) & data & OraStr & IIf(Right(Trim(dataIn(j)), 1) = "M", "13", "09")

                            Sqlstr = "Select Count(*) from TTMI where TTMI_KEY=@key"
                            cmd_id.CommandText = Sqlstr
                            ' These parameters are added before the count query runs. It uses only
                            ' @key, but the INSERT below reuses the same command and needs the
                            ' rest.
                            cmd_id.Parameters.AddWithValue("@key", key_timbr)
                            cmd_id.Parameters.AddWithValue("@soc", "0000" & Left(dataIn(j), 2))
                            cmd_id.Parameters.AddWithValue("@anagr", Left(id & Space(16), 16))
                            cmd_id.Parameters.AddWithValue("@data", data)
                            cmd_id.Parameters.AddWithValue("@ora", OraStr)
                            cmd_id.Parameters.AddWithValue("@numor", Right("00000" & Terminale, 5))
                            ' @extra is the last two characters of causale, or two spaces when
                            ' those are "00".
                            cmd_id.Parameters.AddWithValue("@extra", IIf(Right(causale, 2) = "00", "  ", Right(causale, 2)))
                            cmd_id.Parameters.AddWithValue("@codpers", id_dip)
                            cmd_id.Parameters.AddWithValue("@socorig", id_soc)
                            id_timbr = cmd_id.ExecuteScalar()
                            ' A key already present in TTMI means the line is skipped without a
                            ' log entry, and the payload still counts as "TRUE".
                            If id_timbr = 0 Then
                                If id_soc <> "" Then
                                    ' With a found badge the row carries "A" and the looked-up
                                    ' codes. The branch below uses "B" and blanks. In both, the
                                    ' "M" suffix gives "1"/"3", otherwise "0"/"9", and E_U is 1
                                    ' for DB_Entrata and 2 otherwise.
                                    cmd_id.CommandText = "INSERT INTO [TTMI] ([TTMI_KEY],[TTMI_TIMBR],[TTMI_SOC],[TTMI_ANAGR],[TTMI_DATA],[TTMI_TIME],[TTMI_TIPOREC1]," & _
                                                            "[TTMI_TIPOREC2],[TTMI_E_U],[TTMI_NUMOR],[TTMI_NPASTI],[TTMI_EXTRA],[TTMI_GSTF],[TTMI_ALLE_DALLE]," & _
                                                            "[TTMI_CANTIERE],[TTMI_TIPO],[TTMI_NTMENSA],[TTMI_FLAG_CANC],[TTMI_NUM_TIMBR],[TTMI_GST_FORZ]," & _
                                                            "[TTMI_PROV],[TTMI_MODIF_TIMBR],[TTMI_FITTIZIA],[TTMI_SHIFT_DATA],[TTMI_SHIFT_TIME]," & _
                                                            "[TTMI_TKEY],[TTMI_GHOST],[TTMI_SOC_ORIG],[TTMI_CODPERS],[TTMI_FILLER],[TTMI_SOGGETTO]) " & _
                                                "VALUES (@key,' ',@soc,@anagr,@data,@ora,'" & IIf(Right(Trim(dataIn(j)), 1) = "M", "1", "0") & _
                                                            "' , '" & IIf(Right(Trim(dataIn(j)), 1) = "M", "3", "9") & "','" & IIf(verso = ZPORTAL.Array_GRP(index).DB_Entrata, 1, 2) & "',@numor,0,0,@extra,'" & Space(4) & "','" & Space(6) & "','" & Space(1) & "',0,'" & Space(1) & "',0,'" & Space(1) & "','" & Space(3) & "','" & Space(4) & "','" & Space(1) & "','" & Space(6) & "','" & Space(4) & "','A','" & Space(1) & "',@codpers,@socorig,'" & Space(20) & "','" & Space(16) & "')"
                                    cmd_id.ExecuteNonQuery()
                                Else
                                    cmd_id.CommandText = "INSERT INTO [TTMI] ([TTMI_KEY],[TTMI_TIMBR],[TTMI_SOC],[TTMI_ANAGR],[TTMI_DATA],[TTMI_TIME],[TTMI_TIPOREC1]," & _
                                                            "[TTMI_TIPOREC2],[TTMI_E_U],[TTMI_NUMOR],[TTMI_NPASTI],[TTMI_EXTRA],[TTMI_GSTF],[TTMI_ALLE_DALLE]," & _
                                                            "[TTMI_CANTIERE],[TTMI_TIPO],[TTMI_NTMENSA],[TTMI_FLAG_CANC],[TTMI_NUM_TIMBR],[TTMI_GST_FORZ]," & _
                                                            "[TTMI_PROV],[TTMI_MODIF_TIMBR],[TTMI_FITTIZIA],[TTMI_SHIFT_DATA],[TTMI_SHIFT_TIME]," & _
                                                            "[TTMI_TKEY],[TTMI_GHOST],[TTMI_SOC_ORIG],[TTMI_CODPERS],[TTMI_FILLER],[TTMI_SOGGETTO]) " & _
                                                "VALUES (@key,' ',@soc,@anagr,@data,@ora,'" & IIf(Right(Trim(dataIn(j)), 1) = "M", "1", "0") & _
                                                            "' , '" & IIf(Right(Trim(dataIn(j)), 1) = "M", "3", "9") & "','" & IIf(verso = ZPORTAL.Array_GRP(index).DB_Entrata, 1, 2) & "',@numor,0,0,@extra,'" & Space(4) & "','" & Space(6) & "','" & Space(1) & "',0,'" & Space(1) & "',0,'" & Space(1) & "','" & Space(3) & "','" & Space(4) & "','" & Space(1) & "','" & Space(6) & "','" & Space(4) & "','B','" & Space(1) & "','" & Space(6) & "','" & Space(7) & "','" & Space(20) & "','" & Space(16) & "')"
                                    cmd_id.ExecuteNonQuery()
                                End If
                            End If
                        End If
                    Else
                        ' Lines missing required fields are logged one by one and skipped, and the
                        ' rest of the payload continues.
                        WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - Scrivi_Timbratura " & dataIn(j) & " NOT INSERTED", ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
                    End If
                End If
            Next
            ' Reaching this point means every line was either written or logged. An exception on
            ' any line returns "FALSE", and Invio_File then moves the whole chunk to ERR\. Rows
            ' already written stay, so a retry depends on the duplicate checks above.
            conn_std.Close()
            Return "TRUE"
        Catch ex As Exception
            WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - Scrivi_DB " & ex.Message, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return "FALSE"
        End Try
    End Function

    ''' <summary>
    ''' Finds the format whose name fills columns 1 to 10 of a format.dat line. From that line it
    ''' takes the pattern from columns 43 to 107, the entry code from 108 to 110 and the exit code
    ''' from 112 to 114. It returns the expanded layout. A missing file, no match or an error all
    ''' give "".
    ''' </summary>
    Private Function Elabora_Tracciato(ByVal Nome_Tracciato As String) As String
        Try
            Dim output As String = ""
            Dim format() As String
            Dim DB_Entrata_Inside As String = ""
            Dim DB_Uscita_Inside As String = ""
            Dim databruta As String = ""
            Dim mul As Double
            If IO.File.Exists(IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\format.dat") Then
                format = IO.File.ReadAllLines(IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\format.dat")
                For x = 0 To format.Count - 1
                    ' Names are compared trimmed and case-insensitively, and the first matching
                    ' line wins.
                    If Trim(UCase(Nome_Tracciato)) = Trim(UCase(Left(format(x), 10))) Then
                        DB_Entrata_Inside = Trim(Mid(format(x), 108, 3))
                        output = Trim(Mid(format(x), 43, 65))
                        DB_Uscita_Inside = Trim(Mid(format(x), 112, 3))
                        Exit For
                    End If
                Next
                ' With no match, output stays "" and the empty databruta is returned. DB_Entrata
                ' and DB_Uscita keep their earlier values.
                If output <> "" Then
                    ZPORTAL.Array_GRP(index).DB_Entrata = DB_Entrata_Inside
                    ZPORTAL.Array_GRP(index).DB_Uscita = DB_Uscita_Inside
                    ' Pattern expansion. "%" starts a field, optional digits set its width and "-"
                    ' is ignored. A field letter emits that letter width times, and any other
                    ' character is copied as it is. For example, "%10n%t%2g" gives ten "n", four
                    ' "t" and "gg". Default widths are t 4, i 3, n 10, g/m/a/H/M 2, c 6 and b 1.
                    Dim steppa As Boolean = False
                    Dim array_dati() As Char = output.ToCharArray()
                    Dim cache As String = ""
                    For u = 0 To array_dati.Count - 1
                        If array_dati(u) = "%" Then
                            steppa = True
                        Else
                            If steppa = True Then
                                ' Digits after "%" build up in cache. A second "%" only keeps the
                                ' field open, and an unknown letter is dropped with the state
                                ' reset.
                                If IsNumeric(array_dati(u)) Or array_dati(u) = "-" Then
                                    If array_dati(u) <> "-" Then
                                        cache = cache & array_dati(u)
                                    End If
                                Else
                                    Dim Char_struttura As String
                                    Char_struttura = array_dati(u).ToString()
                                    If Char_struttura = "t" Then
                                        If cache <> "" Then
                                            ' For "t" any digits are used as they are, so "%0t"
                                            ' emits nothing. For the other letters a width of 0
                                            ' leaves mul unchanged, so it repeats the previous
                                            ' field's width.
                                            mul = Val(cache)
                                        Else
                                            mul = 4
                                        End If
                                        databruta = databruta & New String(array_dati(u).ToString(), mul)
                                    ElseIf Char_struttura = "i" Then
                                        If cache <> "" Then
                                            If Val(cache) > 0 Then
                                                mul = Val(cache)
                                            End If
                                        Else
                                            mul = 3
                                        End If
                                        databruta = databruta & New String(array_dati(u).ToString(), mul)
                                    ElseIf Char_struttura = "n" Then
                                        If cache <> "" Then
                                            If Val(cache) > 0 Then
                                                mul = Val(cache)
                                            End If
                                        Else
                                            mul = 10
                                        End If
                                        databruta = databruta & New String(array_dati(u).ToString(), mul)
                                    ElseIf Char_struttura = "v" Then
                                        ' The direction field's width always equals the length of
                                        ' the trimmed entry code, and any digits are ignored. For
                                        ' example, an entry code "E" gives one "v".
                                        databruta = databruta & New String(array_dati(u).ToString(), DB_Entrata_Inside.Trim.Length)
                                    ElseIf Char_struttura = "g" Then
                                        If cache <> "" Then
                                            If Val(cache) > 0 Then
                                                mul = Val(cache)
                                            End If
                                        Else
                                            mul = 2
                                        End If
                                        databruta = databruta & New String(array_dati(u).ToString(), mul)
                                    ElseIf Char_struttura = "m" Then
                                        If cache <> "" Then
                                            If Val(cache) > 0 Then
                                                mul = Val(cache)
                                            End If
                                        Else
                                            mul = 2
                                        End If
                                        databruta = databruta & New String(array_dati(u).ToString(), mul)
                                    ElseIf Char_struttura = "a" Then
                                        If cache <> "" Then
                                            If Val(cache) > 0 Then
                                                mul = Val(cache)
                                            End If
                                        Else
                                            mul = 2
                                        End If
                                        ' The year is capped at four positions, so "%6a" still
                                        ' gives "aaaa".
                                        If mul > 4 Then
                                            mul = 4
                                        End If
                                        databruta = databruta & New String(array_dati(u).ToString(), mul)
                                    ElseIf Char_struttura = "H" Then
                                        If cache <> "" Then
                                            If Val(cache) > 0 Then
                                                mul = Val(cache)
                                            End If
                                        Else
                                            mul = 2
                                        End If
                                        databruta = databruta & New String(array_dati(u).ToString(), mul)
                                    ElseIf Char_struttura = "M" Then
                                        If cache <> "" Then
                                            If Val(cache) > 0 Then
                                                mul = Val(cache)
                                            End If
                                        Else
                                            mul = 2
                                        End If
                                        databruta = databruta & New String(array_dati(u).ToString(), mul)
                                    ElseIf Char_struttura = "c" Then
                                        If cache <> "" Then
                                            If Val(cache) > 0 Then
                                                mul = Val(cache)
                                            End If
                                        Else
                                            mul = 6
                                        End If
                                        databruta = databruta & New String(array_dati(u).ToString(), mul)
                                    ElseIf Char_struttura = "b" Then
                                        If cache <> "" Then
                                            If Val(cache) > 0 Then
                                                mul = Val(cache)
                                            End If
                                        Else
                                            mul = 1
                                        End If
                                        databruta = databruta & New String(array_dati(u).ToString(), mul)
                                    End If
                                    cache = ""
                                    steppa = False
                                End If
                            Else
                                ' Literal characters keep their places in the layout. The
                                ' positions found later by InStr then match the columns in each
                                ' data line.
                                databruta = databruta & array_dati(u)
                                steppa = False
                                cache = ""
                            End If
                        End If
                    Next
                End If
                Return databruta
            Else
                WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - Elabora_Tracciato " & IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\format.dat NOT FOUND", ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
                Return ""
            End If
        Catch ex As Exception
            WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - Elabora_Tracciato " & ex.Message, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 0)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Posts transactions to the group's GAW_URL plus "gaws_ftransbatch". An empty GAW_URL gives
    ''' "FALSE" at once, so every file goes to ERR\. "TRUE" is returned only when the reply's return
    ''' text starts with "OK" in any case.
    ''' </summary>
    Private Function Invia_Accessi(ByVal file_da_inviare As String, ByVal nome_file_da_inviare As String) As String
        Try

            If ZPORTAL.Array_GRP(index).GAW_URL = "" Then
                Return "FALSE"
            End If

            Dim xmlTosend As String = "<?xml version=""1.0"" encoding=""utf-8""?> "
            xmlTosend = xmlTosend & "<SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">"
            ' Here m_Company carries codiceAmbiente and pANMACTER carries ID_Group. pFileName is
            ' the chunk's own file name. The payload always goes inside CDATA, whatever the mode.
            xmlTosend = xmlTosend & "<SOAP-ENV:Body><gaws_ftransbatch_Run xmlns=""http://gaws_ftransbatch.ws.localhost/"">" & _
                                                                   "<m_UserName>" & System.Security.SecurityElement.Escape(ZPORTAL.Array_GRP(index).UserName) & "</m_UserName>" & _
                                                                   "<m_Password>" & System.Security.SecurityElement.Escape(ZPORTAL.Array_GRP(index).Password) & "</m_Password>" & _
                                                                   "<m_Company>" & ZPORTAL.Array_GRP(index).codiceAmbiente & _
                                                                   "</m_Company><pANMACTER>" & ZPORTAL.Array_GRP(index).ID_Group & _
                                                                   "</pANMACTER><pIDSYSTEM>" & ZPORTAL.Array_GRP(index).codiceImpianto & _
                                                                   "</pIDSYSTEM><pFileName>" & nome_file_da_inviare & _
                                                                   "</pFileName><pTransactions><![CDATA[" & file_da_inviare & "]]></pTransactions></gaws_ftransbatch_Run></SOAP-ENV:Body></SOAP-ENV:Envelope>"

            Dim url As String = ZPORTAL.Array_GRP(index).GAW_URL & "gaws_ftransbatch"

            Dim result As String = Invio_WS_CDATA(xmlTosend, index, url)

            If InStr(result, "<return>") > 0 And InStr(result, "</return>") > 0 Then
                ' This is the same extraction as in Send_WebService: Mid starts 8 characters after
                ' "<return>" and stops before "</return>".
                result = Mid(result, InStr(result, "<return>") + 8, InStr(result, "</return>") - InStr(result, "<return>") - 8)
                ' Only the first two characters are checked. For example, "ok: 12" counts as
                ' success, while "ERROR 3" fails and is logged along with the reply text.
                If UCase(Left(result, 2)) = "OK" Then
                    WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - INVIO FILE GAW: " & ZPORTAL.Array_GRP(index).ID_Group & " AVVENUTA CON SUCCESSO" & result, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                    Return "TRUE"
                Else
                    WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - INVIO FILE GAW: " & ZPORTAL.Array_GRP(index).ID_Group & " FALLITO " & result, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                    Return "FALSE"
                End If
            Else
                WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - INVIO FILE GAW: " & ZPORTAL.Array_GRP(index).ID_Group & " FALLITO " & result, ZPORTAL.Array_GRP(index).Path & "LOG\ZPORTAL.log", 1)
                Return "FALSE"
            End If
        Catch ex As Exception
            ' Exceptions are logged with an empty log path and returned as "FALSE". Invio_File
            ' then moves the file to ERR\.
            WriteToEventLog(ZPORTAL.Array_GRP(index).Nome_GRP & " - Invia_Accessi - " & ex.Message, "", 0)
            Return "FALSE"
        End Try
    End Function
End Class
