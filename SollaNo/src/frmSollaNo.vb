' Runs a tray-resident monitor that polls a SQL Server database for a station's job list and shows
' reports when jobs return messages. On load the form hides to the notification area, and tmrLoad
' fires twice: first to read SollaNo.cfg and test the connection by running SollaNo_Retrieve, then
' to start tmrMonitor. Each monitor tick reloads the job list into m_cJobList, runs each job that
' is due as a stored procedure, and passes the collected rows to frmErrorDisplay. Both timers
' share the connection fields set during configuration, so monitoring must not start before the
' first load tick has run.
Imports System.Data.SqlClient


Public Class frmSollaNo

    Private m_oSQLConn As SqlConnection
    Private m_oSQLReader As SqlDataReader
    ''' <summary>
    ''' Jobs keyed by JobID. It is kept across monitor ticks so each job's LastMsg is remembered,
    ''' and it is rebuilt each tick from the returned rows.
    ''' </summary>
    Private m_cJobList As New Collection
    Private m_sDBServer As String
    Private m_sDBName As String
    Private m_sStationID As String
    Private m_sSQLUser As String
    Private m_sSQLPassword As String
    Private m_sCustomMsg As String = ""
    Private m_fConfigLoaded As Boolean = False
    ''' <summary>
    ''' Set only on the Exit path and the missing-config path. While it is False, a user close just
    ''' minimizes the form.
    ''' </summary>
    Private m_fCloseProgram As Boolean = False

    Private Sub frmSollaNo_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closes from other causes, such as a system shutdown, are not cancelled.
        If e.CloseReason = CloseReason.UserClosing And Not m_fCloseProgram Then
            e.Cancel = True
            Me.WindowState = FormWindowState.Minimized
        End If
    End Sub

    Private Sub frmSollaNo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'setup system tray icon
        Me.nIcon.Icon = Me.Icon
        Me.nIcon.ContextMenu = Me.ContextMenu

        'hide form
        Me.Hide()
        Me.nIcon.Visible = True

        'start load timer to give the form time to draw before locking up
        tmrLoad.Enabled = True
    End Sub

    Private Sub tmrLoad_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrLoad.Tick
        'Need form to draw before lock-up
        Dim cCFG As New CFG.CFGClnt

        ' The timer is stopped first and re-armed below for one more tick. When the config file
        ' exists, this handler therefore runs twice: once to load configuration and once to start
        ' monitoring.
        tmrLoad.Enabled = False
        If Not m_fConfigLoaded Then
            If IO.File.Exists("SollaNo.cfg") Then
                cCFG.OpenCfgFile("SollaNo.cfg")
            Else
                MsgBox("Unable to locate SollaNo.cfg. Exiting Program.")
                m_fCloseProgram = True
                Me.Close()
                Exit Sub
            End If

            m_sDBServer = cCFG.GetVal("DatabaseServer")
            m_sDBName = cCFG.GetVal("DatabaseName")
            ' A blank DatabaseName falls back to Mugshot. A blank DBUser switches to a built-in
            ' user and password and ignores DBPassword.
            If m_sDBName = "" Then m_sDBName = "Mugshot"
            m_sStationID = cCFG.GetVal("StationID")
            m_sSQLUser = cCFG.GetVal("DBUser")
            If m_sSQLUser = "" Then
                m_sSQLUser = "DWPA"
                m_sSQLPassword = "YOUR_DB_PASSWORD"
            Else
                m_sSQLPassword = cCFG.GetVal("DBPassword")
            End If
            m_sCustomMsg = cCFG.GetVal("CustomMsg")

            Me.lblStatus.Text = "Verifying Configuration..."
            Dim sSQLCommand As String = "execute SollaNo_Retrieve @StationID"
            Dim sqlComm As SqlCommand
            Try
                m_oSQLConn = New SqlConnection()
                m_oSQLConn.ConnectionString = "Server=" & m_sDBServer & ";Initial Catalog=" & m_sDBName & ";Trusted_Connection=false;User ID=" & _
                m_sSQLUser & ";Password=" & m_sSQLPassword & ";"
                m_oSQLConn.Open()

                sqlComm = New SqlClient.SqlCommand(sSQLCommand, m_oSQLConn)
                ' A missing StationID is sent as an empty string rather than a null parameter.
                sqlComm.Parameters.AddWithValue("@StationID", If(m_sStationID, ""))
                m_oSQLReader = sqlComm.ExecuteReader()

                ' One row is read only to prove the procedure runs. Its values are discarded, and
                ' tmrMonitor loads the job list itself.
                m_oSQLReader.Read()
                Me.lblStatus.Text = "Configuration Loaded..."
                Me.BackColor = Color.Chartreuse

            Catch ex As Exception
                Me.lblStatus.Text = "Configuration Failed..."
                Me.BackColor = Color.Red
                Console.WriteLine("Error: {0}", ex)
                MsgBox(ex.Message)

            Finally
                If Not IsNothing(m_oSQLReader) Then m_oSQLReader.Close()
                m_oSQLConn.Close()
            End Try

            ' This is set even after a failed check, so the second tick, 2000 ms later, still
            ' starts tmrMonitor.
            m_fConfigLoaded = True
            tmrLoad.Interval = 2000
            tmrLoad.Enabled = True
        Else
            Me.lblStatus.Text = "Idle..."
            Me.tmrMonitor.Enabled = True
        End If

        Me.nIcon.Text = "PELLETO Process Monitor - " & m_sDBServer
    End Sub

    Private Sub tmrMonitor_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrMonitor.Tick
        Dim iJobCount As Integer = 0
        Dim dLastMsg As Date
        Dim iCheck As Integer
        Dim iMsg As Integer = 0
        Dim aErrJobID(0) As Integer
        Dim aJobList As New List(Of tJobResult)
        Dim aInfoJobList As New List(Of tJobResult)
        Dim aJobResult(0) As String

        ' Stopped while a pass runs, and re-enabled when it ends, also after an exception.
        tmrMonitor.Enabled = False

        Me.lblStatus.Text = "Retrieving Job List..."
        Try
            m_oSQLConn = New SqlConnection()
            m_oSQLConn.ConnectionString = "Server=" & m_sDBServer & ";Initial Catalog=" & m_sDBName & ";Trusted_Connection=false;User ID=" & _
            m_sSQLUser & ";Password=" & m_sSQLPassword & ";"
            m_oSQLConn.Open()

            Dim sSQLCommand As String = "execute SollaNo_Retrieve @StationID"
            Dim sqlComm As SqlCommand = New SqlClient.SqlCommand(sSQLCommand, m_oSQLConn)
            sqlComm.Parameters.AddWithValue("@StationID", If(m_sStationID, ""))
            m_oSQLReader = sqlComm.ExecuteReader()

            Dim oJobItem As clsJobItem
            Dim cJobList As New Collection
            While m_oSQLReader.Read()
                oJobItem = New clsJobItem
                ' Column order from SollaNo_Retrieve is 0 JobID, 1 JobName (the procedure to run),
                ' 2 MsgFrequency in hours, and 3 Type.
                oJobItem.JobID = CStr(m_oSQLReader(0))
                oJobItem.JobName = m_oSQLReader(1).ToString
                oJobItem.MsgFrequency = m_oSQLReader(2).ToString
                oJobItem.Type = Convert.ToInt32(m_oSQLReader(3))

                ' The list lives across ticks, keyed by JobID. Existing entries are updated in
                ' place so their LastMsg survives, and jobs no longer listed are dropped.
                If m_cJobList.Contains(oJobItem.JobID) Then
                    m_cJobList(oJobItem.JobID).JobName = oJobItem.JobName
                    m_cJobList(oJobItem.JobID).MsgFrequency = oJobItem.MsgFrequency
                    m_cJobList(oJobItem.JobID).Type = oJobItem.Type
                Else
                    m_cJobList.Add(oJobItem, oJobItem.JobID)
                End If
                ' The Contains check is needed because Collection.Add throws on a duplicate key,
                ' which would happen if the same JobID came back twice.
                If Not cJobList.Contains(oJobItem.JobID) Then cJobList.Add(m_cJobList(oJobItem.JobID), oJobItem.JobID)
            End While
            m_oSQLReader.Close()
            m_cJobList = cJobList

            Me.lblStatus.Text = "Processing Jobs..."
            For iCheck = 1 To m_cJobList.Count
                ' A LastMsg equal to 12:00:00 AM counts as never reported, so the job runs now.
                ' Otherwise the job runs once MsgFrequency hours have passed: a LastMsg of 9:00
                ' with frequency 4 runs at or after 13:00.
                If m_cJobList(iCheck).LastMsg = "12:00:00 AM" Or _
                    m_cJobList(iCheck).LastMsg.AddHours(m_cJobList(iCheck).MsgFrequency) <= Now Then
                    sSQLCommand = CStr(m_cJobList(iCheck).JobName)

                    Dim sqlCommJob As SqlCommand = New SqlClient.SqlCommand(sSQLCommand, m_oSQLConn)
                    ' JobName is run as a stored procedure with no parameters. Only the first
                    ' column of each row is read, and blank values are skipped.
                    sqlCommJob.CommandType = System.Data.CommandType.StoredProcedure
                    m_oSQLReader = sqlCommJob.ExecuteReader()

                    While m_oSQLReader.Read()
                        If m_oSQLReader(0).ToString <> "" Then
                            ' aJobResult keeps slot 0 empty, so messages sit at 1 to UBound, and
                            ' UBound > 0 means the job returned at least one message. The array is
                            ' reset at the end of every iteration, including for jobs that were
                            ' not due.
                            ReDim Preserve aJobResult(UBound(aJobResult) + 1)
                            aJobResult(UBound(aJobResult)) = m_oSQLReader(0).ToString
                        End If
                    End While

                    If UBound(aJobResult) > 0 Then
                        ' IDs are stored one slot below the end, so the last slot stays empty.
                        ' After two jobs return messages, the length is 3 with IDs at 0 and 1,
                        ' which is why the LastMsg loops stop at UBound - 1.
                        ReDim Preserve aErrJobID(UBound(aErrJobID) + 1)
                        aErrJobID(UBound(aErrJobID) - 1) = m_cJobList(iCheck).JobID
                        For iMsg = 1 To UBound(aJobResult)
                            ' Type 0 goes to the error report, and any other Type goes to the
                            ' information report.
                            If m_cJobList(iCheck).Type = 0 Then
                                aJobList.Add(New tJobResult(aJobResult(iMsg), m_cJobList(iCheck).Type))
                            Else
                                aInfoJobList.Add(New tJobResult(aJobResult(iMsg), m_cJobList(iCheck).Type))
                            End If
                        Next
                    End If
                    m_oSQLReader.Close()
                End If

                ReDim aJobResult(0)
            Next

            If aJobList.Count > 0 Then
                Dim frmError As New frmErrorDisplay
                frmError.CustomMessage = m_sCustomMsg
                frmError.ShowErrorReport(aJobList)
                frmError = Nothing

                'Update LastMsg
                dLastMsg = Now
                ' Every job in aErrJobID gets the new time, including jobs whose messages went to
                ' the information list. A job that returned nothing keeps its old LastMsg and
                ' stays due on the next tick.
                For iJobCount = 0 To UBound(aErrJobID) - 1
                    m_cJobList(CStr(aErrJobID(iJobCount))).LastMsg = dLastMsg
                Next
            End If

            If aInfoJobList.Count > 0 Then
                Dim frmError As New frmErrorDisplay
                frmError.CustomMessage = m_sCustomMsg
                frmError.showInformationReport(aInfoJobList)
                frmError = Nothing

                'Update LastMsg
                dLastMsg = Now
                ' When both reports are shown, LastMsg ends up with this second, later time.
                For iJobCount = 0 To UBound(aErrJobID) - 1
                    m_cJobList(CStr(aErrJobID(iJobCount))).LastMsg = dLastMsg
                Next
            End If

            Me.lblStatus.Text = "Idle..."

        Catch ex As Exception
            Me.lblStatus.Text = "Monitoring Failed..."
            Console.WriteLine("Error: {0}", ex)

        Finally
            ' Closes a reader that was left open when an exception struck mid-read.
            If Not IsNothing(m_oSQLReader) AndAlso Not m_oSQLReader.IsClosed Then m_oSQLReader.Close()
            If Not IsNothing(m_oSQLConn) Then m_oSQLConn.Close()
            tmrMonitor.Enabled = True
        End Try
    End Sub

    Private Sub nIcon_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles nIcon.MouseDoubleClick
        ' Double-clicking the tray icon toggles between showing the form normally and hiding it
        ' minimized.
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Show()
            Me.WindowState = FormWindowState.Normal
        Else
            Me.Hide()
            Me.WindowState = FormWindowState.Minimized
        End If
    End Sub

    Private Sub frmSollaNo_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        ' Minimizing by any means hides the form, leaving only the tray icon.
        If Me.WindowState = FormWindowState.Minimized And Me.Visible Then Me.Hide()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        ' A ToolStripMenuItem's ToString returns its Text, so this proceeds only for an item
        ' captioned Exit. Setting m_fCloseProgram lets FormClosing allow the close.
        If sender.ToString = "Exit" Then
            m_fCloseProgram = True
            nIcon.Visible = False
            Me.Close()
        End If
    End Sub

    Private Sub nIcon_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles nIcon.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' Shows the strip menu 30 pixels above the cursor. This menu is separate from the
            ' ContextMenu assigned to the icon at load.
            Me.ContextMenuStrip1.Show(Cursor.Position.X, Cursor.Position.Y - 30)
        End If
    End Sub

End Class
