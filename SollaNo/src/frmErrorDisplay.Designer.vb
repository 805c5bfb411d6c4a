<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmErrorDisplay
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmErrorDisplay))
        Me.pctLogo = New System.Windows.Forms.PictureBox()
        Me.lblHeader2 = New System.Windows.Forms.Label()
        Me.lblErrorMsg = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.lblCustomMsg = New System.Windows.Forms.Label()
        Me.lblErrorMsgAUTO = New System.Windows.Forms.Label()
        Me.pctLogoInfo = New System.Windows.Forms.PictureBox()
        CType(Me.pctLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctLogoInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pctLogo
        '
        Me.pctLogo.BackgroundImage = CType(resources.GetObject("pctLogo.BackgroundImage"), System.Drawing.Image)
        Me.pctLogo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pctLogo.Image = CType(resources.GetObject("pctLogo.Image"), System.Drawing.Image)
        Me.pctLogo.Location = New System.Drawing.Point(0, 0)
        Me.pctLogo.Name = "pctLogo"
        Me.pctLogo.Size = New System.Drawing.Size(699, 99)
        Me.pctLogo.TabIndex = 0
        Me.pctLogo.TabStop = False
        Me.pctLogo.Visible = False
        '
        'lblHeader2
        '
        Me.lblHeader2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader2.Location = New System.Drawing.Point(0, 100)
        Me.lblHeader2.Name = "lblHeader2"
        Me.lblHeader2.Size = New System.Drawing.Size(699, 31)
        Me.lblHeader2.TabIndex = 2
        Me.lblHeader2.Text = "The following errors were reported during an automated system check"
        Me.lblHeader2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblErrorMsg
        '
        Me.lblErrorMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErrorMsg.Location = New System.Drawing.Point(40, 140)
        Me.lblErrorMsg.Name = "lblErrorMsg"
        Me.lblErrorMsg.Size = New System.Drawing.Size(648, 20)
        Me.lblErrorMsg.TabIndex = 4
        Me.lblErrorMsg.Text = "Generic Error Msg"
        Me.lblErrorMsg.Visible = False
        '
        'btnOK
        '
        Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.Location = New System.Drawing.Point(250, 170)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(200, 40)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lblCustomMsg
        '
        Me.lblCustomMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustomMsg.ForeColor = System.Drawing.Color.DarkRed
        Me.lblCustomMsg.Location = New System.Drawing.Point(4, 140)
        Me.lblCustomMsg.Name = "lblCustomMsg"
        Me.lblCustomMsg.Size = New System.Drawing.Size(684, 20)
        Me.lblCustomMsg.TabIndex = 6
        Me.lblCustomMsg.Text = "Please contact PELLETO Customer Support at 555-0100 x3"
        Me.lblCustomMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblErrorMsgAUTO
        '
        Me.lblErrorMsgAUTO.AutoSize = True
        Me.lblErrorMsgAUTO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErrorMsgAUTO.Location = New System.Drawing.Point(40, 140)
        Me.lblErrorMsgAUTO.Name = "lblErrorMsgAUTO"
        Me.lblErrorMsgAUTO.Size = New System.Drawing.Size(138, 20)
        Me.lblErrorMsgAUTO.TabIndex = 7
        Me.lblErrorMsgAUTO.Text = "Generic Error Msg"
        Me.lblErrorMsgAUTO.Visible = False
        '
        'pctLogoInfo
        '
        Me.pctLogoInfo.BackgroundImage = CType(resources.GetObject("pctLogoInfo.BackgroundImage"), System.Drawing.Image)
        Me.pctLogoInfo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pctLogoInfo.Image = CType(resources.GetObject("pctLogoInfo.Image"), System.Drawing.Image)
        Me.pctLogoInfo.InitialImage = CType(resources.GetObject("pctLogoInfo.InitialImage"), System.Drawing.Image)
        Me.pctLogoInfo.Location = New System.Drawing.Point(0, 0)
        Me.pctLogoInfo.Name = "pctLogoInfo"
        Me.pctLogoInfo.Size = New System.Drawing.Size(699, 99)
        Me.pctLogoInfo.TabIndex = 8
        Me.pctLogoInfo.TabStop = False
        Me.pctLogoInfo.Visible = False
        '
        'frmErrorDisplay
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(692, 223)
        Me.ControlBox = False
        Me.Controls.Add(Me.pctLogoInfo)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblErrorMsg)
        Me.Controls.Add(Me.lblHeader2)
        Me.Controls.Add(Me.pctLogo)
        Me.Controls.Add(Me.lblCustomMsg)
        Me.Controls.Add(Me.lblErrorMsgAUTO)
        Me.Name = "frmErrorDisplay"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Bridelor Plus Error Report"
        Me.TopMost = True
        CType(Me.pctLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctLogoInfo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pctLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblHeader2 As System.Windows.Forms.Label
    Friend WithEvents lblErrorMsg As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lblCustomMsg As System.Windows.Forms.Label
    Friend WithEvents lblErrorMsgAUTO As System.Windows.Forms.Label
    Friend WithEvents pctLogoInfo As System.Windows.Forms.PictureBox
End Class
