<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LicenceKeyForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LicenceKeyForm))
        Me.productKeyBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.activateBtn = New System.Windows.Forms.Button()
        Me.lbl3 = New System.Windows.Forms.Label()
        Me.statusLabel = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnGoToSite = New System.Windows.Forms.Button()
        Me.btnResetLicence = New System.Windows.Forms.Button()
        Me.btnDeactivate = New System.Windows.Forms.Button()
        Me.tTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'productKeyBox
        '
        Me.productKeyBox.Location = New System.Drawing.Point(92, 58)
        Me.productKeyBox.Name = "productKeyBox"
        Me.productKeyBox.Size = New System.Drawing.Size(410, 20)
        Me.productKeyBox.TabIndex = 5
        Me.tTip.SetToolTip(Me.productKeyBox, "Paste your licence code/ product key here. If you have purchased Openbox but not " &
        "received a key, please contact support.")
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 61)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(67, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "License key:"
        '
        'activateBtn
        '
        Me.activateBtn.Enabled = False
        Me.activateBtn.Location = New System.Drawing.Point(520, 52)
        Me.activateBtn.Name = "activateBtn"
        Me.activateBtn.Size = New System.Drawing.Size(92, 30)
        Me.activateBtn.TabIndex = 8
        Me.activateBtn.Text = "Activate online"
        Me.tTip.SetToolTip(Me.activateBtn, "Send the product key to the Openbox licensing server and unlock your copy of Open" &
        "box.")
        Me.activateBtn.UseVisualStyleBackColor = True
        '
        'lbl3
        '
        Me.lbl3.AutoSize = True
        Me.lbl3.Location = New System.Drawing.Point(20, 20)
        Me.lbl3.Name = "lbl3"
        Me.lbl3.Size = New System.Drawing.Size(40, 13)
        Me.lbl3.TabIndex = 9
        Me.lbl3.Text = "Status:"
        '
        'statusLabel
        '
        Me.statusLabel.AutoSize = True
        Me.statusLabel.Location = New System.Drawing.Point(90, 20)
        Me.statusLabel.Name = "statusLabel"
        Me.statusLabel.Size = New System.Drawing.Size(39, 13)
        Me.statusLabel.TabIndex = 10
        Me.statusLabel.Text = "Label2"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(345, 104)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(92, 30)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnGoToSite
        '
        Me.btnGoToSite.Location = New System.Drawing.Point(17, 104)
        Me.btnGoToSite.Name = "btnGoToSite"
        Me.btnGoToSite.Size = New System.Drawing.Size(92, 30)
        Me.btnGoToSite.TabIndex = 12
        Me.btnGoToSite.Text = "Purchase"
        Me.tTip.SetToolTip(Me.btnGoToSite, "Go to the Openbox website for options to purchase a licence")
        Me.btnGoToSite.UseVisualStyleBackColor = True
        '
        'btnResetLicence
        '
        Me.btnResetLicence.Location = New System.Drawing.Point(125, 104)
        Me.btnResetLicence.Name = "btnResetLicence"
        Me.btnResetLicence.Size = New System.Drawing.Size(92, 30)
        Me.btnResetLicence.TabIndex = 15
        Me.btnResetLicence.Text = "Refresh licence"
        Me.tTip.SetToolTip(Me.btnResetLicence, "If you are having problems with your licence, click here to force Openbox to cont" &
        "act the licensing server and update your licence status.")
        Me.btnResetLicence.UseVisualStyleBackColor = True
        '
        'btnDeactivate
        '
        Me.btnDeactivate.Location = New System.Drawing.Point(234, 104)
        Me.btnDeactivate.Name = "btnDeactivate"
        Me.btnDeactivate.Size = New System.Drawing.Size(92, 30)
        Me.btnDeactivate.TabIndex = 16
        Me.btnDeactivate.Text = "Deactivate"
        Me.tTip.SetToolTip(Me.btnDeactivate, "If you want to transfer your Openbox licence to another computer, you need to dea" &
        "ctivate it on this one first. Click here to do that.")
        Me.btnDeactivate.UseVisualStyleBackColor = True
        '
        'LicenceKeyForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(716, 153)
        Me.Controls.Add(Me.btnDeactivate)
        Me.Controls.Add(Me.btnResetLicence)
        Me.Controls.Add(Me.btnGoToSite)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.statusLabel)
        Me.Controls.Add(Me.lbl3)
        Me.Controls.Add(Me.activateBtn)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.productKeyBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LicenceKeyForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Openbox licensing"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents productKeyBox As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents activateBtn As Button
    Friend WithEvents lbl3 As Label
    Friend WithEvents statusLabel As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnGoToSite As Button
    Friend WithEvents btnResetLicence As Button
    Friend WithEvents tTip As ToolTip
    Friend WithEvents btnDeactivate As Button
End Class
