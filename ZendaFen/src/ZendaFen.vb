' A Windows service polls the ODBC table PELLETOMail and forwards queued rows as email. OnStart
' fills in defaults for missing settings, builds one shared SmtpClient and starts the timer. Each
' Elapsed tick then runs GetMessageToSend, SendNetSmtpEmail and MarkMessageSent in that order,
' stopping at the first that returns nonzero and logging m_sLastError. Each of those three helpers
' returns 0 on success and 1 on failure, recording its reason in m_sLastError instead of throwing.
' m_sLastMessageId carries the position in the queue from tick to tick, and m_fStopped tells a
' running tick whether to re-arm the timer.
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.Odbc
Imports System.Diagnostics
Imports System.ServiceProcess
Imports System.Net.Mail
Imports System.IO

''' <summary>
''' Windows service that sends at most one unsent PELLETOMail row over SMTP on each timer tick and
''' then flags it as sent.
''' </summary>
Public Class ZendaFen
    Inherits System.ServiceProcess.ServiceBase

#Region " Private member variables "

  Private Const m_sEventVwrSource As String = "ZendaFen"

	''' <summary>
	''' Compared against "ON" and "VERBOSE". ON logs start, stop and credential setup, and VERBOSE
	''' adds a line for each step of a tick. Any other value logs only errors.
	''' </summary>
	Private m_sLogging As String = UCase(ConfigurationSettings.AppSettings("Logging"))
	''' <summary>
	''' Milliseconds between ticks after the first one; OnStart replaces 0 with 60000.
	''' </summary>
	Private m_lTimerInterval As Long = CLng(ConfigurationSettings.AppSettings("TimerInterval"))
	''' <summary>
	''' Seconds, used as both the ODBC connection timeout and the command timeout of each query.
	''' </summary>
	Private m_iConnectionTimeout As Integer = 10

	''' <summary>
	''' These three are built into the ODBC connection string, and OnStart substitutes a fallback
	''' when any is empty.
	''' </summary>
	Private m_sDSN As String = ConfigurationSettings.AppSettings("DSN")
	Private m_sDBUserName As String = ConfigurationSettings.AppSettings("DBUserName")
	Private m_sDBPassword As String = ConfigurationSettings.AppSettings("DBPassword")

  ''' <summary>
  ''' Passed to SmtpClient as its host. An empty MailUserName makes the client use default
  ''' credentials instead of this name and password.
  ''' </summary>
  Private m_sMailServer As String = ConfigurationSettings.AppSettings("MailServer")
  Private m_sMailFrom As String = ConfigurationSettings.AppSettings("MailFrom")
  Private m_sMailUserName As String = ConfigurationSettings.AppSettings("MailUserName")
  Private m_sMailPassword As String = ConfigurationSettings.AppSettings("MailPassword")
  ''' <summary>
  ''' Service-wide body format, used only when a row's MailFormat is neither HTML nor TEXT; OnStart
  ''' turns any other value into TEXT.
  ''' </summary>
  Private m_sMailFormat As String = UCase(ConfigurationSettings.AppSettings("MailFormat"))

  ''' <summary>
  ''' Set by each helper when it fails; the tick logs it whenever a helper returns nonzero.
  ''' </summary>
  Private m_sLastError As String
  ''' <summary>The row that the last tick took; the next tick takes the unsent row after it.</summary>
  Private m_sLastMessageId As String = "0"
  ''' <summary>
  ''' Set by OnStop so that a tick already running does not turn the timer back on at its end.
  ''' </summary>
  Private m_fStopped As Boolean = False
  ''' <summary>
  ''' Folder of the executable ending in a backslash; WriteEmailToFile puts its file names straight
  ''' after it.
  ''' </summary>
  Private m_ConfigPath As String = ""
  ''' <summary>
  ''' Created once in OnStart and reused for every send, so its host, credentials and timeout stay
  ''' fixed until the service restarts.
  ''' </summary>
  Private m_oSMTPClient As SmtpClient

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ZendaFen()}

        ' Run blocks, handing the service objects to the service control manager, which then calls
        ' OnStart and OnStop.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Raises TimerProcess_Elapsed; OnStart replaces its 15000 ms designer interval before enabling
    ''' it.
    ''' </summary>
    Friend WithEvents TimerProcess As System.Timers.Timer
    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.TimerProcess = New System.Timers.Timer
        CType(Me.TimerProcess, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'TimerProcess
        '
        Me.TimerProcess.Interval = 15000
        '
        'ZendaFen
        '
        Me.ServiceName = m_sEventVwrSource
        CType(Me.TimerProcess, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    'Dispose of your application's resources
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    'Starts the service
    '
    Protected Overrides Sub OnStart(ByVal args() As String)


      If m_sLogging.Equals("ON") Or m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Service started")

      ' With the = operator VB treats Nothing as an empty string, so a setting missing from the
      ' config file also takes the fallback here and in the checks below.
      If m_sDSN = String.Empty Then
        m_sDSN = "Mugshot"
      End If
      If m_sDBUserName = String.Empty Then
        m_sDBUserName = "PELLETO"
      End If
      If m_sDBPassword = String.Empty Then
        m_sDBPassword = "<password>"
      End If
      ' A zero interval becomes one minute.
      If m_lTimerInterval = 0 Then
        m_lTimerInterval = 60000
      End If
      If (Not (m_sMailFormat.Equals("TEXT")) And Not (m_sMailFormat.Equals("HTML"))) Then
        m_sMailFormat = "TEXT"
      End If

      ' Built before the credential branch so both branches configure the same instance.
      m_oSMTPClient = New SmtpClient(m_sMailServer)

      If m_sMailUserName = "" Then
        If m_sLogging.Equals("ON") Or m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Setup default credentials.")
        m_oSMTPClient.UseDefaultCredentials = True
      Else
        If m_sLogging.Equals("ON") Or m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Setup credentials.")
        m_oSMTPClient.UseDefaultCredentials = False
        m_oSMTPClient.Credentials = New System.Net.NetworkCredential(m_sMailUserName, m_sMailPassword)
      End If
      ' SmtpClient.Timeout is in milliseconds, so a send that hangs fails after 20 seconds and the
      ' tick logs it.
      m_oSMTPClient.Timeout = 20000


      m_ConfigPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
      If (Not m_ConfigPath.EndsWith("\")) Then
        m_ConfigPath += "\"
      End If

      ' The first tick comes 31 seconds after start, and each tick then resets Interval to
      ' m_lTimerInterval. With TimerInterval 60000 the first mail can go at about 31 s, and each
      ' later tick fires about 60 s after the previous one finishes.
      TimerProcess.Interval = 31000
      ' Reset so that after a stop and a new start, ticks re-arm the timer again.
      m_fStopped = False
      TimerProcess.Enabled = True
    End Sub
    'Stops the service
    '
    Protected Overrides Sub OnStop()
        ' Set before the timer is disabled so that a tick finishing at the same moment sees it and
        ' leaves the timer off.
        m_fStopped = True
        TimerProcess.Enabled = False

        If m_sLogging.Equals("ON") Or m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Service stopped")
    End Sub

    Private Sub TimerProcess_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerProcess.Elapsed

        Dim bMessageToSend As Boolean = False
        Dim oMessage As clsMessage

        Dim iRetCode As Integer

        ' Disabled first so that a slow database or SMTP call cannot overlap the next Elapsed
        ' event. The timer is turned back on at the end of the tick.
        TimerProcess.Enabled = False

        If m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Call GetMessageToSend")
        ' The steps chain: any nonzero code logs m_sLastError and skips the remaining steps for
        ' this tick.
        iRetCode = GetMessageToSend(bMessageToSend, oMessage)
        If iRetCode <> 0 Then
          LogToEventVwr(m_sLastError)
        Else
          If bMessageToSend Then

            If m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Call SendEmail")
            iRetCode = SendNetSmtpEmail(m_sMailServer, m_sMailUserName, m_sMailPassword, m_sMailFrom, oMessage)
            If iRetCode <> 0 Then
              LogToEventVwr(m_sLastError)
            Else

              If m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Call MarkMessageSent")

              ' A row is marked only after a successful send, so a failed send leaves it at Sent =
              ' 0 for a later tick. A failed mark also leaves it unsent, and it is sent again.
              iRetCode = MarkMessageSent(oMessage)
              If iRetCode <> 0 Then
                LogToEventVwr(m_sLastError)
              Else
              End If
            End If
          Else
          End If
        End If

        ' A tick that was running when the service stopped leaves the timer off.
        TimerProcess.Interval = m_lTimerInterval
        TimerProcess.Enabled = Not m_fStopped

    End Sub
    ''' <summary>
    ''' Returns 0 with bMessageToSend False when no unsent row exists, 0 with bMessageToSend True
    ''' and oMessage filled when one is found, and 1 on any error.
    ''' </summary>
    Private Function GetMessageToSend(ByRef bMessageToSend As Boolean, _
                                     ByRef oMessage As clsMessage) As Integer

        Dim oInConnection As OdbcConnection
        Dim oInCommand As OdbcCommand
        Dim oInDataReader As OdbcDataReader

        On Error GoTo GetMessageToSend_Error

        ' Preset to 1 so that the error label, which returns the function's own value, reports
        ' failure.
        GetMessageToSend = 1

        bMessageToSend = False

        oInConnection = New OdbcConnection
        oInConnection.ConnectionString = "DSN=" & m_sDSN & _
                                ";UID=" & m_sDBUserName & _
                                ";Pwd=" & m_sDBPassword & _
                                ";"

        oInConnection.ConnectionTimeout = m_iConnectionTimeout
        oInConnection.Open()

        'Pick up a message not yet sent
        oInCommand = New OdbcCommand("SELECT TOP 1 Message_id" & vbNewLine & _
                                    ",  SendToList" & vbNewLine & _
                                    ",  CCToList" & vbNewLine & _
                                    ",  Priority" & vbNewLine & _
                                    ",  Subject" & vbNewLine & _
                                    ",  Message" & vbNewLine & _
                                    ",  MailFormat" & vbNewLine & _
                                    "   FROM PELLETOMail " & _
                                    "   WHERE  " & _
                                    " Sent = 0" & _
                                    " ORDER BY CASE WHEN Message_id > ? THEN 0 ELSE 1 END, Message_id", oInConnection)
        ' ODBC placeholders are positional, so this name is not matched against the SQL. With
        ' m_sLastMessageId 5 and unsent ids 3, 7 and 9, the CASE ranks 7 and 9 first and 7 is
        ' taken. After 9, no id is greater, so the next tick wraps round to 3.
        oInCommand.Parameters.AddWithValue("@Message_id", m_sLastMessageId)

        oInCommand.CommandTimeout = m_iConnectionTimeout
        oInDataReader = oInCommand.ExecuteReader()

        ' At most one row is read: the first unsent row after the one the last tick took, else the
        ' first unsent row, so a row whose send always fails does not hold up the rows behind it.
        bMessageToSend = oInDataReader.HasRows

        If bMessageToSend Then
            oInDataReader.Read()

            oMessage = New clsMessage
            oMessage.Message_id = oInDataReader.GetValue(0).ToString
            oMessage.SendTo = oInDataReader.GetValue(1).ToString
            oMessage.CC = oInDataReader.GetValue(2).ToString
            oMessage.Priority = oInDataReader.GetValue(3).ToString
            oMessage.Subject = oInDataReader.GetValue(4).ToString
            oMessage.Message = oInDataReader.GetValue(5).ToString
            oMessage.MailFormat = oInDataReader.GetValue(6).ToString
            ' Advanced as soon as the row is read, before the send is tried, so a row that fails
            ' is passed over on the next tick when other rows are waiting.
            m_sLastMessageId = oMessage.Message_id
        End If

        oInConnection.Close()

        oInDataReader.Close()
        oInCommand.Dispose()
        oInConnection.Dispose()

        Return 0
' Reached through On Error GoTo from any failing statement above; only the objects already created
' are released.
GetMessageToSend_Error:
        m_sLastError = "Error setting message to send: " & Err.Number & " - " & Err.Description
        If Not (oInConnection Is Nothing) Then oInConnection.Dispose()
        If Not (oInDataReader Is Nothing) Then oInDataReader.Close()
        If Not (oInCommand Is Nothing) Then oInCommand.Dispose()
        Return GetMessageToSend

    End Function
    ''' <summary>
    ''' Returns 0 once the SMTP server accepts the message and 1 on any error. sMailServer and
    ''' sUserName appear only in the verbose log, because the send goes through the shared
    ''' m_oSMTPClient.
    ''' </summary>
    Private Function SendNetSmtpEmail(ByVal sMailServer As String, _
                                      ByVal sUserName As String, _
                                      ByVal sPassword As String, _
                                      ByVal sSendFrom As String, _
                                      ByRef oMessage As clsMessage) As Integer

        Dim oMailMessage As System.Net.Mail.MailMessage

        SendNetSmtpEmail = 1

        On Error GoTo SendNetSmtpEmail_Error

        If m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Sending net smtp mail (" & _
                                                           sMailServer & ", " & _
                                                           sUserName & "): " & vbNewLine & _
                                                           "From: " & sSendFrom & vbNewLine & _
                                                           "To: " & oMessage.SendTo & vbNewLine & _
                                                           "Subject: " & oMessage.Subject)
        If m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Setup mail message.")

        ' Semicolon-separated lists from the table become comma-separated, the form MailMessage
        ' accepts for several recipients.
        oMailMessage = New System.Net.Mail.MailMessage(sSendFrom, Replace(oMessage.SendTo, ";", ","), oMessage.Subject, oMessage.Message)

        ' Each send attempt writes the body to a new file, so a row retried on later ticks leaves
        ' one file per attempt.
        WriteEmailToFile(oMessage.Message)

        ' The row's own MailFormat, in any letter case, takes precedence. An empty or unknown
        ' value falls back to the service setting.
        If UCase(oMessage.MailFormat) = "HTML" Or _
           UCase(oMessage.MailFormat) = "TEXT" Then
            If m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Mail message format:" & oMessage.MailFormat)
            Select Case UCase(oMessage.MailFormat)
                Case "HTML"
                    oMailMessage.IsBodyHtml = True
                Case Else
                    oMailMessage.IsBodyHtml = False
            End Select
        Else
            If m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Mail message format:" & m_sMailFormat)
            Select Case m_sMailFormat
                Case "HTML"
                    oMailMessage.IsBodyHtml = True
                Case Else
                    oMailMessage.IsBodyHtml = False
            End Select
        End If


        ' A null CC column arrives as an empty string, so no CC is added.
        If Not String.IsNullOrEmpty(oMessage.CC) Then
            If m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Mail message set CC.")
            oMailMessage.CC.Add(Replace(oMessage.CC, ";", ","))
        End If

        If m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Call Send.")
        ' Send throws on failure, which jumps to the error label and leaves the row unsent.
        m_oSMTPClient.Send(oMailMessage)

        If m_sLogging.Equals("VERBOSE") Then LogToEventVwr("Mail sent successfully.")

        Return 0
