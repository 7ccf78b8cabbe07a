<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSignalMeter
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSignalMeter))
        Me.toolBar = New System.Windows.Forms.ToolStrip()
        Me.btnDonate = New System.Windows.Forms.ToolStripButton()
        Me.btnFacebook = New System.Windows.Forms.ToolStripButton()
        Me.btnBeepSignal = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnMute = New System.Windows.Forms.ToolStripButton()
        Me.btnTwitter = New System.Windows.Forms.ToolStripButton()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.lblServices = New System.Windows.Forms.Label()
        Me.lblBouquets = New System.Windows.Forms.Label()
        Me.lbServices = New System.Windows.Forms.ListBox()
        Me.lbBouquets = New System.Windows.Forms.ListBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lbSelectProfile = New System.Windows.Forms.Label()
        Me.btnProfiles = New System.Windows.Forms.Button()
        Me.cbProfile = New System.Windows.Forms.ComboBox()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.lblCurrentService = New System.Windows.Forms.Label()
        Me.ceSYNC = New System.Windows.Forms.CheckBox()
        Me.ceLock = New System.Windows.Forms.CheckBox()
        Me.lblAGC = New System.Windows.Forms.Label()
        Me.pbAGC = New System.Windows.Forms.ProgressBar()
        Me.lblBER = New System.Windows.Forms.Label()
        Me.pbBER = New System.Windows.Forms.ProgressBar()
        Me.lbldB = New System.Windows.Forms.Label()
        Me.pbdB = New System.Windows.Forms.ProgressBar()
        Me.lblSNR = New System.Windows.Forms.Label()
        Me.pbSNR = New System.Windows.Forms.ProgressBar()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusBar = New System.Windows.Forms.StatusStrip()
        Me.lblStatus2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblVersion2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.toolBar.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.StatusBar.SuspendLayout()
        Me.SuspendLayout()
        '
        'toolBar
        '
        Me.toolBar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.toolBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnDonate, Me.btnFacebook, Me.btnBeepSignal, Me.ToolStripSeparator1, Me.btnMute, Me.btnTwitter})
        Me.toolBar.Location = New System.Drawing.Point(0, 0)
        Me.toolBar.Name = "toolBar"
        Me.toolBar.Size = New System.Drawing.Size(712, 27)
        Me.toolBar.TabIndex = 1
        Me.toolBar.Text = "ToolStrip1"
        '
        'btnDonate
        '
        Me.btnDonate.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnDonate.AutoSize = False
        Me.btnDonate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDonate.Image = CType(resources.GetObject("btnDonate.Image"), System.Drawing.Image)
        Me.btnDonate.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnDonate.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnDonate.Name = "btnDonate"
        Me.btnDonate.Size = New System.Drawing.Size(75, 24)
        Me.btnDonate.Text = "Donate"
        Me.btnDonate.ToolTipText = "Consider donating to support us"
        '
        'btnFacebook
        '
        Me.btnFacebook.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnFacebook.AutoSize = False
        Me.btnFacebook.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFacebook.Image = CType(resources.GetObject("btnFacebook.Image"), System.Drawing.Image)
        Me.btnFacebook.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnFacebook.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnFacebook.Name = "btnFacebook"
        Me.btnFacebook.Size = New System.Drawing.Size(70, 24)
        Me.btnFacebook.Text = "Facebook"
        Me.btnFacebook.ToolTipText = "Quarorio Facebook Page"
        '
        'btnBeepSignal
        '
        Me.btnBeepSignal.CheckOnClick = True
        Me.btnBeepSignal.Image = CType(resources.GetObject("btnBeepSignal.Image"), System.Drawing.Image)
        Me.btnBeepSignal.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnBeepSignal.Name = "btnBeepSignal"
        Me.btnBeepSignal.Size = New System.Drawing.Size(87, 24)
        Me.btnBeepSignal.Text = "Beep signal"
        Me.btnBeepSignal.ToolTipText = "Beep signal instead of voice reading"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 27)
        '
        'btnMute
        '
        Me.btnMute.Image = CType(resources.GetObject("btnMute.Image"), System.Drawing.Image)
        Me.btnMute.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnMute.Name = "btnMute"
        Me.btnMute.Size = New System.Drawing.Size(55, 24)
        Me.btnMute.Text = "Mute"
        Me.btnMute.ToolTipText = "Mute sounds"
        '
        'btnTwitter
        '
        Me.btnTwitter.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnTwitter.AutoSize = False
        Me.btnTwitter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTwitter.Image = CType(resources.GetObject("btnTwitter.Image"), System.Drawing.Image)
        Me.btnTwitter.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnTwitter.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnTwitter.Name = "btnTwitter"
        Me.btnTwitter.Size = New System.Drawing.Size(70, 24)
        Me.btnTwitter.Text = "Twiter"
        Me.btnTwitter.ToolTipText = "Follow us on Twitter"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BackColor = System.Drawing.Color.Transparent
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 27)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblServices)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblBouquets)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbServices)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbBouquets)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.BackColor = System.Drawing.Color.Transparent
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblCurrentService)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ceSYNC)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ceLock)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblAGC)
        Me.SplitContainer1.Panel2.Controls.Add(Me.pbAGC)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblBER)
        Me.SplitContainer1.Panel2.Controls.Add(Me.pbBER)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lbldB)
        Me.SplitContainer1.Panel2.Controls.Add(Me.pbdB)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblSNR)
        Me.SplitContainer1.Panel2.Controls.Add(Me.pbSNR)
        Me.SplitContainer1.Size = New System.Drawing.Size(712, 373)
        Me.SplitContainer1.SplitterDistance = 436
        Me.SplitContainer1.TabIndex = 3
        '
        'lblServices
        '
        Me.lblServices.AutoSize = True
        Me.lblServices.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblServices.Location = New System.Drawing.Point(205, 3)
        Me.lblServices.Name = "lblServices"
        Me.lblServices.Size = New System.Drawing.Size(69, 16)
        Me.lblServices.TabIndex = 25
        Me.lblServices.Text = "Services"
        '
        'lblBouquets
        '
        Me.lblBouquets.AutoSize = True
        Me.lblBouquets.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblBouquets.Location = New System.Drawing.Point(11, 4)
        Me.lblBouquets.Name = "lblBouquets"
        Me.lblBouquets.Size = New System.Drawing.Size(73, 16)
        Me.lblBouquets.TabIndex = 24
        Me.lblBouquets.Text = "Bouquets"
        '
        'lbServices
        '
        Me.lbServices.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        Me.lbServices.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lbServices.FormattingEnabled = True
        Me.lbServices.ItemHeight = 15
        Me.lbServices.Location = New System.Drawing.Point(207, 24)
        Me.lbServices.Name = "lbServices"
        Me.lbServices.Size = New System.Drawing.Size(215, 319)
        Me.lbServices.TabIndex = 23
        '
        'lbBouquets
        '
        Me.lbBouquets.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lbBouquets.FormattingEnabled = True
        Me.lbBouquets.ItemHeight = 15
        Me.lbBouquets.Location = New System.Drawing.Point(9, 24)
        Me.lbBouquets.Name = "lbBouquets"
        Me.lbBouquets.Size = New System.Drawing.Size(188, 319)
        Me.lbBouquets.TabIndex = 22
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.lbSelectProfile)
        Me.Panel1.Controls.Add(Me.btnProfiles)
        Me.Panel1.Controls.Add(Me.cbProfile)
        Me.Panel1.Controls.Add(Me.btnConnect)
        Me.Panel1.Location = New System.Drawing.Point(7, 11)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(252, 73)
        Me.Panel1.TabIndex = 26
        '
        'lbSelectProfile
        '
        Me.lbSelectProfile.AutoSize = True
        Me.lbSelectProfile.Location = New System.Drawing.Point(9, 16)
        Me.lbSelectProfile.Name = "lbSelectProfile"
        Me.lbSelectProfile.Size = New System.Drawing.Size(71, 13)
        Me.lbSelectProfile.TabIndex = 40
        Me.lbSelectProfile.Text = "Select profile:"
        '
        'btnProfiles
        '
        Me.btnProfiles.Location = New System.Drawing.Point(82, 41)
        Me.btnProfiles.Name = "btnProfiles"
        Me.btnProfiles.Size = New System.Drawing.Size(77, 23)
        Me.btnProfiles.TabIndex = 37
        Me.btnProfiles.Text = "Profiles"
        Me.btnProfiles.UseVisualStyleBackColor = True
        '
        'cbProfile
        '
        Me.cbProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbProfile.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbProfile.FormattingEnabled = True
        Me.cbProfile.Location = New System.Drawing.Point(82, 10)
        Me.cbProfile.Name = "cbProfile"
        Me.cbProfile.Size = New System.Drawing.Size(165, 23)
        Me.cbProfile.TabIndex = 35
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(165, 41)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(82, 23)
        Me.btnConnect.TabIndex = 36
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'lblCurrentService
        '
        Me.lblCurrentService.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblCurrentService.Location = New System.Drawing.Point(16, 95)
        Me.lblCurrentService.Name = "lblCurrentService"
        Me.lblCurrentService.Size = New System.Drawing.Size(243, 16)
        Me.lblCurrentService.TabIndex = 38
        Me.lblCurrentService.Text = " "
        Me.lblCurrentService.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ceSYNC
        '
        Me.ceSYNC.AutoSize = True
        Me.ceSYNC.Enabled = False
        Me.ceSYNC.Location = New System.Drawing.Point(148, 329)
        Me.ceSYNC.Name = "ceSYNC"
        Me.ceSYNC.Size = New System.Drawing.Size(55, 17)
        Me.ceSYNC.TabIndex = 34
        Me.ceSYNC.Text = "SYNC"
        Me.ceSYNC.UseVisualStyleBackColor = True
        Me.ceSYNC.Visible = False
        '
        'ceLock
        '
        Me.ceLock.AutoSize = True
        Me.ceLock.Enabled = False
        Me.ceLock.Location = New System.Drawing.Point(50, 329)
        Me.ceLock.Name = "ceLock"
        Me.ceLock.Size = New System.Drawing.Size(54, 17)
        Me.ceLock.TabIndex = 33
        Me.ceLock.Text = "LOCK"
        Me.ceLock.UseVisualStyleBackColor = True
        Me.ceLock.Visible = False
        '
        'lblAGC
        '
        Me.lblAGC.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblAGC.Location = New System.Drawing.Point(10, 282)
        Me.lblAGC.Name = "lblAGC"
        Me.lblAGC.Size = New System.Drawing.Size(249, 16)
        Me.lblAGC.TabIndex = 32
        Me.lblAGC.Text = "SNR"
        Me.lblAGC.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pbAGC
        '
        Me.pbAGC.Location = New System.Drawing.Point(13, 300)
        Me.pbAGC.MarqueeAnimationSpeed = 0
        Me.pbAGC.Name = "pbAGC"
        Me.pbAGC.Size = New System.Drawing.Size(246, 20)
        Me.pbAGC.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbAGC.TabIndex = 31
        '
        'lblBER
        '
        Me.lblBER.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblBER.Location = New System.Drawing.Point(10, 230)
        Me.lblBER.Name = "lblBER"
        Me.lblBER.Size = New System.Drawing.Size(249, 16)
        Me.lblBER.TabIndex = 30
        Me.lblBER.Text = "BER"
        Me.lblBER.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pbBER
        '
        Me.pbBER.Location = New System.Drawing.Point(13, 248)
        Me.pbBER.MarqueeAnimationSpeed = 0
        Me.pbBER.Maximum = 200000
        Me.pbBER.Name = "pbBER"
        Me.pbBER.Size = New System.Drawing.Size(246, 20)
        Me.pbBER.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbBER.TabIndex = 29
        '
        'lbldB
        '
        Me.lbldB.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lbldB.Location = New System.Drawing.Point(10, 180)
        Me.lbldB.Name = "lbldB"
        Me.lbldB.Size = New System.Drawing.Size(249, 16)
        Me.lbldB.TabIndex = 28
        Me.lbldB.Text = "dB"
        Me.lbldB.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pbdB
        '
        Me.pbdB.Location = New System.Drawing.Point(13, 198)
        Me.pbdB.MarqueeAnimationSpeed = 0
        Me.pbdB.Maximum = 15
        Me.pbdB.Name = "pbdB"
        Me.pbdB.Size = New System.Drawing.Size(246, 20)
        Me.pbdB.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbdB.TabIndex = 27
        '
        'lblSNR
        '
        Me.lblSNR.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblSNR.Location = New System.Drawing.Point(10, 130)
        Me.lblSNR.Name = "lblSNR"
        Me.lblSNR.Size = New System.Drawing.Size(249, 16)
        Me.lblSNR.TabIndex = 26
        Me.lblSNR.Text = "SNR"
        Me.lblSNR.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pbSNR
        '
        Me.pbSNR.Location = New System.Drawing.Point(13, 148)
        Me.pbSNR.MarqueeAnimationSpeed = 0
        Me.pbSNR.Name = "pbSNR"
        Me.pbSNR.Size = New System.Drawing.Size(246, 20)
        Me.pbSNR.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbSNR.TabIndex = 0
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripButton1.AutoSize = False
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(75, 25)
        Me.ToolStripButton1.Text = "ToolStripButton1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(145, 17)
        Me.ToolStripStatusLabel1.Text = "http://www.quarorio.example"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(121, 17)
        Me.ToolStripStatusLabel2.Text = "ToolStripStatusLabel2"
        '
        'StatusBar
        '
        Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus2, Me.lblVersion2})
        Me.StatusBar.Location = New System.Drawing.Point(0, 378)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Size = New System.Drawing.Size(712, 22)
        Me.StatusBar.SizingGrip = False
        Me.StatusBar.TabIndex = 4
        Me.StatusBar.Text = "StatusStrip1"
        '
        'lblStatus2
        '
        Me.lblStatus2.IsLink = True
        Me.lblStatus2.LinkColor = System.Drawing.Color.Black
        Me.lblStatus2.Name = "lblStatus2"
        Me.lblStatus2.Size = New System.Drawing.Size(652, 17)
        Me.lblStatus2.Spring = True
        Me.lblStatus2.Text = "http://www.quarorio.example"
        Me.lblStatus2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblStatus2.VisitedLinkColor = System.Drawing.Color.Black
        '
        'lblVersion2
        '
        Me.lblVersion2.Name = "lblVersion2"
        Me.lblVersion2.Size = New System.Drawing.Size(45, 17)
        Me.lblVersion2.Text = "version"
        Me.lblVersion2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmSignalMeter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(712, 400)
        Me.Controls.Add(Me.StatusBar)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.toolBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSignalMeter"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Enigma Signal Meter - Quarorio Edition"
        Me.toolBar.ResumeLayout(False)
        Me.toolBar.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.StatusBar.ResumeLayout(False)
        Me.StatusBar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents toolBar As System.Windows.Forms.ToolStrip
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents pbSNR As System.Windows.Forms.ProgressBar
    Friend WithEvents lblServices As System.Windows.Forms.Label
    Friend WithEvents lblBouquets As System.Windows.Forms.Label
    Friend WithEvents lbServices As System.Windows.Forms.ListBox
    Friend WithEvents lbBouquets As System.Windows.Forms.ListBox
    Friend WithEvents lblAGC As System.Windows.Forms.Label
    Friend WithEvents pbAGC As System.Windows.Forms.ProgressBar
    Friend WithEvents lblBER As System.Windows.Forms.Label
    Friend WithEvents pbBER As System.Windows.Forms.ProgressBar
    Friend WithEvents lbldB As System.Windows.Forms.Label
    Friend WithEvents pbdB As System.Windows.Forms.ProgressBar
    Friend WithEvents lblSNR As System.Windows.Forms.Label
    Friend WithEvents ceSYNC As System.Windows.Forms.CheckBox
    Friend WithEvents ceLock As System.Windows.Forms.CheckBox
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents cbProfile As System.Windows.Forms.ComboBox
    Friend WithEvents btnProfiles As System.Windows.Forms.Button
    Friend WithEvents lblCurrentService As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lbSelectProfile As System.Windows.Forms.Label
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblVersion2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnDonate As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnBeepSignal As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnMute As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnFacebook As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnTwitter As System.Windows.Forms.ToolStripButton
End Class
