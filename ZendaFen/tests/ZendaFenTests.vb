''' <summary>The service and its installer, as mono-service and installutil run them.</summary>
Public Class ZendaFenTests

    ''' <summary>
    ''' This is the folder of the service assembly, where the service writes a .msg copy of each
    ''' mail it sends.
    ''' </summary>
    Private ReadOnly m_sProgramFolder As String = IO.Path.GetDirectoryName(GetType(ZendaFen).Assembly.Location)

    ''' <summary>
    ''' xUnit makes a new instance for each test, so the queue table is emptied before every test.
    ''' </summary>
    Public Sub New()
        Execute("DELETE FROM PELLETOMail")
    End Sub

    <Fact>
    Public Sub StartAndStopAreLogged()
        ' The event log outlives the tests, so only the entries written after this count are
        ' checked.
        Dim iBefore As Integer = LogMessages().Count
        StopService(StartService())
        Dim asLogged As List(Of String) = LogMessages().Skip(iBefore).ToList()
        Assert.Equal("Service started", asLogged.First())
        Assert.Equal("Service stopped", asLogged.Last())
    End Sub

    <Fact>
    Public Sub QueuedRowIsMailedCopiedAndMarkedSent()
        ' Addresses are queued separated by ';', and the mail headers must list them separated by
        ' ", ".
        Execute("INSERT INTO PELLETOMail (Message_id, SendToList, CCToList, Priority, Subject, Message, MailFormat, Sent) " &
                "VALUES (1, 'a@example.com;b@example.com', 'c@example.com;d@example.com', 'High', 'Queue test', 'Queue body', 'TEXT', 0)")
        ' These are the copies already there, so that Except leaves only the one this run writes.
        Dim asCopiesBefore() As String = IO.Directory.GetFiles(m_sProgramFolder, "*.msg")
        ' The SMTP server must be listening before the tick sends, and it is killed when the Using
        ' block ends.
        Using oSmtp As New SmtpServer
            Dim oService As ZendaFen = StartService()
            Tick(oService)
            StopService(oService)
            Dim sMail As String = oSmtp.Mails().Single()
            Assert.Contains("To: a@example.com, b@example.com", sMail)
            Assert.Contains("Cc: c@example.com, d@example.com", sMail)
            Assert.Contains("Subject: Queue test", sMail)
            Assert.Contains("Queue body", sMail)
        End Using
        ' The copy holds only the body, and TrimEnd drops any trailing line break.
        Dim sCopy As String = IO.Directory.GetFiles(m_sProgramFolder, "*.msg").Except(asCopiesBefore).Single()
        Assert.Equal("Queue body", IO.File.ReadAllText(sCopy).TrimEnd())
        ' The expected value is a Long, because Assert.Equal compares it as an Object against the
        ' type that ExecuteScalar returns.
        Assert.Equal(1L, Query("SELECT Sent FROM PELLETOMail WHERE Message_id = 1"))
        ' Sending the row must also fill in SentDateTime instead of leaving it NULL.
        Assert.IsNotType(Of DBNull)(Query("SELECT SentDateTime FROM PELLETOMail WHERE Message_id = 1"))
    End Sub

    <Fact>
    Public Sub FailedSendLeavesTheRowUnsentAndIsLoggedAndTheNextRowGoesOut()
        ' Row 2 cannot be sent; the two ticks give each row a turn, and row 6 must still go out.
        Execute("INSERT INTO PELLETOMail (Message_id, SendToList, Subject, Message, Sent) VALUES " &
                "(2, 'not an address', 'Bad address', 'Body', 0), (6, 'a@example.com', 'Next row', 'Body', 0)")
        Dim iBefore As Integer = LogMessages().Count
        Using oSmtp As New SmtpServer
            Dim oService As ZendaFen = StartService()
            Tick(oService)
            Tick(oService)
            StopService(oService)
            Assert.Contains("Subject: Next row", oSmtp.Mails().Single())
        End Using
        ' The failure must be logged with this prefix among the entries written during this run.
        Assert.Contains(LogMessages().Skip(iBefore), Function(m) m.StartsWith("Error sending net smtp email"))
        ' The row that failed keeps Sent = 0.
        Assert.Equal(0L, Query("SELECT Sent FROM PELLETOMail WHERE Message_id = 2"))
        Assert.Equal(1L, Query("SELECT Sent FROM PELLETOMail WHERE Message_id = 6"))
    End Sub

    <Fact>
    Public Sub BodyFormatFollowsTheRowInAnyCaseElseTheService()
        ' 'text' and 'Html' check that the format is matched in any case, and the empty format
        ' must fall back to the service's HTML.
        Execute("INSERT INTO PELLETOMail (Message_id, SendToList, Subject, Message, MailFormat, Sent) VALUES " &
                "(3, 'a@example.com', 'lower text', 'Body', 'text', 0), (4, 'a@example.com', 'mixed html', 'Body', 'Html', 0), " &
                "(5, 'a@example.com', 'no format', 'Body', '', 0)")
        Using oSmtp As New SmtpServer
            Dim oService As ZendaFen = StartService()
            ' One tick for each of the three queued rows.
            For iRow As Integer = 1 To 3
                Tick(oService)
            Next
            StopService(oService)
            Dim asMails() As String = oSmtp.Mails()
            ' The service's own MailFormat is HTML.
            Assert.Contains("Content-Type: text/plain", asMails.Single(Function(m) m.Contains("Subject: lower text")))
            Assert.Contains("Content-Type: text/html", asMails.Single(Function(m) m.Contains("Subject: mixed html")))
            Assert.Contains("Content-Type: text/html", asMails.Single(Function(m) m.Contains("Subject: no format")))
        End Using
    End Sub

    <Fact>
    Public Sub InstallerInstallsTheServiceAsLocalSystem()
        ' As installutil does: each class marked RunInstaller(True), given a context, installed, then committed.
        Dim oInstaller As Installer = GetType(ZendaFen).Assembly.GetTypes().
            Where(Function(t) t.GetCustomAttributes(GetType(RunInstallerAttribute), False).Cast(Of RunInstallerAttribute)().Any(Function(a) a.RunInstaller)).
            Select(Function(t) CType(Activator.CreateInstance(t), Installer)).Single()
        ' The installer needs a context before Install, and Commit is given the same state table
        ' that Install filled.
        oInstaller.Context = New InstallContext()
        Dim oState As New Hashtable
        oInstaller.Install(oState)
        oInstaller.Commit(oState)
        Assert.Equal(ServiceAccount.LocalSystem, oInstaller.Installers.OfType(Of ServiceProcessInstaller).Single().Account)
        ' The installed service name must equal the one a fresh ZendaFen reports.
        Assert.Equal(New ZendaFen().ServiceName, oInstaller.Installers.OfType(Of ServiceInstaller).Single().ServiceName)
    End Sub

End Class
