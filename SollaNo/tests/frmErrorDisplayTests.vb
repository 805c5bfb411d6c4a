''' <summary>
''' The report dialog's layout, by the figures its comments give: 250 high with no message, each
''' one-line message 20 + 10 more, and 40 less without a custom message.
''' </summary>
Public Class frmErrorDisplayTests

    ''' <summary>
    ''' Sets CustomMessage before calling show, so the layout can use it; show must run a modal
    ''' message loop, since the closer's timer only ticks inside one, and Single then requires
    ''' exactly one report to have opened.
    ''' </summary>
    Private Shared Function Open(ByVal sCustomMessage As String, ByVal show As Action(Of frmErrorDisplay)) As Report
        Using oCloser As New DialogCloser, frmReport As New frmErrorDisplay
            frmReport.CustomMessage = sCustomMessage
            show(frmReport)
            Return oCloser.Reports.Single()
        End Using
    End Function

    <Fact>
    Public Sub ErrorReportGrowsWithEachMessage()
        Dim oReport As Report = Open("Call support", Sub(f) f.ShowErrorReport(New List(Of tJobResult) From {New tJobResult("Disk full"), New tJobResult("Queue stuck")}))
        Assert.Equal({"Disk full", "Queue stuck"}, oReport.Messages)
        ' With two one-line messages, the height is 250 + 2 × (20 + 10) = 310.
        Assert.Equal(310, oReport.Height)
        Assert.Equal(230, oReport.OkTop)
        Assert.Equal(200, oReport.CustomTop)
        Assert.Equal("Call support", oReport.CustomText)
        Assert.True(oReport.ErrorLogo)
        Assert.False(oReport.InfoLogo)
        Assert.StartsWith("Bridelor Plus Error Report - ", oReport.Caption)
    End Sub

    <Fact>
    Public Sub InformationReportWithAWideMessageAndNoCustomMessage()
        Dim oReport As Report = Open("", Sub(f) f.showInformationReport(New List(Of tJobResult) From {New tJobResult(New String("x"c, 200), 1)}))
        ' A 200-character message wraps onto two lines, so its label is 40 high instead of 20.
        Assert.Equal({40}, oReport.Heights)
        ' The height is 250 + (40 + 10) − 40 = 260, where the last 40 is dropped because there is
        ' no custom message.
        Assert.Equal(260, oReport.Height)
        Assert.Equal(180, oReport.OkTop)
        Assert.Equal("", oReport.CustomText)
        Assert.True(oReport.InfoLogo)
        Assert.False(oReport.ErrorLogo)
    End Sub

    <Fact>
    Public Sub StringListShowsEveryMessage()
        ' The string-array overload must give the same messages and the same 310 height as the
        ' tJobResult list.
        Dim oReport As Report = Open("Call support", Sub(f) f.ShowErrorReport(New String() {"Disk full", "Queue stuck"}))
        Assert.Equal({"Disk full", "Queue stuck"}, oReport.Messages)
        Assert.Equal(310, oReport.Height)
    End Sub

End Class
