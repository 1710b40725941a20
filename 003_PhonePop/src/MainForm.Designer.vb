<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.cmsPopup = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EditContactToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RemindMeLaterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MinutesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MinutesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.HourToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HoursToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TransferToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripTextBox1 = New System.Windows.Forms.ToolStripTextBox
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.menuSpeedDial1 = New System.Windows.Forms.ToolStripMenuItem
        Me.menuSpeedDial2 = New System.Windows.Forms.ToolStripMenuItem
        Me.menuSpeedDial3 = New System.Windows.Forms.ToolStripMenuItem
        Me.menuSpeedDial4 = New System.Windows.Forms.ToolStripMenuItem
        Me.menuSpeedDial5 = New System.Windows.Forms.ToolStripMenuItem
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.cmsMain = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAway = New System.Windows.Forms.ToolStripMenuItem
        Me.HangUpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.SaveAndMinimizeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveAndMinimizeToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveAndQuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DialingRulesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FavoriteTransferToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.txtFavTransfer = New System.Windows.Forms.ToolStripTextBox
        Me.DialingRulesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.TransferRulesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RegisterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExitToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblSeconds = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.trackPopFreq = New System.Windows.Forms.TrackBar
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.TrackBar1 = New System.Windows.Forms.TrackBar
        Me.lblUnregistered = New System.Windows.Forms.Label
        Me.cmsPopup.SuspendLayout()
        Me.cmsMain.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.trackPopFreq, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmsPopup
        '
        Me.cmsPopup.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EditContactToolStripMenuItem, Me.RemindMeLaterToolStripMenuItem, Me.TransferToolStripMenuItem})
        Me.cmsPopup.Name = "cmsPopup"
        Me.cmsPopup.Size = New System.Drawing.Size(163, 70)
        '
        'EditContactToolStripMenuItem
        '
        Me.EditContactToolStripMenuItem.Name = "EditContactToolStripMenuItem"
        Me.EditContactToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.EditContactToolStripMenuItem.Text = "Edit contact..."
        '
        'RemindMeLaterToolStripMenuItem
        '
        Me.RemindMeLaterToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MinutesToolStripMenuItem, Me.MinutesToolStripMenuItem1, Me.HourToolStripMenuItem, Me.HoursToolStripMenuItem})
        Me.RemindMeLaterToolStripMenuItem.Name = "RemindMeLaterToolStripMenuItem"
        Me.RemindMeLaterToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.RemindMeLaterToolStripMenuItem.Text = "Remind me later"
        '
        'MinutesToolStripMenuItem
        '
        Me.MinutesToolStripMenuItem.Name = "MinutesToolStripMenuItem"
        Me.MinutesToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.MinutesToolStripMenuItem.Text = "5 minutes"
        '
        'MinutesToolStripMenuItem1
        '
        Me.MinutesToolStripMenuItem1.Name = "MinutesToolStripMenuItem1"
        Me.MinutesToolStripMenuItem1.Size = New System.Drawing.Size(137, 22)
        Me.MinutesToolStripMenuItem1.Text = "15 minutes"
        '
        'HourToolStripMenuItem
        '
        Me.HourToolStripMenuItem.Name = "HourToolStripMenuItem"
        Me.HourToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.HourToolStripMenuItem.Text = "1 hour"
        '
        'HoursToolStripMenuItem
        '
        Me.HoursToolStripMenuItem.Name = "HoursToolStripMenuItem"
        Me.HoursToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.HoursToolStripMenuItem.Text = "4 hours"
        '
        'TransferToolStripMenuItem
        '
        Me.TransferToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.ToolStripSeparator1, Me.menuSpeedDial1, Me.menuSpeedDial2, Me.menuSpeedDial3, Me.menuSpeedDial4, Me.menuSpeedDial5})
        Me.TransferToolStripMenuItem.Name = "TransferToolStripMenuItem"
        Me.TransferToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.TransferToolStripMenuItem.Text = "Transfer"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripTextBox1})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(176, 22)
        Me.ToolStripMenuItem1.Text = "Enter extension ->"
        '
        'ToolStripTextBox1
        '
        Me.ToolStripTextBox1.Name = "ToolStripTextBox1"
        Me.ToolStripTextBox1.Size = New System.Drawing.Size(100, 21)
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(173, 6)
        '
        'menuSpeedDial1
        '
        Me.menuSpeedDial1.Name = "menuSpeedDial1"
        Me.menuSpeedDial1.Size = New System.Drawing.Size(176, 22)
        Me.menuSpeedDial1.Text = "Empty"
        '
        'menuSpeedDial2
        '
        Me.menuSpeedDial2.Name = "menuSpeedDial2"
        Me.menuSpeedDial2.Size = New System.Drawing.Size(176, 22)
        Me.menuSpeedDial2.Text = "Empty"
        '
        'menuSpeedDial3
        '
        Me.menuSpeedDial3.Name = "menuSpeedDial3"
        Me.menuSpeedDial3.Size = New System.Drawing.Size(176, 22)
        Me.menuSpeedDial3.Text = "Empty"
        '
        'menuSpeedDial4
        '
        Me.menuSpeedDial4.Name = "menuSpeedDial4"
        Me.menuSpeedDial4.Size = New System.Drawing.Size(176, 22)
        Me.menuSpeedDial4.Tag = ""
        Me.menuSpeedDial4.Text = "Empty"
        '
        'menuSpeedDial5
        '
        Me.menuSpeedDial5.Name = "menuSpeedDial5"
        Me.menuSpeedDial5.Size = New System.Drawing.Size(176, 22)
        Me.menuSpeedDial5.Text = "Empty"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.cmsMain
        Me.NotifyIcon1.Text = "Outlook Call Pop"
        Me.NotifyIcon1.Visible = True
        '
        'cmsMain
        '
        Me.cmsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitToolStripMenuItem, Me.mnuAway, Me.HangUpToolStripMenuItem})
        Me.cmsMain.Name = "cmsMain"
        Me.cmsMain.Size = New System.Drawing.Size(127, 70)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.ExitToolStripMenuItem.Text = "&Exit"
        '
        'mnuAway
        '
        Me.mnuAway.CheckOnClick = True
        Me.mnuAway.Name = "mnuAway"
        Me.mnuAway.Size = New System.Drawing.Size(126, 22)
        Me.mnuAway.Text = "Away"
        '
        'HangUpToolStripMenuItem
        '
        Me.HangUpToolStripMenuItem.Image = CType(resources.GetObject("HangUpToolStripMenuItem.Image"), System.Drawing.Image)
        Me.HangUpToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Fuchsia
        Me.HangUpToolStripMenuItem.Name = "HangUpToolStripMenuItem"
        Me.HangUpToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.HangUpToolStripMenuItem.Text = "Hang Up"
        Me.HangUpToolStripMenuItem.Visible = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SaveAndMinimizeToolStripMenuItem, Me.DialingRulesToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(396, 24)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'SaveAndMinimizeToolStripMenuItem
        '
        Me.SaveAndMinimizeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SaveAndMinimizeToolStripMenuItem1, Me.SaveAndQuitToolStripMenuItem})
        Me.SaveAndMinimizeToolStripMenuItem.Name = "SaveAndMinimizeToolStripMenuItem"
        Me.SaveAndMinimizeToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.SaveAndMinimizeToolStripMenuItem.Text = "File"
        '
        'SaveAndMinimizeToolStripMenuItem1
        '
        Me.SaveAndMinimizeToolStripMenuItem1.Name = "SaveAndMinimizeToolStripMenuItem1"
        Me.SaveAndMinimizeToolStripMenuItem1.Size = New System.Drawing.Size(172, 22)
        Me.SaveAndMinimizeToolStripMenuItem1.Text = "Save and minimize"
        '
        'SaveAndQuitToolStripMenuItem
        '
        Me.SaveAndQuitToolStripMenuItem.Name = "SaveAndQuitToolStripMenuItem"
        Me.SaveAndQuitToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.SaveAndQuitToolStripMenuItem.Text = "Save and quit"
        '
        'DialingRulesToolStripMenuItem
        '
        Me.DialingRulesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FavoriteTransferToolStripMenuItem, Me.DialingRulesToolStripMenuItem1, Me.TransferRulesToolStripMenuItem, Me.RegisterToolStripMenuItem})
        Me.DialingRulesToolStripMenuItem.Name = "DialingRulesToolStripMenuItem"
        Me.DialingRulesToolStripMenuItem.Size = New System.Drawing.Size(67, 20)
        Me.DialingRulesToolStripMenuItem.Text = "Advanced"
        '
        'FavoriteTransferToolStripMenuItem
        '
        Me.FavoriteTransferToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtFavTransfer})
        Me.FavoriteTransferToolStripMenuItem.Name = "FavoriteTransferToolStripMenuItem"
        Me.FavoriteTransferToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.FavoriteTransferToolStripMenuItem.Text = "Favorite Transfer"
        '
        'txtFavTransfer
        '
        Me.txtFavTransfer.Name = "txtFavTransfer"
        Me.txtFavTransfer.Size = New System.Drawing.Size(100, 21)
        Me.txtFavTransfer.Text = My.MySettings.Default.favTransfer
        '
        'DialingRulesToolStripMenuItem1
        '
        Me.DialingRulesToolStripMenuItem1.Name = "DialingRulesToolStripMenuItem1"
        Me.DialingRulesToolStripMenuItem1.Size = New System.Drawing.Size(169, 22)
        Me.DialingRulesToolStripMenuItem1.Text = "Dialing Rules..."
        '
        'TransferRulesToolStripMenuItem
        '
        Me.TransferRulesToolStripMenuItem.Name = "TransferRulesToolStripMenuItem"
        Me.TransferRulesToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.TransferRulesToolStripMenuItem.Text = "Transfer Rules..."
        '
        'RegisterToolStripMenuItem
        '
        Me.RegisterToolStripMenuItem.Name = "RegisterToolStripMenuItem"
        Me.RegisterToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.RegisterToolStripMenuItem.Text = "Register..."
        '
        'ExitToolStripMenuItem1
        '
        Me.ExitToolStripMenuItem1.Name = "ExitToolStripMenuItem1"
        Me.ExitToolStripMenuItem1.Size = New System.Drawing.Size(37, 20)
        Me.ExitToolStripMenuItem1.Text = "Exit"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(6, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(169, 31)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "How many seconds should the popup be displayed on new calls?"
        '
        'lblSeconds
        '
        Me.lblSeconds.AutoSize = True
        Me.lblSeconds.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSeconds.Location = New System.Drawing.Point(114, 62)
        Me.lblSeconds.Name = "lblSeconds"
        Me.lblSeconds.Size = New System.Drawing.Size(61, 13)
        Me.lblSeconds.TabIndex = 5
        Me.lblSeconds.Text = "15 seconds"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.trackPopFreq)
        Me.GroupBox2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(206, 31)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(189, 100)
        Me.GroupBox2.TabIndex = 7
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Outlook Contact Dialog"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(43, 73)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(71, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "By menu only"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(43, 49)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(138, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Display when call answered"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(43, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(113, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Display with every call"
        '
        'trackPopFreq
        '
        Me.trackPopFreq.DataBindings.Add(New System.Windows.Forms.Binding("Value", My.MySettings.Default, "popupLevel", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.trackPopFreq.LargeChange = 1
        Me.trackPopFreq.Location = New System.Drawing.Point(11, 19)
        Me.trackPopFreq.Maximum = 3
        Me.trackPopFreq.Minimum = 1
        Me.trackPopFreq.Name = "trackPopFreq"
        Me.trackPopFreq.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.trackPopFreq.Size = New System.Drawing.Size(42, 75)
        Me.trackPopFreq.TabIndex = 0
        Me.trackPopFreq.TabStop = False
        Me.trackPopFreq.Value = My.MySettings.Default.popupLevel
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.TrackBar1)
        Me.GroupBox1.Controls.Add(Me.lblSeconds)
        Me.GroupBox1.Location = New System.Drawing.Point(0, 31)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(200, 100)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Popup persistence"
        '
        'TrackBar1
        '
        Me.TrackBar1.DataBindings.Add(New System.Windows.Forms.Binding("Value", My.MySettings.Default, "popUpDelay", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.TrackBar1.Location = New System.Drawing.Point(9, 53)
        Me.TrackBar1.Maximum = 60
        Me.TrackBar1.Minimum = 5
        Me.TrackBar1.Name = "TrackBar1"
        Me.TrackBar1.Size = New System.Drawing.Size(97, 42)
        Me.TrackBar1.TabIndex = 4
        Me.TrackBar1.TabStop = False
        Me.TrackBar1.TickFrequency = 5
        Me.TrackBar1.Value = My.MySettings.Default.popUpDelay
        '
        'lblUnregistered
        '
        Me.lblUnregistered.AutoSize = True
        Me.lblUnregistered.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblUnregistered.Location = New System.Drawing.Point(143, 16)
        Me.lblUnregistered.Name = "lblUnregistered"
        Me.lblUnregistered.Size = New System.Drawing.Size(241, 15)
        Me.lblUnregistered.TabIndex = 9
        Me.lblUnregistered.Text = "Unregistered. Please click Advanced->Register..."
        Me.lblUnregistered.Visible = False
        '
        'MainForm
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(396, 132)
        Me.Controls.Add(Me.lblUnregistered)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MainForm"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Braronia Outlook Call Pop"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.cmsPopup.ResumeLayout(False)
        Me.cmsMain.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.trackPopFreq, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmsPopup As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents EditContactToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents cmsMain As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemindMeLaterToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MinutesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MinutesToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HourToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HoursToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TransferToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripTextBox1 As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents menuSpeedDial1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuSpeedDial2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuSpeedDial3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuSpeedDial4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuSpeedDial5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ExitToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TrackBar1 As System.Windows.Forms.TrackBar
    Friend WithEvents lblSeconds As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents trackPopFreq As System.Windows.Forms.TrackBar
    Friend WithEvents SaveAndMinimizeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveAndMinimizeToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveAndQuitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DialingRulesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FavoriteTransferToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtFavTransfer As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents DialingRulesToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents TransferRulesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAway As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HangUpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RegisterToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblUnregistered As System.Windows.Forms.Label

End Class
