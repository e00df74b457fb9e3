' Sends queued e-mails from the GST_EMAIL_OUTBOX table over SMTP and removes each one once it has
' been handled. R_SendAll reads the outbox with priority rows first and passes each id to
' R_SendById. R_SendById rereads the row and uses its expiry, active, error and status columns to
' choose whether to skip, delete or send it. Before sending, it claims the row with CSTATUS '01'
' and today's date, loads the SMTP config and the attachment and embedded rows, and calls
' SendMail. Sent, expired and stale inactive rows are deleted along with their child rows, while a
' claimed row that then fails is reset to '00' with LFLAG_ERROR set. Each method collects its
' errors in an R_Exception and throws them only at its end.
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime

Imports R_BackEnd
Imports R_Common

Public Class R_Sender

    ''' <summary>
    ''' Sends every outbox row, or only priority rows when llJustPriority is True, one id at a time
    ''' through R_SendById. Only a failure of the outbox query itself is added to loEx and rethrown
    ''' after the final log line.
    ''' </summary>
    Sub R_SendAll(Optional ByVal llJustPriority As Boolean = False)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()

        EmailEngineLogger.Log.Info("Start function R_SendAll")
        Try
            EmailEngineLogger.Log.Debug("Get Email from Db")
            Dim lcSQL As String = "Select * from GST_EMAIL_OUTBOX (nolock) "
            If llJustPriority Then
                lcSQL &= " where LFLAG_PRIORITY=1 "
            End If
            ' Priority rows come first. Within each priority, the ascending CSTATUS order puts
            ' unclaimed '00' rows before rows already at '01'.
            lcSQL &= " order by LFLAG_PRIORITY desc, CSTATUS "

            ' Only the ids from this list are used, because R_SendById reads each row again and
            ' takes its own decisions from that fresh copy.
            Dim loListEmailDTO As List(Of EmailDTO) = loDb.SqlExecObjectQuery(Of EmailDTO)(lcSQL)
            For Each loEmailDTO As EmailDTO In loListEmailDTO
                ' A failure for one row is logged at Debug level and is not added to loEx, so the
                ' loop moves on and the remaining rows are still tried.
                Try
                    EmailEngineLogger.Log.Info("call R_SendById(" & loEmailDTO.CEMAIL_SUBJECT?.Trim() & " id:" & loEmailDTO.CEMAIL_ID.Trim() & ")")
                    Me.R_SendById(loEmailDTO.CEMAIL_ID)
                Catch ex As Exception
                    EmailEngineLogger.Log.Debug("Start Error, but next record")
                    EmailEngineLogger.Log.Debug(ex)
                    EmailEngineLogger.Log.Debug("End Error, but next record")
                End Try
            Next
        Catch ex As Exception
            loEx.Add(ex)
            EmailEngineLogger.Log.Error(ex)
        End Try
        EmailEngineLogger.Log.Info("End function R_SendAll")
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Handles one outbox row and keeps its sending and deleting steps on a single connection. Each
    ''' GoTo EndProcess leaves the Try block, so the Finally block closes that connection before the
    ''' EndProcess code runs. Errors found along the way are collected, written back to the row when
    ''' present, and thrown at the end.
    ''' </summary>
    Sub R_SendById(ByVal pcId As String)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loCon As Common.DbConnection
        Dim lcSQL As String

        Dim loEmailDTO As EmailDTO
        Dim loEmailConfigDTO As EmailConfigDTO = Nothing

        EmailEngineLogger.Log.Info("Start function R_SendById")
        Try
            EmailEngineLogger.Log.Debug("Get Email header from db")
            ' This connection is shared by the row read, the claim update, the config, attachment
            ' and embedded reads, and the three deletes.
            loCon = loDb.GetConnection("")

            ' Style 112 of convert gives CCREATE_DATE as yyyyMMdd, so it can be compared as a
            ' string with today's date further down.
            lcSQL = "Select *, CCREATE_DATE=convert(varchar(8), DCREATE_DATE,112) from GST_EMAIL_OUTBOX where CEMAIL_ID={0}"
            loEmailDTO = loDb.SqlExecObjectQuery(Of EmailDTO)(lcSQL, loCon, False, pcId.Trim()).FirstOrDefault

            If loEmailDTO Is Nothing Then
                loEx.Add("001", "Email with Id " & pcId.Trim() & " not found")
                ' No update or delete matches a missing row, but error 001 still reaches the
                ' caller through ThrowExceptionIfErrors.
                GoTo EndProcess
            End If

            EmailEngineLogger.Log.Debug("Check Valid Date :" & loEmailDTO.CVALID_UNTIL?.Trim())
            ' Fixed-width yyyyMMdd strings sort in calendar order, so a string compare acts as a
            ' date compare. An expired row falls through to DeleteEmail and is removed without
            ' being sent. An empty or NULL CVALID_UNTIL means no expiry.
            If Not String.IsNullOrWhiteSpace(loEmailDTO.CVALID_UNTIL) AndAlso loEmailDTO.CVALID_UNTIL < Today.ToString("yyyyMMdd") Then
                ''skip because invalid
            Else
                EmailEngineLogger.Log.Debug("Check Active :" &
                                            If(loEmailDTO.LFLAG_ACTIVE,
                                            "Active",
                                            "Not Active, create(" & loEmailDTO.CCREATE_DATE.Trim() & ")"))
                ' An inactive row created on an earlier day is deleted without being sent. One
                ' created today jumps to EndProcess with no error recorded, so the row stays
                ' unchanged and a later run on the same day sees it again.
                If Not loEmailDTO.LFLAG_ACTIVE Then
                    ''Skip not active unless today create, decided to try for same day
                    If loEmailDTO.CCREATE_DATE.Trim() < Now().ToString("yyyyMMdd").Trim() Then
                        GoTo DeleteEmail
                    Else
                        GoTo EndProcess
                    End If
                Else
                    EmailEngineLogger.Log.Debug("Check Error :" &
                                                If(loEmailDTO.LFLAG_ERROR,
                                                "Error",
                                                "Not Error, create(" & loEmailDTO.CCREATE_DATE.Trim() & ")"))
                    ' A row flagged as an error is left in the table as it is, and no error is
                    ' recorded for it, so nothing is thrown.
                    If loEmailDTO.LFLAG_ERROR Then
                        '' Skip error
                        GoTo EndProcess
                    End If

                    EmailEngineLogger.Log.Debug("Check status :" & loEmailDTO.CSTATUS.Trim())
                    ' '00' goes straight on to the claim. '01' goes on only when CPROCESS_DATE is
                    ' blank or from an earlier day. Any other status is skipped as being handled
                    ' elsewhere.
                    Select Case loEmailDTO.CSTATUS.Trim()
                        Case "00"
                            '' Do nothing
                        Case "01"
                            EmailEngineLogger.Log.Debug("Check Process Date :" & loEmailDTO.CPROCESS_DATE?.Trim())
                            If Not String.IsNullOrWhiteSpace(loEmailDTO.CPROCESS_DATE) Then
                                ' A row left at '01' by a run on an earlier day fails this test
                                ' and falls through to be claimed again, so a claim from an
                                ' earlier day is not treated as current.
                                If loEmailDTO.CPROCESS_DATE.Trim() = Today.ToString("yyyyMMdd") Then
                                    ''Another process is still on it
                                    EmailEngineLogger.Log.Debug("Not Send, process by others")
                                    GoTo EndProcess
                                End If
                            End If
                        Case Else
                            ''Another process is still on it
                            EmailEngineLogger.Log.Debug("Not Send, process by others")
                            GoTo EndProcess
                    End Select

                    EmailEngineLogger.Log.Debug("Set Process Status and Process Date")
                    ' The row is claimed before the config and contents are checked. If any later
                    ' check fails, EndProcess resets CSTATUS to '00' and sets LFLAG_ERROR, so the
                    ' claim is not left dangling. A row that another sender has claimed today since
                    ' it was read is not claimed again, and is left to that sender.
                    lcSQL = "Update GST_EMAIL_OUTBOX Set CSTATUS='01', CPROCESS_DATE='{1}'  where CEMAIL_ID='{0}' and not (CSTATUS='01' and CPROCESS_DATE='{1}')"
                    ' SqlExecNonQuery returns the number of rows changed. Zero also covers a row
                    ' that was deleted after it was read, and in both cases the row is left alone.
                    If loDb.SqlExecNonQuery(String.Format(lcSQL, EscapeSql(pcId), Today.ToString("yyyyMMdd")), loCon, False, 0) = 0 Then
                        EmailEngineLogger.Log.Debug("Not Send, process by others")
                        GoTo EndProcess
                    End If


                    EmailEngineLogger.Log.Debug("Get Email Config")
                    lcSQL = "Select * from GSM_SMTP_CONFIG where CSMTP_ID={0}"
                    ' A missing config adds error 002. Because the row is already claimed,
                    ' EndProcess resets it to '00' and flags it as an error.
                    loEmailConfigDTO = loDb.SqlExecObjectQuery(Of EmailConfigDTO)(lcSQL, loCon, False, loEmailDTO.CSMTP_ID.Trim()).FirstOrDefault
                    If loEmailConfigDTO Is Nothing Then
                        loEx.Add("002", "Config with Id " & loEmailDTO.CSMTP_ID.Trim() & " not found")
                        GoTo EndProcess
                    Else
                        EmailEngineLogger.Log.Debug("Validation Email Config")
                        With loEmailConfigDTO
                            If String.IsNullOrWhiteSpace(.CSMTP_SERVER) Then
                                loEx.Add("Config", "Empty SMTP Server")
                                GoTo EndProcess
                            End If
                            If String.IsNullOrWhiteSpace(.CSMTP_PORT) Then
                                loEx.Add("Config", "Empty SMTP Port")
                                GoTo EndProcess
                            End If
                            ' Only the server, port and user are required here. SendMail trims the
                            ' password as well.
                            If String.IsNullOrWhiteSpace(.CSMTP_CREDENTIAL_USER) Then
                                loEx.Add("Config", "Empty SMTP Credential User")
                                GoTo EndProcess
                            End If

                        End With
                    End If

                    EmailEngineLogger.Log.Debug("Get Email Attachment")
                    lcSQL = "Select * from GST_EMAIL_ATTACHMENT where CEMAIL_ID={0}"
                    ' Attachments and embedded files are loaded before the content checks below,
                    ' and either list can be empty. SendMail loops over both lists.
                    loEmailDTO.Attachments = loDb.SqlExecObjectQuery(Of EmailAttachmentDTO)(lcSQL, loCon, False, pcId.Trim())

                    EmailEngineLogger.Log.Debug("Get Email Embedded")
                    lcSQL = "Select * from GST_EMAIL_EMBEDDED where CEMAIL_ID={0}"
                    loEmailDTO.Embeddeds = loDb.SqlExecObjectQuery(Of EmailEmbeddedDTO)(lcSQL, loCon, False, pcId.Trim())

                    EmailEngineLogger.Log.Debug("Validation Email")
                    With loEmailDTO
                        ' Each failed check stores a single message and stops at the first gap.
                        ' The row is kept with LFLAG_ERROR set instead of being deleted.
                        If String.IsNullOrWhiteSpace(.CEMAIL_FROM) Then
                            loEx.Add("Record", "Empty Email From field")
                            GoTo EndProcess
                        End If
                        If String.IsNullOrWhiteSpace(.CEMAIL_TO) Then
                            loEx.Add("Record", "Empty Email To field")
                            GoTo EndProcess
                        End If
                        If String.IsNullOrWhiteSpace(.CEMAIL_SUBJECT) Then
                            loEx.Add("Record", "Empty Email Subject field")
                            GoTo EndProcess
                        End If
                        If String.IsNullOrWhiteSpace(.CEMAIL_BODY) Then
                            loEx.Add("Record", "Empty Email Body field")
                            GoTo EndProcess
                        End If
                    End With

                    EmailEngineLogger.Log.Info("SendMail")
                    ' When SendMail throws, control goes to the Catch below and skips DeleteEmail.
                    ' The row therefore stays in the outbox, flagged as an error by EndProcess,
                    ' and R_SendAll passes over it on later runs.
                    Me.SendMail(loEmailConfigDTO, loEmailDTO)
                    EmailEngineLogger.Log.Info("SendMail success")
                End If
            End If
            GoTo DeleteEmail

' Reached by expired rows, stale inactive rows and successfully sent rows. The outbox row is
' deleted first, followed by its attachment and embedded rows with the same id.
DeleteEmail:
            EmailEngineLogger.Log.Debug("Delete Email Outbox")
            lcSQL = "delete GST_EMAIL_OUTBOX where CEMAIL_ID='{0}'"
            loDb.SqlExecNonQuery(String.Format(lcSQL, EscapeSql(pcId)), loCon, False, 0)

            EmailEngineLogger.Log.Debug("Delete Email Attachment")
            lcSQL = "delete GST_EMAIL_ATTACHMENT where CEMAIL_ID='{0}'"
            loDb.SqlExecNonQuery(String.Format(lcSQL, EscapeSql(pcId)), loCon, False, 0)

            EmailEngineLogger.Log.Debug("Delete Email Embedded")
            lcSQL = "delete GST_EMAIL_EMBEDDED where CEMAIL_ID='{0}'"
            loDb.SqlExecNonQuery(String.Format(lcSQL, EscapeSql(pcId)), loCon, False, 0)

        Catch ex As Exception
            loEx.Add(ex)
            EmailEngineLogger.Log.Error(ex)
        Finally
            ' This block runs on every exit from the Try, including each GoTo EndProcess. The
            ' connection is therefore already closed when EndProcess runs.
            If loCon IsNot Nothing Then
                If loCon.State <> ConnectionState.Closed Then
                    loCon.Close()
                End If
                loCon.Dispose()
                loCon = Nothing
            End If
            If loDb IsNot Nothing Then
                loDb = Nothing
            End If
        End Try

EndProcess:
        ' Reached by a GoTo, by falling out of the Try block, or after the Catch. The row is
        ' updated only when an error was collected, so skipped and deleted rows are not touched
        ' here.
        If loEx.Haserror Then
            Try
                EmailEngineLogger.Log.Debug("Update Status to '00' and set Error Message")
                ' A new R_Db is needed because the Finally above set loDb to Nothing. Nothing is
                ' passed in place of the closed connection.
                loDb = New R_Db()
                lcSQL = "Update GST_EMAIL_OUTBOX Set LFLAG_ERROR=1, CSTATUS='00', CERROR_MESSAGE='{1}' where CEMAIL_ID='{0}'"
                ' Only the description of the first collected error is stored, escaped the same
                ' way as the id.
                loDb.SqlExecNonQuery(String.Format(lcSQL, EscapeSql(pcId), EscapeSql(loEx.GetErrorList.FirstOrDefault.ErrDescp.Trim())), Nothing, True, 0)
            Catch ex As Exception
                ' A failure to write the error status is only logged, so the error thrown below is
                ' still the original one.
                EmailEngineLogger.Log.Debug(ex)
            Finally
                If loDb IsNot Nothing Then
                    loDb = Nothing
                End If
            End Try
        End If

        EmailEngineLogger.Log.Info("End function R_SendById")
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Doubles each single quote so that the value stays inside the quoted SQL literal it is
    ''' formatted into, so it's becomes it''s. Nothing becomes an empty string, which matches no row
    ''' in the updates and deletes.
    ''' </summary>
    Private Function EscapeSql(ByVal pcValue As String) As String
        If pcValue Is Nothing Then
            Return ""
        End If
        Return pcValue.Replace("'", "''")
    End Function


    ''' <summary>
    ''' Builds and sends one message from the config and the outbox row, which already holds its
    ''' attachment and embedded lists. Any failure is collected and rethrown after the client and
    ''' message are disposed, so the caller's Catch records it.
    ''' </summary>
    Private Sub SendMail(ByVal poEmailConfig As EmailConfigDTO,
                         ByVal poEmailDTO As EmailDTO)
        Dim loEx As New R_Exception
        EmailEngineLogger.Log.Debug("Start function SendMail")
        Dim loSmtpClient As System.Net.Mail.SmtpClient
        Dim loMessage As System.Net.Mail.MailMessage = Nothing
        Try
            EmailEngineLogger.Log.Debug("prepare email client")

            loSmtpClient = New System.Net.Mail.SmtpClient
            loSmtpClient.Host = poEmailConfig.CSMTP_SERVER.Trim()
            ' Port is set from the trimmed text through Visual Basic's implicit conversion to
            ' Integer. Text that is not numeric throws here, and the row ends up flagged as an
            ' error.
            loSmtpClient.Port = poEmailConfig.CSMTP_PORT.Trim()
            loSmtpClient.Credentials = New NetworkCredential(poEmailConfig.CSMTP_CREDENTIAL_USER.Trim(),
                                                             poEmailConfig.CSMTP_CREDENTIAL_PASSWORD.Trim())
            If (poEmailConfig.LSUPPORT_SSL) Then
                loSmtpClient.EnableSsl = True
            End If

            EmailEngineLogger.Log.Debug("prepare email message")
            loMessage = New System.Net.Mail.MailMessage
            loMessage.From = New MailAddress(poEmailDTO.CEMAIL_FROM.Trim())
            ' Replies go to the sender address.
            loMessage.ReplyToList.Add(poEmailDTO.CEMAIL_FROM.Trim())
            loMessage.Subject = poEmailDTO.CEMAIL_SUBJECT.Trim()

            ' The plain body is set only for text mail. HTML mail gets its body from the alternate
            ' view built below instead.
            If Not poEmailDTO.LFLAG_HTML Then
                loMessage.Body = poEmailDTO.CEMAIL_BODY.Trim()
            End If

            Dim lcArrString As String() = Nothing

            EmailEngineLogger.Log.Debug("parsing email To")
            ' A semicolon takes precedence over a comma. For "a@x;b@y,c@z" the pieces are "a@x"
            ' and "b@y,c@z". Blank pieces are skipped, so a trailing separator adds nothing. With
            ' no separator, the whole trimmed field becomes one MailAddress.
            If poEmailDTO.CEMAIL_TO.Contains(";") Then
                lcArrString = poEmailDTO.CEMAIL_TO.Split(";")
            ElseIf poEmailDTO.CEMAIL_TO.Contains(",") Then
                lcArrString = poEmailDTO.CEMAIL_TO.Split(",")
            End If
            If lcArrString IsNot Nothing Then
                For Each lcTo As String In lcArrString
                    If Not String.IsNullOrWhiteSpace(lcTo) Then
                        loMessage.To.Add(New MailAddress(lcTo.Trim))
                    End If
                Next
            Else
                loMessage.To.Add(New MailAddress(poEmailDTO.CEMAIL_TO.Trim))
            End If

            If Not String.IsNullOrWhiteSpace(poEmailDTO.CEMAIL_CC) Then
                EmailEngineLogger.Log.Debug("parsing email CC")
                lcArrString = Nothing
                If poEmailDTO.CEMAIL_CC.Contains(";") Then
                    lcArrString = poEmailDTO.CEMAIL_CC.Split(";")
                ElseIf poEmailDTO.CEMAIL_CC.Contains(",") Then
                    lcArrString = poEmailDTO.CEMAIL_CC.Split(",")
                End If
                If lcArrString IsNot Nothing Then
                    For Each lcCc As String In lcArrString
                        If Not String.IsNullOrWhiteSpace(lcCc) Then
                            ' CC and BCC are added as strings, which MailAddressCollection parses
                            ' itself. To, by contrast, builds a MailAddress for each piece.
                            loMessage.CC.Add(lcCc.Trim)
                        End If
                    Next
                Else
                    loMessage.CC.Add(poEmailDTO.CEMAIL_CC.Trim)
                End If
            End If
            If Not String.IsNullOrWhiteSpace(poEmailDTO.CEMAIL_BCC) Then
                EmailEngineLogger.Log.Debug("parsing email BCC")
                lcArrString = Nothing
                If poEmailDTO.CEMAIL_BCC.Contains(";") Then
                    lcArrString = poEmailDTO.CEMAIL_BCC.Split(";")
                ElseIf poEmailDTO.CEMAIL_BCC.Contains(",") Then
                    lcArrString = poEmailDTO.CEMAIL_BCC.Split(",")
                End If
                If lcArrString IsNot Nothing Then
                    For Each lcBcc As String In lcArrString
                        If Not String.IsNullOrWhiteSpace(lcBcc) Then
                            loMessage.Bcc.Add(lcBcc.Trim)
                        End If
                    Next
                Else
                    loMessage.Bcc.Add(poEmailDTO.CEMAIL_BCC.Trim)
                End If
            End If

            If poEmailDTO.LFLAG_HTML Then
                EmailEngineLogger.Log.Debug("Set HTML Body")
                loMessage.AlternateViews.Clear()
                Dim lcHtml As String = poEmailDTO.CEMAIL_BODY.Trim()
                ' The HTML is encoded as UTF-8 in a text/html view. The embedded files are
                ' attached to this view as linked resources instead of as attachments.
                Dim loHtmlView As AlternateView = AlternateView.CreateAlternateViewFromString(lcHtml, System.Text.Encoding.UTF8, "text/html")
                EmailEngineLogger.Log.Debug("Prepare HTML Embedded Body")
                For Each loFileEmbedded As EmailEmbeddedDTO In poEmailDTO.Embeddeds
                    Dim ms As New MemoryStream(loFileEmbedded.OFILE)
                    Dim loEmbeddedData As New LinkedResource(ms)
                    ' The trimmed CFILE_ID is used as the content id, so the HTML can show an
                    ' embedded file with src="cid:" followed by that id.
                    loEmbeddedData.ContentId = loFileEmbedded.CFILE_ID.Trim()
                    loEmbeddedData.TransferEncoding = TransferEncoding.Base64
                    loEmbeddedData.ContentType.Name = loEmbeddedData.ContentId
                    loEmbeddedData.ContentLink = New Uri("cid:" & loEmbeddedData.ContentId)
                    loHtmlView.LinkedResources.Add(loEmbeddedData)
                Next

                loMessage.AlternateViews.Add(loHtmlView)

                loMessage.IsBodyHtml = True
            End If

            EmailEngineLogger.Log.Debug("prepare Attachment")
            loMessage.Attachments.Clear()
            Dim lcFileName As String
            Dim liCount As Integer = poEmailDTO.Attachments.Count,
                liNumber As Integer = 1
            For Each loFileAttachment As EmailAttachmentDTO In poEmailDTO.Attachments
                ' Each attachment name is numbered by its position. With two files, report and pdf
                ' become "1 of 2_report.pdf", and an extension that already starts with "." gets
                ' no extra dot.
                lcFileName = String.Format("{0} of {1}_", liNumber, liCount).Trim() + loFileAttachment.CFILE_NAME.Trim() + IIf(loFileAttachment.CFILE_EXTENSION.StartsWith("."), "", ".") + loFileAttachment.CFILE_EXTENSION.Trim()
                liNumber += 1
                loMessage.Attachments.Add(New Attachment(New MemoryStream(loFileAttachment.OFILE), lcFileName))
            Next

            EmailEngineLogger.Log.Debug("email client send")
            ' Send runs synchronously, so any SMTP failure is raised here and caught below before
            ' the message is disposed.
            loSmtpClient.Send(loMessage)
        Catch ex As Exception
            ' The error is kept in loEx and rethrown at the end of the method. R_SendById then
            ' records it and flags the row.
            loEx.Add(ex)
            EmailEngineLogger.Log.Error(ex)
        Finally
            ' Dispose ends the SMTP session (QUIT), so the next e-mail does not wait on this one,
            ' and closes the message's attachment and embedded file streams.
            loSmtpClient?.Dispose()
            loMessage?.Dispose()
            loSmtpClient = Nothing
        End Try
        EmailEngineLogger.Log.Debug("End function SendMail")
        loEx.ThrowExceptionIfErrors()
    End Sub

End Class
