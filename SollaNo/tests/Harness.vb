' One working folder, one message loop and one stand-in: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a message pump, a working folder holding SollaNo.cfg, and SQL run through
''' the SQL Server stand-in on localhost.
''' </summary>
Friend Module Harness

    ''' <summary>Pumps the message loop until the condition holds, for at most 20 s.</summary>
    Friend Sub Pump(ByVal condition As Func(Of Boolean))
        Dim dUntil As Date = Now.AddSeconds(20)
        Do Until condition() OrElse Now > dUntil
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Assert.True(condition(), "timed out")
    End Sub

    ''' <summary>Works in a new folder whose SollaNo.cfg holds these lines, or that has none.</summary>
    Friend Sub UseCfg(ByVal ParamArray lines() As String)
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(sFolder)
        If lines.Length > 0 Then IO.File.WriteAllLines(IO.Path.Combine(sFolder, "SollaNo.cfg"), lines)
        Environment.CurrentDirectory = sFolder
    End Sub

    Friend Sub RunSql(ByVal ParamArray statements() As String)
        Using oConnection As New SqlConnection("Server=localhost;User ID=test;Password=test")
            oConnection.Open()
            For Each sStatement As String In statements
                Using oCommand As New SqlCommand(sStatement, oConnection)
                    oCommand.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

End Module

''' <summary>What one report showed while it was open.</summary>
Friend Class Report
    Public Messages As New List(Of String)
    Public Heights As New List(Of Integer)
    Public ErrorLogo As Boolean
    Public InfoLogo As Boolean
    Public Height As Integer
    Public OkTop As Integer
    Public CustomTop As Integer
    Public CustomText As String
    Public Caption As String
End Class

''' <summary>
''' Closes each dialog that the code under test opens, as a user would: a report with its OK button,
''' noting what it showed, and a message box, noting its caption.
''' </summary>
Friend Class DialogCloser
    Implements IDisposable

    Public ReadOnly Reports As New List(Of Report)
    Public ReadOnly MessageBoxes As New List(Of String)
    Private WithEvents m_oTimer As New Timer With {.Interval = 50, .Enabled = True}

    Private Sub m_oTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_oTimer.Tick
        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If Not oForm.Visible Then Continue For
            If TypeOf oForm Is frmErrorDisplay Then
                Dim frmReport As frmErrorDisplay = CType(oForm, frmErrorDisplay)
                Dim oReport As New Report With {.ErrorLogo = frmReport.pctLogo.Visible, .InfoLogo = frmReport.pctLogoInfo.Visible,
                    .Height = frmReport.Height, .OkTop = frmReport.btnOK.Top, .CustomTop = frmReport.lblCustomMsg.Top,
                    .CustomText = frmReport.lblCustomMsg.Text, .Caption = frmReport.Text}
                For Each lblMessage As Label In frmReport.Controls.OfType(Of Label)().Where(Function(l) l.Text.StartsWith(" -  ") AndAlso l.Visible)
                    oReport.Messages.Add(lblMessage.Text.Substring(4))
                    oReport.Heights.Add(lblMessage.Height)
                Next
                Reports.Add(oReport)
                frmReport.btnOK.PerformClick()
            ElseIf TypeOf oForm IsNot frmSollaNo Then
                MessageBoxes.Add(oForm.Text)
                oForm.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oTimer.Dispose()
    End Sub

End Class
