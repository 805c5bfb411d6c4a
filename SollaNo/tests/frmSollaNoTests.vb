''' <summary>
''' The tray form as the program runs it: Show raises Load, which hides the form and starts the load
''' timer; each test pumps the message loop and closes the dialogs it opens.
''' </summary>
Public Class frmSollaNoTests

    <Fact>
    Public Sub LoadChecksTheConfigurationThenStartsTheMonitor()
        UseCfg("DatabaseServer: localhost", "StationID: Station1")
        Using oCloser As New DialogCloser, frmMain As New frmSollaNo
            frmMain.Show()
            Assert.False(frmMain.Visible)
            Assert.True(frmMain.nIcon.Visible)
            Pump(Function() frmMain.lblStatus.Text = "Configuration Loaded...")
            Assert.Equal(Color.Chartreuse, frmMain.BackColor)
            Pump(Function() frmMain.lblStatus.Text = "Idle...")
            Assert.True(frmMain.tmrMonitor.Enabled)
            Assert.Empty(oCloser.MessageBoxes)
        End Using
    End Sub

    <Fact>
    Public Sub LoadReportsAConfigurationThatFails()
        ' Nothing listens on port 1.
        UseCfg("DatabaseServer: localhost,1", "StationID: Station1")
        Using oCloser As New DialogCloser, frmMain As New frmSollaNo
            frmMain.Show()
            Pump(Function() oCloser.MessageBoxes.Count = 1)
            Assert.Equal("Configuration Failed...", frmMain.lblStatus.Text)
            Assert.Equal(Color.Red, frmMain.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub MissingCfgEndsTheProgram()
        UseCfg()
        Using oCloser As New DialogCloser, frmMain As New frmSollaNo
            frmMain.Show()
            Pump(Function() frmMain.IsDisposed)
            Assert.Equal(1, oCloser.MessageBoxes.Count)
            ' The tick ends there: no connection with empty settings, no second tick.
            Assert.Equal("Loading Configuration...", frmMain.lblStatus.Text)
            Assert.False(frmMain.tmrLoad.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub MonitorRunsDueJobsAndReportsTheirMessages()
        RunSql("INSERT INTO SollaNoJobs VALUES (31, 'Monitor', 'TestErrors', 1, 0), (32, 'Monitor', 'TestInfo', 1, 1), (33, 'Monitor', 'TestQuiet', 1, 0)",
               "CREATE PROCEDURE TestErrors AS SELECT 'Disk full' UNION ALL SELECT 'Queue stuck'",
               "CREATE PROCEDURE TestInfo AS SELECT 'Backup done'",
               "CREATE PROCEDURE TestQuiet AS SELECT ''")
        UseCfg("DatabaseServer: localhost", "StationID: Monitor", "CustomMsg: Call support")
        Using oCloser As New DialogCloser, frmMain As New frmSollaNo
            Dim iTicks As Integer = 0
            ' Added after the form's own handler, so it counts the ticks that have ended.
            AddHandler frmMain.tmrMonitor.Tick, Sub() iTicks += 1
            frmMain.Show()
            Pump(Function() frmMain.tmrMonitor.Enabled)
            frmMain.tmrMonitor.Interval = 100
            Pump(Function() iTicks = 1)
            Assert.Equal(2, oCloser.Reports.Count)
            Assert.Equal({"Disk full", "Queue stuck"}, oCloser.Reports(0).Messages)
            Assert.True(oCloser.Reports(0).ErrorLogo)
            Assert.Equal({"Backup done"}, oCloser.Reports(1).Messages)
            Assert.True(oCloser.Reports(1).InfoLogo)
            ' The reporting jobs wait MsgFrequency hours; the next tick opens no report.
            Pump(Function() iTicks = 2)
            Assert.Equal(2, oCloser.Reports.Count)
            ' A job that fails shows on the status line and the monitor goes on; once its row is
            ' gone it no longer runs.
            RunSql("INSERT INTO SollaNoJobs VALUES (34, 'Monitor', 'TestMissing', 1, 0)")
            Pump(Function() iTicks = 3)
            Assert.Equal("Monitoring Failed...", frmMain.lblStatus.Text)
            RunSql("DELETE FROM SollaNoJobs WHERE JobID = 34")
            Pump(Function() iTicks = 4)
            Assert.Equal("Idle...", frmMain.lblStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CloseMinimisesToTheTrayAndExitEnds()
        UseCfg("DatabaseServer: localhost", "StationID: Station1")
        Using frmMain As New frmSollaNo
            frmMain.Show()
            frmMain.WindowState = FormWindowState.Normal
            frmMain.Show()
            frmMain.Close()
            ' The window manager minimises it, then SizeChanged hides it.
            Pump(Function() frmMain.WindowState = FormWindowState.Minimized AndAlso Not frmMain.Visible)
            Assert.False(frmMain.IsDisposed)
            frmMain.ExitToolStripMenuItem.PerformClick()
            Assert.True(frmMain.IsDisposed)
            Assert.False(frmMain.nIcon.Visible)
        End Using
    End Sub

End Class
