<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.lstLog = New System.Windows.Forms.ListBox()
        Me.sbStatus = New System.Windows.Forms.StatusStrip()
        Me.lblStatusPanel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.notMain = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCheckTweetsNow = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAuthorise = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResetCredentials = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuClearLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHWND = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.lstUsers = New System.Windows.Forms.ListBox()
        Me.lblRecent = New System.Windows.Forms.Label()
        Me.lblChecking = New System.Windows.Forms.Label()
        Me.tmrAuthorise = New System.Windows.Forms.Timer(Me.components)
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.cmsCopy = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.sbStatus.SuspendLayout()
        Me.mnuMain.SuspendLayout()
        Me.cmsCopy.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstLog
        '
        Me.lstLog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstLog.FormattingEnabled = True
        Me.lstLog.IntegralHeight = False
        Me.lstLog.Location = New System.Drawing.Point(4, 39)
        Me.lstLog.Name = "lstLog"
        Me.lstLog.Size = New System.Drawing.Size(423, 138)
        Me.lstLog.TabIndex = 0
        '
        'sbStatus
        '
        Me.sbStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatusPanel})
        Me.sbStatus.Location = New System.Drawing.Point(0, 180)
        Me.sbStatus.Name = "sbStatus"
        Me.sbStatus.Size = New System.Drawing.Size(552, 22)
        Me.sbStatus.TabIndex = 1
        Me.sbStatus.Text = "StatusStrip1"
        '
        'lblStatusPanel
        '
        Me.lblStatusPanel.AutoSize = False
        Me.lblStatusPanel.BackColor = System.Drawing.SystemColors.Control
        Me.lblStatusPanel.Name = "lblStatusPanel"
        Me.lblStatusPanel.Size = New System.Drawing.Size(537, 17)
        Me.lblStatusPanel.Spring = True
        Me.lblStatusPanel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'notMain
        '
        Me.notMain.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.notMain.Icon = CType(resources.GetObject("notMain.Icon"), System.Drawing.Icon)
        Me.notMain.Visible = True
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.mnuHWND})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(552, 24)
        Me.mnuMain.TabIndex = 2
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(92, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCheckTweetsNow, Me.ToolStripSeparator1, Me.mnuAuthorise, Me.mnuResetCredentials, Me.ToolStripSeparator2, Me.mnuClearLog})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(48, 20)
        Me.ToolsToolStripMenuItem.Text = "&Tools"
        '
        'mnuCheckTweetsNow
        '
        Me.mnuCheckTweetsNow.Name = "mnuCheckTweetsNow"
        Me.mnuCheckTweetsNow.Size = New System.Drawing.Size(191, 22)
        Me.mnuCheckTweetsNow.Text = "Check for Tweets now"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(188, 6)
        '
        'mnuAuthorise
        '
        Me.mnuAuthorise.Name = "mnuAuthorise"
        Me.mnuAuthorise.Size = New System.Drawing.Size(191, 22)
        Me.mnuAuthorise.Text = "&Authenticate..."
        '
        'mnuResetCredentials
        '
        Me.mnuResetCredentials.Name = "mnuResetCredentials"
        Me.mnuResetCredentials.Size = New System.Drawing.Size(191, 22)
        Me.mnuResetCredentials.Text = "Reset credentials"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(188, 6)
        '
        'mnuClearLog
        '
        Me.mnuClearLog.Name = "mnuClearLog"
        Me.mnuClearLog.Size = New System.Drawing.Size(191, 22)
        Me.mnuClearLog.Text = "&Clear Log"
        '
        'mnuHWND
        '
        Me.mnuHWND.Name = "mnuHWND"
        Me.mnuHWND.Size = New System.Drawing.Size(56, 20)
        Me.mnuHWND.Text = "HWND"
        '
        'tmrPoll
        '
        Me.tmrPoll.Interval = 60000
        '
        'lstUsers
        '
        Me.lstUsers.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstUsers.FormattingEnabled = True
        Me.lstUsers.IntegralHeight = False
        Me.lstUsers.Location = New System.Drawing.Point(430, 39)
        Me.lstUsers.Name = "lstUsers"
        Me.lstUsers.Size = New System.Drawing.Size(119, 138)
        Me.lstUsers.TabIndex = 3
        '
        'lblRecent
        '
        Me.lblRecent.AutoSize = True
        Me.lblRecent.ForeColor = System.Drawing.Color.White
        Me.lblRecent.Location = New System.Drawing.Point(1, 25)
        Me.lblRecent.Name = "lblRecent"
        Me.lblRecent.Size = New System.Drawing.Size(83, 13)
        Me.lblRecent.TabIndex = 4
        Me.lblRecent.Text = "Recent Tweets:"
        '
        'lblChecking
        '
        Me.lblChecking.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblChecking.AutoSize = True
        Me.lblChecking.ForeColor = System.Drawing.Color.White
        Me.lblChecking.Location = New System.Drawing.Point(427, 25)
        Me.lblChecking.Name = "lblChecking"
        Me.lblChecking.Size = New System.Drawing.Size(54, 13)
        Me.lblChecking.TabIndex = 5
        Me.lblChecking.Text = "Checking:"
        '
        'tmrAuthorise
        '
        Me.tmrAuthorise.Interval = 1000
        '
        'imgIcons
        '
        Me.imgIcons.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.imgIcons.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgIcons.TransparentColor = System.Drawing.Color.Transparent
        '
        'cmsCopy
        '
        Me.cmsCopy.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopy})
        Me.cmsCopy.Name = "ContextMenuStrip1"
        Me.cmsCopy.Size = New System.Drawing.Size(103, 26)
        '
        'mnuCopy
        '
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.Size = New System.Drawing.Size(102, 22)
        Me.mnuCopy.Text = "Copy"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(61, 4)
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Teal
        Me.ClientSize = New System.Drawing.Size(552, 202)
        Me.Controls.Add(Me.lblChecking)
        Me.Controls.Add(Me.lblRecent)
        Me.Controls.Add(Me.lstUsers)
        Me.Controls.Add(Me.sbStatus)
        Me.Controls.Add(Me.mnuMain)
        Me.Controls.Add(Me.lstLog)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMain
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(320, 240)
        Me.Name = "frmMain"
        Me.Text = "P Squared Twitter Capture"
        Me.sbStatus.ResumeLayout(False)
        Me.sbStatus.PerformLayout()
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.cmsCopy.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstLog As System.Windows.Forms.ListBox
    Friend WithEvents sbStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatusPanel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents notMain As System.Windows.Forms.NotifyIcon
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAuthorise As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
    Friend WithEvents lstUsers As System.Windows.Forms.ListBox
    Friend WithEvents lblRecent As System.Windows.Forms.Label
    Friend WithEvents lblChecking As System.Windows.Forms.Label
    Friend WithEvents tmrAuthorise As System.Windows.Forms.Timer
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents mnuHWND As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuResetCredentials As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmsCopy As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCheckTweetsNow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip

End Class
