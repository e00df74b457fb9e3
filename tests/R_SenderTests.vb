''' <summary>
''' R_Sender's jobs and the rules they rest on, on a fresh SQLite outbox made from src/schema.sql
''' and a real SMTP server in-process. The tests share one class, since R_DB_CONNECTION is set
''' for the whole process.
''' </summary>
Public Class R_SenderTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own SQLite file and SMTP
    ''' server, and Dispose cleans both up.
    ''' </summary>
    Private ReadOnly mcDbFile As String = Path.GetTempFileName()
    Private ReadOnly moSmtp As SimpleSmtpServer = SimpleSmtpServer.Start()
    ''' <summary>
    ''' Messages in the order they arrived. Sent reads their subjects.
    ''' </summary>
    Private ReadOnly moReceived As New List(Of SmtpMessage)

    Public Sub New()
        AddHandler moSmtp.MessageReceived, Sub(s, e) moReceived.Add(e.Message)
        ' Pooling=False makes each closed connection release the file, so Dispose can delete it.
        ' The R_Db stub and Command both read this variable.
        Environment.SetEnvironmentVariable("R_DB_CONNECTION", "Data Source=" & mcDbFile & ";Pooling=False")
        ' The whole schema script runs as one command.
        Exec(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
        ' Config S1 points at the in-process server's port and has no password. Queue gives every
        ' e-mail this config unless a test overrides CSMTP_ID.
        Exec("insert into GSM_SMTP_CONFIG (CSMTP_ID, CSMTP_SERVER, CSMTP_PORT, CSMTP_CREDENTIAL_USER) values (@p0, @p1, @p2, @p3)",
             "S1", "localhost", moSmtp.Configuration.Port.ToString(), "user")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moSmtp.Dispose()
        File.Delete(mcDbFile)
    End Sub

    <Fact>
    Public Sub SendAll_SendsPriorityFirstAndRemovesRowsAndFiles()
        ' B is queued after A but is sent first because it has priority. A's attachment and
        ' embedded rows must also be deleted once A is sent.
        Queue("A")
        Queue("B", "LFLAG_PRIORITY", 1)
        Attach("A", "report", "pdf")
        Embed("A", "logo")

        Call New R_Sender().R_SendAll()

        Assert.Equal({"B", "A"}, Sent())
        Assert.Empty(Query("select CEMAIL_ID from GST_EMAIL_OUTBOX union all select CEMAIL_ID from GST_EMAIL_ATTACHMENT union all select CEMAIL_ID from GST_EMAIL_EMBEDDED"))
    End Sub

    <Fact>
    Public Sub SendAllPriority_SendsOnlyPriorityRows()
        Queue("A")
        Queue("B", "LFLAG_PRIORITY", 1)

        ' With True, only priority rows are sent. A stays queued.
        Call New R_Sender().R_SendAll(True)

        Assert.Equal({"B"}, Sent())
        Assert.Equal({"A"}, Outbox())
    End Sub

    <Fact>
    Public Sub SendById_SendsThatEmailOnly()
        Queue("A")
        Queue("B")

        Call New R_Sender().R_SendById("A")

        Assert.Equal({"A"}, Sent())
        Assert.Equal({"B"}, Outbox())
    End Sub

    <Fact>
    Public Sub SendAll_SendsSkipsOrDeletesByTheRowsState()
        ' Worked case. Three rows are sent: no expiry, an expiry in the future, and a "01" claim
        ' from an earlier day. Four rows stay: flagged, other status, inactive from today, and a
        ' claim from today. Expired and InactiveOld are deleted without being sent.
        Dim lcToday As String = Today.ToString("yyyyMMdd")
        Queue("Expired", "CVALID_UNTIL", "20000101")
        Queue("ValidLater", "CVALID_UNTIL", "29991231")
        Queue("NoExpiry", "CVALID_UNTIL", DBNull.Value)
        Queue("InactiveOld", "LFLAG_ACTIVE", 0, "DCREATE_DATE", "2000-01-01 00:00:00")
        Queue("InactiveToday", "LFLAG_ACTIVE", 0)
        Queue("Flagged", "LFLAG_ERROR", 1)
        Queue("ClaimedToday", "CSTATUS", "01", "CPROCESS_DATE", lcToday)
        Queue("ClaimedBefore", "CSTATUS", "01", "CPROCESS_DATE", "20000101")
        Queue("OtherStatus", "CSTATUS", "02")

        Call New R_Sender().R_SendAll()

        ' Sorted because this test does not fix the order in which the three rows are sent.
        Assert.Equal({"ClaimedBefore", "NoExpiry", "ValidLater"}, Sent().OrderBy(Function(s) s))
        Assert.Equal({"ClaimedToday", "Flagged", "InactiveToday", "OtherStatus"}, Outbox())
    End Sub

    <Fact>
    Public Sub SendById_LeavesARowThatAnotherSenderClaimedAfterItWasRead()
        Queue("A")
        Dim loRepository = log4net.LogManager.GetRepository(GetType(EmailEngineLogger).Assembly)
        log4net.Config.BasicConfigurator.Configure(loRepository, New OnLog With {.Message = "Set Process Status and Process Date",
            .Action = Sub() Exec("update GST_EMAIL_OUTBOX set CSTATUS='01', CPROCESS_DATE=@p0", Today.ToString("yyyyMMdd"))})
        Try
            Call New R_Sender().R_SendById("A")
        Finally
            loRepository.ResetConfiguration()
        End Try

        Assert.Empty(Sent())
        Assert.Equal({"A"}, Outbox())
    End Sub

    <Theory>
    <InlineData("config", "Config with Id S9 not found")>
    <InlineData("to", "Empty Email To field")>
    <InlineData("smtp", "Failure sending mail.")>
    Public Sub SendById_LeavesAFailingRowWithItsFirstError(pcFault As String, pcError As String)
        Select Case pcFault
            Case "config" : Queue("A", "CSMTP_ID", "S9")
            Case "to" : Queue("A", "CEMAIL_TO", "")
            ' Stopping the server makes the SMTP send itself fail.
            Case "smtp" : Queue("A") : moSmtp.Stop()
        End Select

        Dim loEx = Assert.ThrowsAny(Of Exception)(Sub() Call New R_Sender().R_SendById("A"))

        Assert.Equal(pcError, loEx.Message)
        Assert.Equal({"1 00 " & pcError}, Query("select LFLAG_ERROR || ' ' || CSTATUS || ' ' || CERROR_MESSAGE from GST_EMAIL_OUTBOX"))
        Assert.Empty(Sent())
    End Sub

    <Fact>
    Public Sub SendAll_GoesOnPastAFailingRow()
        ' A is tried first because it has priority, and it fails on an empty To. B must still be
        ' sent.
        Queue("A", "LFLAG_PRIORITY", 1, "CEMAIL_TO", "")
        Queue("B")

        Call New R_Sender().R_SendAll()

        Assert.Equal({"B"}, Sent())
        Assert.Equal({"A"}, Outbox())
    End Sub

    <Fact>
    Public Sub SendById_BuildsHtmlWithEmbeddedFilesRecipientListsAndNumberedAttachments()
        ' The To list ends in ";", yet only two addresses are expected, so the empty entry is
        ' skipped. CC is split on ",". The HTML body refers to the embedded file by its id "logo".
        Queue("A", "LFLAG_HTML", 1, "CEMAIL_BODY", "<img src=""cid:logo"">",
              "CEMAIL_TO", "a@test.local;b@test.local;", "CEMAIL_CC", "c@test.local,d@test.local", "CEMAIL_BCC", "e@test.local")
        Attach("A", "report", "pdf")
        Attach("A", "data", ".csv")
        Embed("A", "logo")

        Call New R_Sender().R_SendById("A")

        Dim loMail = moReceived.Single()
        Assert.Equal({"a@test.local", "b@test.local"}, loMail.ToAddresses.Select(Function(a) a.Address))
        Assert.Equal({"c@test.local", "d@test.local"}, loMail.CcAddresses.Select(Function(a) a.Address))
        Assert.Equal({"e@test.local"}, loMail.BccAddresses.Select(Function(a) a.Address))
        Assert.Contains("Content-Type: multipart/related;", loMail.Data)
        Assert.Contains("Content-Type: text/html;", loMail.Data)
        Assert.Contains("Content-ID: <logo>", loMail.Data)
        ' Attachments are named "n of total_name.ext". The extensions "pdf" and ".csv" both end up
        ' with a single dot.
        Assert.Contains("name=""1 of 2_report.pdf""", loMail.Data)
        Assert.Contains("name=""2 of 2_data.csv""", loMail.Data)
    End Sub

    ''' <summary>Queues a valid e-mail whose subject is its id, then sets the given column, value pairs.</summary>
    Private Sub Queue(pcId As String, ParamArray poColumnValues() As Object)
        ' @p0 is used for both the id and the subject, so Sent() yields ids.
        Exec("insert into GST_EMAIL_OUTBOX (CEMAIL_ID, CSMTP_ID, CEMAIL_FROM, CEMAIL_TO, CEMAIL_SUBJECT, CEMAIL_BODY) values (@p0, @p1, @p2, @p3, @p0, @p4)",
             pcId, "S1", "from@test.local", "to@test.local", "Body")
        For i As Integer = 0 To poColumnValues.Length - 1 Step 2
            ' Arguments come in column, value pairs, so their count must be even. The column name
            ' is concatenated into the SQL, and only the value is passed as a parameter.
            Exec("update GST_EMAIL_OUTBOX set " & poColumnValues(i) & "=@p1 where CEMAIL_ID=@p0", pcId, poColumnValues(i + 1))
        Next
    End Sub

    Private Sub Attach(pcId As String, pcName As String, pcExtension As String)
        Exec("insert into GST_EMAIL_ATTACHMENT (CEMAIL_ID, CFILE_NAME, CFILE_EXTENSION, OFILE) values (@p0, @p1, @p2, @p3)", pcId, pcName, pcExtension, New Byte() {1, 2, 3})
    End Sub

    Private Sub Embed(pcId As String, pcFileId As String)
        Exec("insert into GST_EMAIL_EMBEDDED (CEMAIL_ID, CFILE_ID, OFILE) values (@p0, @p1, @p2)", pcId, pcFileId, New Byte() {4, 5, 6})
    End Sub

    ''' <summary>Runs Action when R_Sender logs Message, as another sender would act at that moment.</summary>
    Private Class OnLog
        Inherits log4net.Appender.AppenderSkeleton
        Public Message As String
        Public Action As Action
        Protected Overrides Sub Append(poEvent As log4net.Core.LoggingEvent)
            ' Only an exact match on the rendered message triggers Action. Action runs inside
            ' R_Sender's logging call, so it finishes before R_Sender's next step.
            If poEvent.RenderedMessage = Message Then Action()
        End Sub
    End Class

    Private Function Sent() As String()
        Return moReceived.Select(Function(m) m.Headers("Subject")).ToArray()
    End Function

    ''' <summary>
    ''' Ordered by id, so the assertions do not depend on the order of rows in the table.
    ''' </summary>
    Private Function Outbox() As List(Of String)
        Return Query("select CEMAIL_ID from GST_EMAIL_OUTBOX order by CEMAIL_ID")
    End Function

    Private Function Query(pcSQL As String) As List(Of String)
        Dim loResult As New List(Of String)
        ' Disposing loCon closes the connection that Command opened for this single query.
        Using loCmd = Command(pcSQL), loCon = loCmd.Connection, loReader = loCmd.ExecuteReader()
            While loReader.Read()
                loResult.Add(loReader.GetString(0))
            End While
        End Using
        Return loResult
    End Function

    Private Sub Exec(pcSQL As String, ParamArray poValues() As Object)
        Using loCmd = Command(pcSQL, poValues), loCon = loCmd.Connection
            loCmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Command(pcSQL As String, ParamArray poValues() As Object) As SqliteCommand
        Dim loCon As New SqliteConnection(Environment.GetEnvironmentVariable("R_DB_CONNECTION"))
        loCon.Open()
        Dim loCmd = loCon.CreateCommand()
        loCmd.CommandText = pcSQL
        For i As Integer = 0 To poValues.Length - 1
            loCmd.Parameters.AddWithValue("@p" & i, poValues(i))
        Next
        Return loCmd
    End Function

End Class
