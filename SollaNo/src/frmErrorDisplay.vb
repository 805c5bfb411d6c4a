''' <summary>
''' Shows a modal list of messages, one label per message, stacked under the lblErrorMsg template
''' label. Each of the three report methods follows the same steps: it resets the form to a
''' 250-pixel base layout, then creates one label per message. For each label it grows the form and
''' pushes the OK button and custom-message label down by that label's height plus 10 pixels. It
''' then adds the labels, applies CustomMessage and blocks in ShowDialog until OK closes the form.
''' CustomMessage must therefore be set before a report method is called.
''' </summary>
Public Class frmErrorDisplay

    Private m_oErrorList(0) As String
    ''' <summary>
    ''' An empty value means no custom message, which makes each report method remove 40 pixels from
    ''' the layout.
    ''' </summary>
    Private m_sCustomMessage As String = ""

    Public Property CustomMessage() As String
        Get
            Return m_sCustomMessage
        End Get
        Set(ByVal Value As String)
            m_sCustomMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the report from a string array; the two list-based methods below repeat the same
    ''' layout logic for tJobResult messages.
    ''' </summary>
    Public Function ShowErrorReport(ByVal sErrorList() As String) As Long

        Dim iArrayIndex As Short
        Dim iYcoordinate As Integer
        Dim lblDynamicErrorLabels() As Label

        iArrayIndex = LBound(sErrorList)
        iYcoordinate = Me.lblErrorMsg.Top
        ' The upper bound is the entry count minus one, so there is one slot per entry; three
        ' entries give UBound 2.
        ReDim lblDynamicErrorLabels((UBound(sErrorList) - LBound(sErrorList)))
        ' Resetting to fixed positions makes each call start from the same layout before it grows.
        Me.Height = 250
        Me.btnOK.Top = 170
        Me.lblCustomMsg.Top = 140

        Do While iArrayIndex <= UBound(sErrorList)

            ' lblErrorMsgAUTO serves only to measure the text: its Width after taking the text is
            ' compared below with the fixed width of the new label.
            Me.lblErrorMsgAUTO.Text = " -  " & sErrorList(iArrayIndex).ToString

            lblDynamicErrorLabels(iArrayIndex) = New Label
            lblDynamicErrorLabels(iArrayIndex).AutoSize = False
            lblDynamicErrorLabels(iArrayIndex).Text = " -  " & sErrorList(iArrayIndex).ToString
            lblDynamicErrorLabels(iArrayIndex).Top = iYcoordinate
            lblDynamicErrorLabels(iArrayIndex).Left = lblErrorMsg.Left
            lblDynamicErrorLabels(iArrayIndex).Font = lblErrorMsg.Font

            lblDynamicErrorLabels(iArrayIndex).Width = lblErrorMsg.Width
            ' A text wider than the fixed label is given exactly two lines; with a 13-pixel
            ' template label the new label is 26 high, so the next row moves down by 36.
            If Me.lblErrorMsgAUTO.Width > lblDynamicErrorLabels(iArrayIndex).Width Then
                'word-wrap was set..assume it was over two lines
                lblDynamicErrorLabels(iArrayIndex).Height = lblErrorMsg.Height * 2
            Else
                lblDynamicErrorLabels(iArrayIndex).Height = lblErrorMsg.Height
            End If
            lblDynamicErrorLabels(iArrayIndex).Visible = True

            ' Each row adds height plus 10 to the next row's top, the form height and both lower
            ' controls; two single-line rows of 13 take the form from 250 to 296.
            iYcoordinate = iYcoordinate + lblDynamicErrorLabels(iArrayIndex).Height + 10
            'add dynamic height as it is populated
            Me.Height = Me.Height + lblDynamicErrorLabels(iArrayIndex).Height + 10
            Me.btnOK.Top = Me.btnOK.Top + lblDynamicErrorLabels(iArrayIndex).Height + 10
            Me.lblCustomMsg.Top = Me.lblCustomMsg.Top + lblDynamicErrorLabels(iArrayIndex).Height + 10

            iArrayIndex = iArrayIndex + 1

        Loop

        ' The labels are added only after the loop, once their final positions are known.
        Me.Controls.AddRange(lblDynamicErrorLabels)
        Me.lblCustomMsg.Text = Me.m_sCustomMessage
        ' Without a custom message, the OK button moves up 40 pixels into the space that label
        ' used; 296 becomes 256.
        If Me.m_sCustomMessage = "" Then
            'no custom message used, so remove that label 
            Me.btnOK.Top = Me.btnOK.Top - 40
            Me.Height = Me.Height - 40
        End If
        ' Modal; control returns only after the form closes.
        Me.ShowDialog()

    End Function
    ''' <summary>
    ''' Same layout as the error report, but it hides pctLogo and shows pctLogoInfo; an empty list
    ''' leaves only the base layout.
    ''' </summary>
    Public Sub showInformationReport(ByVal lstMessages As List(Of tJobResult))

        Me.pctLogo.Visible = False
        Me.pctLogoInfo.Visible = True
        Dim iYcoordinate As Integer = Me.lblErrorMsg.Top
        Dim dynamicMessageControls As New List(Of Label)
        Dim dynamicMessageControl As Label

        Me.Height = 250
        Me.btnOK.Top = 170
        Me.lblCustomMsg.Top = 140

        For Each currentMessage As tJobResult In lstMessages

            ' Set to measure the width, as in the string-array version.
            Me.lblErrorMsgAUTO.Text = " -  " & currentMessage.Message

            dynamicMessageControl = New Label
            dynamicMessageControl.AutoSize = False
            dynamicMessageControl.Text = " -  " & currentMessage.Message
            dynamicMessageControl.Top = iYcoordinate
            dynamicMessageControl.Left = lblErrorMsg.Left
            dynamicMessageControl.Font = lblErrorMsg.Font

            dynamicMessageControl.Width = lblErrorMsg.Width
            If Me.lblErrorMsgAUTO.Width > dynamicMessageControl.Width Then
                'word-wrap was set..assume it was over two lines
                dynamicMessageControl.Height = lblErrorMsg.Height * 2
            Else
                dynamicMessageControl.Height = lblErrorMsg.Height
            End If
            dynamicMessageControl.Visible = True

            iYcoordinate = iYcoordinate + dynamicMessageControl.Height + 10
            'add dynamic height as it is populated
            Me.Height = Me.Height + dynamicMessageControl.Height + 10
            Me.btnOK.Top = Me.btnOK.Top + dynamicMessageControl.Height + 10
            Me.lblCustomMsg.Top = Me.lblCustomMsg.Top + dynamicMessageControl.Height + 10

            ' Collected here so all labels can be added in one AddRange after the loop.
            dynamicMessageControls.Add(dynamicMessageControl)
        Next

        Me.Controls.AddRange(dynamicMessageControls.ToArray)
        Me.lblCustomMsg.Text = Me.m_sCustomMessage
        If Me.m_sCustomMessage = "" Then
            'no custom message used, so remove that label 
            Me.btnOK.Top = Me.btnOK.Top - 40
            Me.Height = Me.Height - 40
        End If
        Me.ShowDialog()

    End Sub
    ''' <summary>
    ''' List-based error report; it shows pctLogo and hides pctLogoInfo, the reverse of
    ''' showInformationReport.
    ''' </summary>
    Public Sub ShowErrorReport(ByVal lstMessages As List(Of tJobResult))

        Me.pctLogo.Visible = True
        Me.pctLogoInfo.Visible = False
        Dim iYcoordinate As Integer = Me.lblErrorMsg.Top
        Dim dynamicErrorlabels As New List(Of Label)
        Dim dynamicErrorlabel As Label

        Me.Height = 250
        Me.btnOK.Top = 170
        Me.lblCustomMsg.Top = 140

        For Each currentMessage As tJobResult In lstMessages

            Me.lblErrorMsgAUTO.Text = " -  " & currentMessage.Message

            dynamicErrorlabel = New Label
            dynamicErrorlabel.AutoSize = False
            dynamicErrorlabel.Text = " -  " & currentMessage.Message
            dynamicErrorlabel.Top = iYcoordinate
            dynamicErrorlabel.Left = lblErrorMsg.Left
            dynamicErrorlabel.Font = lblErrorMsg.Font

            dynamicErrorlabel.Width = lblErrorMsg.Width
            If Me.lblErrorMsgAUTO.Width > dynamicErrorlabel.Width Then
                'word-wrap was set..assume it was over two lines
                dynamicErrorlabel.Height = lblErrorMsg.Height * 2
            Else
                dynamicErrorlabel.Height = lblErrorMsg.Height
            End If
            dynamicErrorlabel.Visible = True

            iYcoordinate = iYcoordinate + dynamicErrorlabel.Height + 10
            'add dynamic height as it is populated
            Me.Height = Me.Height + dynamicErrorlabel.Height + 10
            Me.btnOK.Top = Me.btnOK.Top + dynamicErrorlabel.Height + 10
            Me.lblCustomMsg.Top = Me.lblCustomMsg.Top + dynamicErrorlabel.Height + 10

            dynamicErrorlabels.Add(dynamicErrorlabel)
        Next

        Me.Controls.AddRange(dynamicErrorlabels.ToArray)
        Me.lblCustomMsg.Text = Me.m_sCustomMessage
        If Me.m_sCustomMessage = "" Then
            'no custom message used, so remove that label 
            Me.btnOK.Top = Me.btnOK.Top - 40
            Me.Height = Me.Height - 40
        End If
        Me.ShowDialog()

    End Sub
    Private Sub frmErrorDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The caption gets the current date and time each time the form loads.
        Me.Text = "Bridelor Plus Error Report - " & Now()
    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Closing the form ends the ShowDialog call in whichever report method opened it.
        Me.Close()
    End Sub
End Class
