Namespace UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmDorvaLia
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmDorvaLia))
        Me.commandReceivedLabel = New System.Windows.Forms.Label()
        Me.txtInboundCommand = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblOutboundData = New System.Windows.Forms.Label()
        Me.lblOutboundCommand = New System.Windows.Forms.Label()
        Me.lblInboundData = New System.Windows.Forms.Label()
        Me.txtOutboundData = New System.Windows.Forms.TextBox()
        Me.txtOutboundCommand = New System.Windows.Forms.TextBox()
        Me.txtInboundData = New System.Windows.Forms.TextBox()
        Me.lblInboundCommand = New System.Windows.Forms.Label()
        Me.inactivityTimer = New System.Windows.Forms.Timer(Me.components)
        Me.btnLoginToOutlook = New System.Windows.Forms.Button()
        Me.btnLoginOnly = New System.Windows.Forms.Button()
        Me.btnInboxCount = New System.Windows.Forms.Button()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.btn_Logout = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'commandReceivedLabel
        '
        Me.commandReceivedLabel.AutoSize = True
        Me.commandReceivedLabel.Location = New System.Drawing.Point(13, 13)
        Me.commandReceivedLabel.Name = "commandReceivedLabel"
        Me.commandReceivedLabel.Size = New System.Drawing.Size(0, 13)
        Me.commandReceivedLabel.TabIndex = 0
        '
        'txtInboundCommand
        '
        Me.txtInboundCommand.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtInboundCommand.Location = New System.Drawing.Point(127, 3)
        Me.txtInboundCommand.Multiline = True
        Me.txtInboundCommand.Name = "txtInboundCommand"
        Me.txtInboundCommand.ReadOnly = True
        Me.txtInboundCommand.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtInboundCommand.Size = New System.Drawing.Size(646, 77)
        Me.txtInboundCommand.TabIndex = 1
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top _
                    Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 124.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.lblOutboundData, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.lblOutboundCommand, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblInboundData, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.txtOutboundData, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.txtOutboundCommand, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.txtInboundData, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.txtInboundCommand, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblInboundCommand, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(16, 12)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(776, 334)
        Me.TableLayoutPanel1.TabIndex = 2
        '
        'lblOutboundData
        '
        Me.lblOutboundData.AutoSize = True
        Me.lblOutboundData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblOutboundData.Location = New System.Drawing.Point(3, 249)
        Me.lblOutboundData.Name = "lblOutboundData"
        Me.lblOutboundData.Size = New System.Drawing.Size(118, 85)
        Me.lblOutboundData.TabIndex = 8
        Me.lblOutboundData.Text = "Outbound Data"
        Me.lblOutboundData.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblOutboundCommand
        '
        Me.lblOutboundCommand.AutoSize = True
        Me.lblOutboundCommand.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblOutboundCommand.Location = New System.Drawing.Point(3, 166)
        Me.lblOutboundCommand.Name = "lblOutboundCommand"
        Me.lblOutboundCommand.Size = New System.Drawing.Size(118, 83)
        Me.lblOutboundCommand.TabIndex = 7
        Me.lblOutboundCommand.Text = "Outbound Commands"
        Me.lblOutboundCommand.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblInboundData
        '
        Me.lblInboundData.AutoSize = True
        Me.lblInboundData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblInboundData.Location = New System.Drawing.Point(3, 83)
        Me.lblInboundData.Name = "lblInboundData"
        Me.lblInboundData.Size = New System.Drawing.Size(118, 83)
        Me.lblInboundData.TabIndex = 6
        Me.lblInboundData.Text = "Inbound Data:"
        Me.lblInboundData.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtOutboundData
        '
        Me.txtOutboundData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtOutboundData.Location = New System.Drawing.Point(127, 252)
        Me.txtOutboundData.Multiline = True
        Me.txtOutboundData.Name = "txtOutboundData"
        Me.txtOutboundData.ReadOnly = True
        Me.txtOutboundData.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtOutboundData.Size = New System.Drawing.Size(646, 79)
        Me.txtOutboundData.TabIndex = 4
        '
        'txtOutboundCommand
        '
        Me.txtOutboundCommand.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtOutboundCommand.Location = New System.Drawing.Point(127, 169)
        Me.txtOutboundCommand.Multiline = True
        Me.txtOutboundCommand.Name = "txtOutboundCommand"
        Me.txtOutboundCommand.ReadOnly = True
        Me.txtOutboundCommand.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtOutboundCommand.Size = New System.Drawing.Size(646, 77)
        Me.txtOutboundCommand.TabIndex = 3
        '
        'txtInboundData
        '
        Me.txtInboundData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtInboundData.Location = New System.Drawing.Point(127, 86)
        Me.txtInboundData.Multiline = True
        Me.txtInboundData.Name = "txtInboundData"
        Me.txtInboundData.ReadOnly = True
        Me.txtInboundData.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtInboundData.Size = New System.Drawing.Size(646, 77)
        Me.txtInboundData.TabIndex = 2
        '
        'lblInboundCommand
        '
        Me.lblInboundCommand.AutoSize = True
        Me.lblInboundCommand.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblInboundCommand.Location = New System.Drawing.Point(3, 0)
        Me.lblInboundCommand.Name = "lblInboundCommand"
        Me.lblInboundCommand.Size = New System.Drawing.Size(118, 83)
        Me.lblInboundCommand.TabIndex = 5
        Me.lblInboundCommand.Text = "Inbound Commands:"
        Me.lblInboundCommand.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'inactivityTimer
        '
        Me.inactivityTimer.Interval = 1000
        '
        'btnLoginToOutlook
        '
        Me.btnLoginToOutlook.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLoginToOutlook.Location = New System.Drawing.Point(16, 352)
        Me.btnLoginToOutlook.Name = "btnLoginToOutlook"
        Me.btnLoginToOutlook.Size = New System.Drawing.Size(121, 23)
        Me.btnLoginToOutlook.TabIndex = 3
        Me.btnLoginToOutlook.Text = "Login To Outlook"
        Me.btnLoginToOutlook.UseVisualStyleBackColor = True
        '
        'btnLoginOnly
        '
        Me.btnLoginOnly.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLoginOnly.Location = New System.Drawing.Point(143, 352)
        Me.btnLoginOnly.Name = "btnLoginOnly"
        Me.btnLoginOnly.Size = New System.Drawing.Size(121, 23)
        Me.btnLoginOnly.TabIndex = 4
        Me.btnLoginOnly.Text = "Login Only"
        Me.btnLoginOnly.UseVisualStyleBackColor = True
        '
        'btnInboxCount
        '
        Me.btnInboxCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnInboxCount.Location = New System.Drawing.Point(397, 352)
        Me.btnInboxCount.Name = "btnInboxCount"
        Me.btnInboxCount.Size = New System.Drawing.Size(121, 23)
        Me.btnInboxCount.TabIndex = 5
        Me.btnInboxCount.Text = "Get Inbox Count"
        Me.btnInboxCount.UseVisualStyleBackColor = True
        '
        'lblMessage
        '
        Me.lblMessage.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblMessage.AutoSize = True
        Me.lblMessage.Location = New System.Drawing.Point(524, 349)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(0, 13)
        Me.lblMessage.TabIndex = 6
        '
        'btn_Logout
        '
        Me.btn_Logout.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btn_Logout.Location = New System.Drawing.Point(270, 352)
        Me.btn_Logout.Name = "btn_Logout"
        Me.btn_Logout.Size = New System.Drawing.Size(121, 23)
        Me.btn_Logout.TabIndex = 7
        Me.btn_Logout.Text = "Logout"
        Me.btn_Logout.UseVisualStyleBackColor = True
        '
        'FrmDorvaLia
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(804, 447)
        Me.Controls.Add(Me.btn_Logout)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.btnInboxCount)
        Me.Controls.Add(Me.btnLoginOnly)
        Me.Controls.Add(Me.btnLoginToOutlook)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.commandReceivedLabel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmDorvaLia"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "DorvaLia"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents commandReceivedLabel As System.Windows.Forms.Label
    Friend WithEvents txtInboundCommand As System.Windows.Forms.TextBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents txtOutboundData As System.Windows.Forms.TextBox
    Friend WithEvents txtOutboundCommand As System.Windows.Forms.TextBox
    Friend WithEvents txtInboundData As System.Windows.Forms.TextBox
    Friend WithEvents lblOutboundData As System.Windows.Forms.Label
    Friend WithEvents lblOutboundCommand As System.Windows.Forms.Label
    Friend WithEvents lblInboundData As System.Windows.Forms.Label
    Friend WithEvents lblInboundCommand As System.Windows.Forms.Label
    Friend WithEvents inactivityTimer As System.Windows.Forms.Timer
    Friend WithEvents btnLoginToOutlook As System.Windows.Forms.Button
    Friend WithEvents btnLoginOnly As System.Windows.Forms.Button
    Friend WithEvents btnInboxCount As System.Windows.Forms.Button
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents btn_Logout As System.Windows.Forms.Button

End Class
End Namespace
