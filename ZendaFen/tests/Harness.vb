' One queue, one SMTP port and one event log: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the service run as its host runs it (OnStart, the timer's tick, OnStop),
''' SQL through the stand-in over the service's own DSN, and the event log.
''' </summary>
Friend Module Harness

    Friend Function StartService() As ZendaFen
        Dim oService As New ZendaFen
        Run(oService, "OnStart", New Object() {New String() {}})
        Return oService
    End Function

    ''' <summary>
    ''' Runs one tick now, as the timer does; its own first tick would come 31 s after start, and the
    ''' next ones TimerInterval (60 s) apart.
    ''' </summary>
    Friend Sub Tick(ByVal oService As ZendaFen)
        Run(oService, "TimerProcess_Elapsed", New Object() {Nothing, Nothing})
    End Sub

    Friend Sub StopService(ByVal oService As ZendaFen)
        Run(oService, "OnStop", New Object() {})
    End Sub

    Private Sub Run(ByVal oService As ZendaFen, ByVal sMethod As String, ByVal args() As Object)
        GetType(ZendaFen).GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oService, args)
    End Sub

    Friend Sub Execute(ByVal sSql As String)
        Query(sSql)
    End Sub

    ''' <summary>Runs the statement over the service's DSN; returns the first column of the first row.</summary>
    Friend Function Query(ByVal sSql As String) As Object
        Using oConnection As New OdbcConnection("DSN=Mugshot;UID=test;Pwd=test;")
            oConnection.Open()
            Using oCommand As New OdbcCommand(sSql, oConnection)
                Return oCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>The service's event log, which its first entry creates.</summary>
    Friend Function LogMessages() As List(Of String)
        If Not EventLog.Exists("ZendaFen") Then Return New List(Of String)
        Using oLog As New EventLog("ZendaFen")
            Return oLog.Entries.Cast(Of EventLogEntry).Select(Function(e) e.Message).ToList()
        End Using
    End Function

End Module

''' <summary>aiosmtpd on the tests' SMTP port, keeping each mail it receives in a maildir.</summary>
Friend Class SmtpServer
    Implements IDisposable

    Private ReadOnly m_sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly m_oProcess As Process

    Public Sub New()
        For Each sPart As String In {"cur", "new", "tmp"}
            IO.Directory.CreateDirectory(IO.Path.Combine(m_sFolder, sPart))
        Next
        m_oProcess = Process.Start("/usr/bin/python3", "-m aiosmtpd -n -l localhost:2525 -c aiosmtpd.handlers.Mailbox " & m_sFolder)
        Dim dUntil As Date = Now.AddSeconds(20)
        Do
            Try
                Using oClient As New Net.Sockets.TcpClient("localhost", 2525)
                End Using
                Exit Do
            Catch ex As Net.Sockets.SocketException When Now < dUntil
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Function Mails() As String()
        Return IO.Directory.GetFiles(IO.Path.Combine(m_sFolder, "new")).Select(AddressOf IO.File.ReadAllText).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oProcess.Kill()
        m_oProcess.WaitForExit()
    End Sub

End Class