SendNetSmtpEmail_Error:

        m_sLastError = "Error sending net smtp email: " & Err.Number & " - " & Err.Description
        If m_sLogging.Equals("VERBOSE") Then LogToEventVwr(m_sLastError)
        Return SendNetSmtpEmail

    End Function

    ''' <summary>
    ''' Sets Sent = 1 and takes SentDateTime from the database server clock for the row with this
    ''' id. Returns 0 on success and 1 on error. It opens its own connection, because the one from
    ''' GetMessageToSend is already closed.
    ''' </summary>
    Private Function MarkMessageSent(ByRef oMessage As clsMessage) As Integer
        Dim oConnection As OdbcConnection
        Dim oCommand As OdbcCommand

        On Error GoTo MarkMessageSent_Error

        MarkMessageSent = 1

        oConnection = New OdbcConnection("DSN=" & m_sDSN & _
                                        ";UID=" & m_sDBUserName & _
                                        ";Pwd=" & m_sDBPassword & _
                                        ";")
        oConnection.ConnectionTimeout = m_iConnectionTimeout
        oConnection.Open()
        oCommand = New OdbcCommand("UPDATE PELLETOMail" & vbNewLine & _
                                   "SET    Sent = 1" & vbNewLine & _
                                   ",  SentDateTime = GETDATE()" & vbNewLine & _
                                   "WHERE Message_id = ?", oConnection)
        oCommand.Parameters.AddWithValue("@Message_id", oMessage.Message_id)
        oCommand.CommandTimeout = m_iConnectionTimeout
        oCommand.ExecuteNonQuery()
        oConnection.Close()
        oCommand.Dispose()
        oConnection.Dispose()

        Return 0
MarkMessageSent_Error:
        m_sLastError = "Error marking message as sent: " & Err.Number & " - " & Err.Description
        If Not (oConnection Is Nothing) Then oConnection.Dispose()
        If Not (oCommand Is Nothing) Then oCommand.Dispose()
        Return MarkMessageSent
    End Function
    ''' <summary>
    ''' Creates the event source on first use, registering it under a log of the same name. Any
    ''' error, such as lacking the rights to create the source, falls through to the label and is
    ''' ignored, so logging never stops a tick.
    ''' </summary>
    Private Sub LogToEventVwr(ByVal sLogText As String)

        On Error GoTo LogToEventVwr_Error

        If Not System.Diagnostics.EventLog.SourceExists(m_sEventVwrSource) Then
            System.Diagnostics.EventLog.CreateEventSource(m_sEventVwrSource, m_sEventVwrSource)
        End If

        EventLog.WriteEntry(m_sEventVwrSource, sLogText)

LogToEventVwr_Error:

    End Sub
    ''' <summary>
    ''' Writes the body and a line break to a file named with a fresh GUID and .msg in the
    ''' executable's folder. The GUID keeps each attempt's file distinct.
    ''' </summary>
    Private Function WriteEmailToFile(ByVal Message As String) As Boolean

      Dim S As StreamWriter = File.CreateText(m_ConfigPath & Guid.NewGuid().ToString() + ".msg")
      S.WriteLine(Message)
      S.Close()

    End Function



End Class
