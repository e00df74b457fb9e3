''' <summary>
''' Sends the queued e-mails of the database that R_DB_CONNECTION names:
''' all of them with no argument, only the priority ones with --priority, or one by its id.
''' </summary>
Module Program
    Sub Main(args As String())
        log4net.Config.BasicConfigurator.Configure(log4net.LogManager.GetRepository(GetType(Program).Assembly))
        Dim loSender As New R_EmailEngine.R_Sender()
        If args.Length = 0 Then
            loSender.R_SendAll()
        ElseIf args(0) = "--priority" Then
            loSender.R_SendAll(True)
        Else
            loSender.R_SendById(args(0))
        End If
    End Sub
End Module
