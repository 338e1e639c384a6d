Namespace CabineTRACK.Talvonia.CoreUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditStation
        Inherits System.Windows.Forms.Form

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                If disposing Then
                        If Not (components Is Nothing) Then
                                components.Dispose()
                        End If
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
                Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEditStation))
                Me.lblName = New System.Windows.Forms.Label()
                Me.txtName = New System.Windows.Forms.TextBox()
                Me.lblIPAddress = New System.Windows.Forms.Label()
                Me.txtIPAddress = New System.Windows.Forms.TextBox()
                Me.btnOK = New System.Windows.Forms.Button()
                Me.btnCancel = New System.Windows.Forms.Button()
                Me.lblSeparator = New System.Windows.Forms.Label()
                Me.rtxActivationKey = New System.Windows.Forms.RichTextBox()
                Me.rtxLicenseKey = New System.Windows.Forms.RichTextBox()
                Me.Label1 = New System.Windows.Forms.Label()
                Me.lblDescription = New System.Windows.Forms.Label()
                Me.Label2 = New System.Windows.Forms.Label()
                Me.txtDescription = New System.Windows.Forms.TextBox()
                Me.pnlAliasName = New System.Windows.Forms.Panel()
                Me.txtStationAliasName = New System.Windows.Forms.TextBox()
                Me.Label3 = New System.Windows.Forms.Label()
                Me.cbEnableStationAlias = New System.Windows.Forms.CheckBox()
                Me.Label6 = New System.Windows.Forms.Label()
                Me.txtStationId = New System.Windows.Forms.TextBox()
                Me.pnlAliasName.SuspendLayout()
                Me.SuspendLayout()
                '
                'lblName
                '
                Me.lblName.AutoSize = True
                Me.lblName.Location = New System.Drawing.Point(10, 38)
                Me.lblName.Name = "lblName"
                Me.lblName.Size = New System.Drawing.Size(106, 23)
                Me.lblName.TabIndex = 1
                Me.lblName.Text = "Name*"
                '
                'txtName
                '
                Me.txtName.Location = New System.Drawing.Point(118, 38)
                Me.txtName.MaxLength = 20
                Me.txtName.Name = "txtName"
                Me.txtName.Size = New System.Drawing.Size(259, 22)
                Me.txtName.TabIndex = 2
                '
                'lblIPAddress
                '
                Me.lblIPAddress.AutoSize = True
                Me.lblIPAddress.Location = New System.Drawing.Point(10, 68)
                Me.lblIPAddress.Name = "lblIPAddress"
                Me.lblIPAddress.Size = New System.Drawing.Size(106, 23)
                Me.lblIPAddress.TabIndex = 3
                Me.lblIPAddress.Text = "IP Address*"
                '
                'txtIPAddress
                '
                Me.txtIPAddress.Location = New System.Drawing.Point(118, 68)
                Me.txtIPAddress.MaxLength = 15
                Me.txtIPAddress.Name = "txtIPAddress"
                Me.txtIPAddress.Size = New System.Drawing.Size(113, 22)
                Me.txtIPAddress.TabIndex = 4
                '
                'btnOK
                '
                Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
                Me.btnOK.Location = New System.Drawing.Point(138, 337)
                Me.btnOK.Name = "btnOK"
                Me.btnOK.Size = New System.Drawing.Size(73, 23)
                Me.btnOK.TabIndex = 9
                Me.btnOK.Text = "OK"
                Me.btnOK.UseVisualStyleBackColor = True
                '
                'btnCancel
                '
                Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
                Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
                Me.btnCancel.Location = New System.Drawing.Point(220, 337)
                Me.btnCancel.Name = "btnCancel"
                Me.btnCancel.Size = New System.Drawing.Size(73, 23)
                Me.btnCancel.TabIndex = 10
                Me.btnCancel.Text = "Cancel"
                Me.btnCancel.UseVisualStyleBackColor = True
                '
                'lblSeparator
                '
                Me.lblSeparator.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
                Me.lblSeparator.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
                Me.lblSeparator.Location = New System.Drawing.Point(0, 331)
                Me.lblSeparator.Name = "lblSeparator"
                Me.lblSeparator.Size = New System.Drawing.Size(400, 2)
                Me.lblSeparator.TabIndex = 12
                '
                'rtxActivationKey
                '
                Me.rtxActivationKey.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
                Me.rtxActivationKey.Location = New System.Drawing.Point(118, 204)
                Me.rtxActivationKey.MaxLength = 1000
                Me.rtxActivationKey.Name = "rtxActivationKey"
                Me.rtxActivationKey.Size = New System.Drawing.Size(259, 36)
                Me.rtxActivationKey.TabIndex = 6
                Me.rtxActivationKey.Text = ""
                '
                'rtxLicenseKey
                '
                Me.rtxLicenseKey.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
                Me.rtxLicenseKey.Location = New System.Drawing.Point(118, 107)
                Me.rtxLicenseKey.MaxLength = 1000
                Me.rtxLicenseKey.Name = "rtxLicenseKey"
                Me.rtxLicenseKey.Size = New System.Drawing.Size(259, 35)
                Me.rtxLicenseKey.TabIndex = 6
                Me.rtxLicenseKey.Text = ""
                '
                'Label1
                '
                Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Left
                Me.Label1.AutoSize = True
                Me.Label1.Location = New System.Drawing.Point(9, 102)
                Me.Label1.Name = "Label1"
                Me.Label1.Size = New System.Drawing.Size(107, 44)
                Me.Label1.TabIndex = 5
                Me.Label1.Text = "License Key"
                '
                'lblDescription
                '
                Me.lblDescription.Anchor = System.Windows.Forms.AnchorStyles.Left
                Me.lblDescription.AutoSize = True
                Me.lblDescription.Location = New System.Drawing.Point(9, 275)
                Me.lblDescription.Name = "lblDescription"
                Me.lblDescription.Size = New System.Drawing.Size(107, 48)
                Me.lblDescription.TabIndex = 3
                Me.lblDescription.Text = "Description"
                '
                'Label2
                '
                Me.Label2.AutoSize = True
                Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                Me.Label2.Location = New System.Drawing.Point(10, 211)
                Me.Label2.Name = "Label2"
                Me.Label2.Size = New System.Drawing.Size(106, 22)
                Me.Label2.TabIndex = 7
                Me.Label2.Text = "Activation Key"
                '
                'txtDescription
                '
                Me.txtDescription.Location = New System.Drawing.Point(118, 279)
                Me.txtDescription.MaxLength = 50
                Me.txtDescription.Name = "txtDescription"
                Me.txtDescription.Size = New System.Drawing.Size(259, 42)
                Me.txtDescription.TabIndex = 4
                '
                'pnlAliasName
                '
                Me.pnlAliasName.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
                Me.pnlAliasName.Controls.Add(Me.txtStationAliasName)
                Me.pnlAliasName.Controls.Add(Me.Label3)
                Me.pnlAliasName.Location = New System.Drawing.Point(8, 147)
                Me.pnlAliasName.Name = "pnlAliasName"
                Me.pnlAliasName.Size = New System.Drawing.Size(384, 51)
                Me.pnlAliasName.TabIndex = 13
                '
                'txtStationAliasName
                '
                Me.txtStationAliasName.Location = New System.Drawing.Point(110, 24)
                Me.txtStationAliasName.MaxLength = 20
                Me.txtStationAliasName.Name = "txtStationAliasName"
                Me.txtStationAliasName.Size = New System.Drawing.Size(259, 22)
                Me.txtStationAliasName.TabIndex = 7
                '
                'Label3
                '
                Me.Label3.AutoSize = True
                Me.Label3.Location = New System.Drawing.Point(5, 24)
                Me.Label3.Name = "Label3"
                Me.Label3.Size = New System.Drawing.Size(111, 22)
                Me.Label3.TabIndex = 6
                Me.Label3.Text = "Alias"
                '
                'cbEnableStationAlias
                '
                Me.cbEnableStationAlias.Anchor = System.Windows.Forms.AnchorStyles.Left
                Me.cbEnableStationAlias.AutoSize = True
                Me.cbEnableStationAlias.Location = New System.Drawing.Point(11, 150)
                Me.cbEnableStationAlias.Name = "cbEnableStationAlias"
                Me.cbEnableStationAlias.Size = New System.Drawing.Size(239, 21)
                Me.cbEnableStationAlias.TabIndex = 0
                Me.cbEnableStationAlias.Text = "Enable Station Alias (Short Name)"
                Me.cbEnableStationAlias.UseVisualStyleBackColor = True
                '
                'Label6
                '
                Me.Label6.AutoSize = True
                Me.Label6.Location = New System.Drawing.Point(9, 9)
                Me.Label6.Name = "Label6"
                Me.Label6.Size = New System.Drawing.Size(106, 23)
                Me.Label6.TabIndex = 1
                Me.Label6.Text = "Station ID"
                '
                'txtStationId
                '
                Me.txtStationId.Location = New System.Drawing.Point(117, 9)
                Me.txtStationId.MaxLength = 4
                Me.txtStationId.Name = "txtStationId"
                Me.txtStationId.Size = New System.Drawing.Size(259, 22)
                Me.txtStationId.TabIndex = 2
                '
                'frmEditStation
                '
                Me.AcceptButton = Me.btnOK
                Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
                Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
                Me.CancelButton = Me.btnCancel
                Me.ClientSize = New System.Drawing.Size(405, 373)
                Me.ControlBox = False
                Me.Controls.Add(Me.Label6)
                Me.Controls.Add(Me.txtStationId)
                Me.Controls.Add(Me.cbEnableStationAlias)
                Me.Controls.Add(Me.pnlAliasName)
                Me.Controls.Add(Me.txtDescription)
                Me.Controls.Add(Me.Label2)
                Me.Controls.Add(Me.rtxActivationKey)
                Me.Controls.Add(Me.rtxLicenseKey)
                Me.Controls.Add(Me.Label1)
                Me.Controls.Add(Me.lblDescription)
                Me.Controls.Add(Me.lblName)
                Me.Controls.Add(Me.txtName)
                Me.Controls.Add(Me.lblIPAddress)
                Me.Controls.Add(Me.txtIPAddress)
                Me.Controls.Add(Me.lblSeparator)
                Me.Controls.Add(Me.btnOK)
                Me.Controls.Add(Me.btnCancel)
                Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
                Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
                Me.Name = "frmEditStation"
                Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
                Me.Text = "New Station"
                Me.pnlAliasName.ResumeLayout(False)
                Me.pnlAliasName.PerformLayout()
                Me.ResumeLayout(False)
                Me.PerformLayout()

        End Sub
        Friend WithEvents lblName As System.Windows.Forms.Label
        Friend WithEvents txtName As System.Windows.Forms.TextBox
        Friend WithEvents lblIPAddress As System.Windows.Forms.Label
        Friend WithEvents txtIPAddress As System.Windows.Forms.TextBox
        Friend WithEvents btnOK As System.Windows.Forms.Button
        Friend WithEvents btnCancel As System.Windows.Forms.Button
        Friend WithEvents lblSeparator As System.Windows.Forms.Label
        Friend WithEvents rtxActivationKey As System.Windows.Forms.RichTextBox
        Friend WithEvents rtxLicenseKey As System.Windows.Forms.RichTextBox
        Friend WithEvents Label1 As System.Windows.Forms.Label
        Friend WithEvents lblDescription As System.Windows.Forms.Label
        Friend WithEvents Label2 As System.Windows.Forms.Label
        Friend WithEvents txtDescription As System.Windows.Forms.TextBox
        Friend WithEvents pnlAliasName As System.Windows.Forms.Panel
        Friend WithEvents txtStationAliasName As System.Windows.Forms.TextBox
        Friend WithEvents Label3 As System.Windows.Forms.Label
        Friend WithEvents cbEnableStationAlias As System.Windows.Forms.CheckBox
        Friend WithEvents Label6 As System.Windows.Forms.Label
        Friend WithEvents txtStationId As System.Windows.Forms.TextBox
End Class
End Namespace
