Partial Class frmTerminal
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTerminal))
        Me.panelSettings = New System.Windows.Forms.Panel
        Me.btnCloseSettings = New System.Windows.Forms.Button
        Me.grpCommunication = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtCanoe123Backup = New System.Windows.Forms.TextBox
        Me.cmbNetworkAdapter = New System.Windows.Forms.ComboBox
        Me.labAdapter = New System.Windows.Forms.Label
        Me.txtCanoe123Main = New System.Windows.Forms.TextBox
        Me.optComSpecifc = New System.Windows.Forms.RadioButton
        Me.optComBroadcast = New System.Windows.Forms.RadioButton
        Me.grpMode = New System.Windows.Forms.GroupBox
        Me.optImpulseHistory = New System.Windows.Forms.CheckBox
        Me.optPenaltyEditing = New System.Windows.Forms.CheckBox
        Me.optPenaltyControl = New System.Windows.Forms.CheckBox
        Me.optTimingControls = New System.Windows.Forms.CheckBox
        Me.optPenaltiesOnCourse = New System.Windows.Forms.CheckBox
        Me.labSettings = New System.Windows.Forms.Label
        Me.SplitContainer = New System.Windows.Forms.SplitContainer
        Me.gridOnCourse = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.toolsRace = New System.Windows.Forms.ToolStrip
        Me.toolLabelAddBib = New System.Windows.Forms.ToolStripLabel
        Me.toolAddBib = New System.Windows.Forms.ToolStripTextBox
        Me.toolRaceDelete = New System.Windows.Forms.ToolStripButton
        Me.toolSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.toolRaceRecoverImpulse = New System.Windows.Forms.ToolStripButton
        Me.toolSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.toolRaceDeleteImpulse = New System.Windows.Forms.ToolStripButton
        Me.toolSettings = New System.Windows.Forms.ToolStripButton
        Me.toolSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.toolBtnOut = New System.Windows.Forms.ToolStripDropDownButton
        Me.toolOutDNS = New System.Windows.Forms.ToolStripMenuItem
        Me.toolOutDNF = New System.Windows.Forms.ToolStripMenuItem
        Me.toolOutCAP = New System.Windows.Forms.ToolStripMenuItem
        Me.toolRemoveFromCourse = New System.Windows.Forms.ToolStripMenuItem
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.treeSchedule = New System.Windows.Forms.TreeView
        Me.gridControl = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.gridImpulses = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.StatusBar = New System.Windows.Forms.StatusStrip
        Me.statusNetwork = New System.Windows.Forms.ToolStripStatusLabel
        Me.statusSystem = New System.Windows.Forms.ToolStripDropDownButton
        Me.statusSystemBackup = New System.Windows.Forms.ToolStripMenuItem
        Me.statusSystemMain = New System.Windows.Forms.ToolStripMenuItem
        Me.StatusTime = New System.Windows.Forms.ToolStripStatusLabel
        Me.statusInfo = New System.Windows.Forms.ToolStripStatusLabel
        Me.timTimeout = New System.Windows.Forms.Timer(Me.components)
        Me.timImpulsesLocked = New System.Windows.Forms.Timer(Me.components)
        Me.panelSettings.SuspendLayout()
        Me.grpCommunication.SuspendLayout()
        Me.grpMode.SuspendLayout()
        Me.SplitContainer.Panel1.SuspendLayout()
        Me.SplitContainer.Panel2.SuspendLayout()
        Me.SplitContainer.SuspendLayout()
        CType(Me.gridOnCourse, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.toolsRace.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.gridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gridImpulses, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusBar.SuspendLayout()
        Me.SuspendLayout()
        '
        'panelSettings
        '
        Me.panelSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.panelSettings.Controls.Add(Me.btnCloseSettings)
        Me.panelSettings.Controls.Add(Me.grpCommunication)
        Me.panelSettings.Controls.Add(Me.grpMode)
        Me.panelSettings.Controls.Add(Me.labSettings)
        Me.panelSettings.Location = New System.Drawing.Point(830, 12)
        Me.panelSettings.Name = "panelSettings"
        Me.panelSettings.Size = New System.Drawing.Size(706, 426)
        Me.panelSettings.TabIndex = 2
        '
        'btnCloseSettings
        '
        Me.btnCloseSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCloseSettings.Location = New System.Drawing.Point(577, 357)
        Me.btnCloseSettings.Name = "btnCloseSettings"
        Me.btnCloseSettings.Size = New System.Drawing.Size(113, 37)
        Me.btnCloseSettings.TabIndex = 5
        Me.btnCloseSettings.Text = "Close"
        Me.btnCloseSettings.UseVisualStyleBackColor = True
        '
        'grpCommunication
        '
        Me.grpCommunication.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpCommunication.Controls.Add(Me.Label2)
        Me.grpCommunication.Controls.Add(Me.Label1)
        Me.grpCommunication.Controls.Add(Me.txtCanoe123Backup)
        Me.grpCommunication.Controls.Add(Me.cmbNetworkAdapter)
        Me.grpCommunication.Controls.Add(Me.labAdapter)
        Me.grpCommunication.Controls.Add(Me.txtCanoe123Main)
        Me.grpCommunication.Controls.Add(Me.optComSpecifc)
        Me.grpCommunication.Controls.Add(Me.optComBroadcast)
        Me.grpCommunication.Location = New System.Drawing.Point(15, 213)
        Me.grpCommunication.Name = "grpCommunication"
        Me.grpCommunication.Size = New System.Drawing.Size(675, 198)
        Me.grpCommunication.TabIndex = 4
        Me.grpCommunication.TabStop = False
        Me.grpCommunication.Text = "Communication"
        '
        'Label2
        '
        Me.Label2.Image = My.Resources.Resources.picBackup
        Me.Label2.Location = New System.Drawing.Point(323, 160)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 23)
        Me.Label2.TabIndex = 7
        '
        'Label1
        '
        Me.Label1.Image = My.Resources.Resources.picMain
        Me.Label1.Location = New System.Drawing.Point(323, 130)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(79, 23)
        Me.Label1.TabIndex = 6
        '
        'txtCanoe123Backup
        '
        Me.txtCanoe123Backup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCanoe123Backup.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "Canoe123Backup", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtCanoe123Backup.Location = New System.Drawing.Point(408, 160)
        Me.txtCanoe123Backup.Name = "txtCanoe123Backup"
        Me.txtCanoe123Backup.Size = New System.Drawing.Size(239, 22)
        Me.txtCanoe123Backup.TabIndex = 7
        Me.txtCanoe123Backup.Text = My.MySettings.Default.Canoe123Backup
        '
        'cmbNetworkAdapter
        '
        Me.cmbNetworkAdapter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbNetworkAdapter.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "LocalAdapter", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.cmbNetworkAdapter.FormattingEnabled = True
        Me.cmbNetworkAdapter.Location = New System.Drawing.Point(337, 34)
        Me.cmbNetworkAdapter.Name = "cmbNetworkAdapter"
        Me.cmbNetworkAdapter.Size = New System.Drawing.Size(310, 24)
        Me.cmbNetworkAdapter.TabIndex = 3
        Me.cmbNetworkAdapter.Text = My.MySettings.Default.LocalAdapter
        '
        'labAdapter
        '
        Me.labAdapter.AutoSize = True
        Me.labAdapter.Location = New System.Drawing.Point(34, 34)
        Me.labAdapter.Name = "labAdapter"
        Me.labAdapter.Size = New System.Drawing.Size(155, 17)
        Me.labAdapter.TabIndex = 3
        Me.labAdapter.Text = "Local Network Adapter:"
        '
        'txtCanoe123Main
        '
        Me.txtCanoe123Main.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCanoe123Main.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "Canoe123Main", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txtCanoe123Main.Location = New System.Drawing.Point(408, 130)
        Me.txtCanoe123Main.Name = "txtCanoe123Main"
        Me.txtCanoe123Main.Size = New System.Drawing.Size(239, 22)
        Me.txtCanoe123Main.TabIndex = 6
        Me.txtCanoe123Main.Text = My.MySettings.Default.Canoe123Main
        '
        'optComSpecifc
        '
        Me.optComSpecifc.AutoSize = True
        Me.optComSpecifc.Location = New System.Drawing.Point(17, 128)
        Me.optComSpecifc.Name = "optComSpecifc"
        Me.optComSpecifc.Size = New System.Drawing.Size(303, 21)
        Me.optComSpecifc.TabIndex = 5
        Me.optComSpecifc.Text = "Connect to a specific instance of Canoe123:"
        Me.optComSpecifc.UseVisualStyleBackColor = True
        '
        'optComBroadcast
        '
        Me.optComBroadcast.AutoSize = True
        Me.optComBroadcast.Checked = True
        Me.optComBroadcast.Location = New System.Drawing.Point(17, 84)
        Me.optComBroadcast.Name = "optComBroadcast"
        Me.optComBroadcast.Size = New System.Drawing.Size(225, 21)
        Me.optComBroadcast.TabIndex = 4
        Me.optComBroadcast.TabStop = True
        Me.optComBroadcast.Text = "Use Canoe123 Broadcast Ports"
        Me.optComBroadcast.UseVisualStyleBackColor = True
        '
        'grpMode
        '
        Me.grpMode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpMode.Controls.Add(Me.optImpulseHistory)
        Me.grpMode.Controls.Add(Me.optPenaltyEditing)
        Me.grpMode.Controls.Add(Me.optPenaltyControl)
        Me.grpMode.Controls.Add(Me.optTimingControls)
        Me.grpMode.Controls.Add(Me.optPenaltiesOnCourse)
        Me.grpMode.Location = New System.Drawing.Point(15, 41)
        Me.grpMode.Name = "grpMode"
        Me.grpMode.Size = New System.Drawing.Size(676, 166)
        Me.grpMode.TabIndex = 3
        Me.grpMode.TabStop = False
        Me.grpMode.Text = "Features"
        '
        'optImpulseHistory
        '
        Me.optImpulseHistory.AutoSize = True
        Me.optImpulseHistory.Location = New System.Drawing.Point(17, 129)
        Me.optImpulseHistory.Name = "optImpulseHistory"
        Me.optImpulseHistory.Size = New System.Drawing.Size(214, 21)
        Me.optImpulseHistory.TabIndex = 4
        Me.optImpulseHistory.Text = "Show Timing Impulses History"
        Me.optImpulseHistory.UseVisualStyleBackColor = True
        '
        'optPenaltyEditing
        '
        Me.optPenaltyEditing.AutoSize = True
        Me.optPenaltyEditing.Location = New System.Drawing.Point(17, 102)
        Me.optPenaltyEditing.Name = "optPenaltyEditing"
        Me.optPenaltyEditing.Size = New System.Drawing.Size(236, 21)
        Me.optPenaltyEditing.TabIndex = 3
        Me.optPenaltyEditing.Text = "Allow unrestricted Penalty Editing"
        Me.optPenaltyEditing.UseVisualStyleBackColor = True
        '
        'optPenaltyControl
        '
        Me.optPenaltyControl.AutoSize = True
        Me.optPenaltyControl.Location = New System.Drawing.Point(17, 75)
        Me.optPenaltyControl.Name = "optPenaltyControl"
        Me.optPenaltyControl.Size = New System.Drawing.Size(172, 21)
        Me.optPenaltyControl.TabIndex = 2
        Me.optPenaltyControl.Text = "Penalty Control Screen"
        Me.optPenaltyControl.UseVisualStyleBackColor = True
        '
        'optTimingControls
        '
        Me.optTimingControls.AutoSize = True
        Me.optTimingControls.Location = New System.Drawing.Point(17, 48)
        Me.optTimingControls.Name = "optTimingControls"
        Me.optTimingControls.Size = New System.Drawing.Size(391, 21)
        Me.optTimingControls.TabIndex = 1
        Me.optTimingControls.Text = "Timing Controls and adding of New Competitors to Course"
        Me.optTimingControls.UseVisualStyleBackColor = True
        '
        'optPenaltiesOnCourse
        '
        Me.optPenaltiesOnCourse.AutoSize = True
        Me.optPenaltiesOnCourse.Location = New System.Drawing.Point(17, 21)
        Me.optPenaltiesOnCourse.Name = "optPenaltiesOnCourse"
        Me.optPenaltiesOnCourse.Size = New System.Drawing.Size(181, 21)
        Me.optPenaltiesOnCourse.TabIndex = 0
        Me.optPenaltiesOnCourse.Text = "On Course Penalty Input"
        Me.optPenaltiesOnCourse.UseVisualStyleBackColor = True
        '
        'labSettings
        '
        Me.labSettings.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.labSettings.Dock = System.Windows.Forms.DockStyle.Top
        Me.labSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labSettings.ForeColor = System.Drawing.Color.White
        Me.labSettings.Location = New System.Drawing.Point(0, 0)
        Me.labSettings.Name = "labSettings"
        Me.labSettings.Size = New System.Drawing.Size(706, 29)
        Me.labSettings.TabIndex = 0
        Me.labSettings.Text = "Settings"
        Me.labSettings.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SplitContainer
        '
        Me.SplitContainer.Location = New System.Drawing.Point(12, 12)
        Me.SplitContainer.Name = "SplitContainer"
        Me.SplitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer.Panel1
        '
        Me.SplitContainer.Panel1.Controls.Add(Me.gridOnCourse)
        Me.SplitContainer.Panel1.Controls.Add(Me.toolsRace)
        '
        'SplitContainer.Panel2
        '
        Me.SplitContainer.Panel2.Controls.Add(Me.SplitContainer1)
        Me.SplitContainer.Panel2.Padding = New System.Windows.Forms.Padding(2)
        Me.SplitContainer.Size = New System.Drawing.Size(752, 448)
        Me.SplitContainer.SplitterDistance = 217
        Me.SplitContainer.TabIndex = 3
        '
        'gridOnCourse
        '
        Me.gridOnCourse.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.gridOnCourse.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.gridOnCourse.BackColor = System.Drawing.Color.White
        Me.gridOnCourse.ColumnInfo = resources.GetString("gridOnCourse.ColumnInfo")
        Me.gridOnCourse.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridOnCourse.ExtendLastCol = True
        Me.gridOnCourse.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gridOnCourse.ForeColor = System.Drawing.SystemColors.WindowText
        Me.gridOnCourse.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
        Me.gridOnCourse.Location = New System.Drawing.Point(0, 25)
        Me.gridOnCourse.Name = "gridOnCourse"
        Me.gridOnCourse.Rows.Count = 1
        Me.gridOnCourse.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.RowRange
        Me.gridOnCourse.Size = New System.Drawing.Size(752, 192)
        Me.gridOnCourse.Styles = New C1.Win.C1FlexGrid.CellStyleCollection(resources.GetString("gridOnCourse.Styles"))
        Me.gridOnCourse.TabIndex = 13
        '
        'toolsRace
        '
        Me.toolsRace.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolLabelAddBib, Me.toolAddBib, Me.toolRaceDelete, Me.toolSeparator1, Me.toolRaceRecoverImpulse, Me.toolSeparator2, Me.toolRaceDeleteImpulse, Me.toolSettings, Me.toolSeparator3, Me.toolBtnOut})
        Me.toolsRace.Location = New System.Drawing.Point(0, 0)
        Me.toolsRace.Name = "toolsRace"
        Me.toolsRace.Size = New System.Drawing.Size(752, 25)
        Me.toolsRace.TabIndex = 11
        Me.toolsRace.Text = "ToolStrip1"
        '
        'toolLabelAddBib
        '
        Me.toolLabelAddBib.Name = "toolLabelAddBib"
        Me.toolLabelAddBib.Size = New System.Drawing.Size(62, 22)
        Me.toolLabelAddBib.Text = "Add Bib:"
        '
        'toolAddBib
        '
        Me.toolAddBib.Name = "toolAddBib"
        Me.toolAddBib.Size = New System.Drawing.Size(40, 25)
        ' Mono sizes an empty toolbar text box to its text, i.e. to nothing, unless its box has a minimum width.
        Me.toolAddBib.TextBox.MinimumSize = New System.Drawing.Size(40, 0)
        Me.toolAddBib.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'toolRaceDelete
        '
        Me.toolRaceDelete.Image = My.Resources.Resources.delete
        Me.toolRaceDelete.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolRaceDelete.Margin = New System.Windows.Forms.Padding(40, 1, 0, 2)
        Me.toolRaceDelete.Name = "toolRaceDelete"
        Me.toolRaceDelete.Size = New System.Drawing.Size(168, 22)
        Me.toolRaceDelete.Text = "Remove from Course"
        Me.toolRaceDelete.ToolTipText = "Remove selected competitors from course"
        '
        'toolSeparator1
        '
        Me.toolSeparator1.Name = "toolSeparator1"
        Me.toolSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'toolRaceRecoverImpulse
        '
        Me.toolRaceRecoverImpulse.Image = My.Resources.Resources.picImpulseLog
        Me.toolRaceRecoverImpulse.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolRaceRecoverImpulse.Name = "toolRaceRecoverImpulse"
        Me.toolRaceRecoverImpulse.Size = New System.Drawing.Size(186, 22)
        Me.toolRaceRecoverImpulse.Text = "Recover Timing Impulse"
        Me.toolRaceRecoverImpulse.ToolTipText = "Recover Timing Impulse from Impulse Log"
        '
        'toolSeparator2
        '
        Me.toolSeparator2.Name = "toolSeparator2"
        Me.toolSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'toolRaceDeleteImpulse
        '
        Me.toolRaceDeleteImpulse.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolRaceDeleteImpulse.Image = CType(resources.GetObject("toolRaceDeleteImpulse.Image"), System.Drawing.Image)
        Me.toolRaceDeleteImpulse.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolRaceDeleteImpulse.Name = "toolRaceDeleteImpulse"
        Me.toolRaceDeleteImpulse.Size = New System.Drawing.Size(101, 22)
        Me.toolRaceDeleteImpulse.Text = "Clear Impulse"
        Me.toolRaceDeleteImpulse.ToolTipText = "Clear selected Impulse"
        '
        'toolSettings
        '
        Me.toolSettings.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.toolSettings.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolSettings.Image = CType(resources.GetObject("toolSettings.Image"), System.Drawing.Image)
        Me.toolSettings.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolSettings.Name = "toolSettings"
        Me.toolSettings.Size = New System.Drawing.Size(63, 22)
        Me.toolSettings.Text = "Settings"
        '
        'toolSeparator3
        '
        Me.toolSeparator3.Name = "toolSeparator3"
        Me.toolSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'toolBtnOut
        '
        Me.toolBtnOut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolBtnOut.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolOutDNS, Me.toolOutDNF, Me.toolOutCAP, Me.toolRemoveFromCourse})
        Me.toolBtnOut.Image = CType(resources.GetObject("toolBtnOut.Image"), System.Drawing.Image)
        Me.toolBtnOut.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolBtnOut.Name = "toolBtnOut"
        Me.toolBtnOut.Size = New System.Drawing.Size(45, 22)
        Me.toolBtnOut.Text = "Out"
        '
        'toolOutDNS
        '
        Me.toolOutDNS.Name = "toolOutDNS"
        Me.toolOutDNS.Size = New System.Drawing.Size(256, 22)
        Me.toolOutDNS.Text = "DNS - Did not Start"
        '
        'toolOutDNF
        '
        Me.toolOutDNF.Name = "toolOutDNF"
        Me.toolOutDNF.Size = New System.Drawing.Size(256, 22)
        Me.toolOutDNF.Text = "DNF - Did not Finish"
        '
        'toolOutCAP
        '
        Me.toolOutCAP.Name = "toolOutCAP"
        Me.toolOutCAP.Size = New System.Drawing.Size(256, 22)
        Me.toolOutCAP.Text = "CAP - Capsized"
        '
        'toolRemoveFromCourse
        '
        Me.toolRemoveFromCourse.Name = "toolRemoveFromCourse"
        Me.toolRemoveFromCourse.Size = New System.Drawing.Size(256, 22)
        Me.toolRemoveFromCourse.Text = "Just remove from course"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(2, 2)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer2)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.gridImpulses)
        Me.SplitContainer1.Size = New System.Drawing.Size(748, 223)
        Me.SplitContainer1.SplitterDistance = 117
        Me.SplitContainer1.TabIndex = 19
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.treeSchedule)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.gridControl)
        Me.SplitContainer2.Size = New System.Drawing.Size(748, 117)
        Me.SplitContainer2.SplitterDistance = 248
        Me.SplitContainer2.TabIndex = 0
        '
        'treeSchedule
        '
        Me.treeSchedule.Dock = System.Windows.Forms.DockStyle.Fill
        Me.treeSchedule.Location = New System.Drawing.Point(0, 0)
        Me.treeSchedule.Name = "treeSchedule"
        Me.treeSchedule.ShowRootLines = False
        Me.treeSchedule.Size = New System.Drawing.Size(248, 117)
        Me.treeSchedule.TabIndex = 0
        '
        'gridControl
        '
        Me.gridControl.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.gridControl.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.gridControl.BackColor = System.Drawing.Color.White
        Me.gridControl.ColumnInfo = resources.GetString("gridControl.ColumnInfo")
        Me.gridControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridControl.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gridControl.ForeColor = System.Drawing.SystemColors.WindowText
        Me.gridControl.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
        Me.gridControl.Location = New System.Drawing.Point(0, 0)
        Me.gridControl.Name = "gridControl"
        Me.gridControl.Rows.Count = 1
        Me.gridControl.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.RowRange
        Me.gridControl.Size = New System.Drawing.Size(496, 117)
        Me.gridControl.Styles = New C1.Win.C1FlexGrid.CellStyleCollection(resources.GetString("gridControl.Styles"))
        Me.gridControl.TabIndex = 14
        '
        'gridImpulses
        '
        Me.gridImpulses.AllowEditing = False
        Me.gridImpulses.BackColor = System.Drawing.SystemColors.Window
        Me.gridImpulses.ColumnInfo = resources.GetString("gridImpulses.ColumnInfo")
        Me.gridImpulses.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridImpulses.ForeColor = System.Drawing.SystemColors.WindowText
        Me.gridImpulses.HighLight = C1.Win.C1FlexGrid.HighLightEnum.WithFocus
        Me.gridImpulses.Location = New System.Drawing.Point(0, 0)
        Me.gridImpulses.Name = "gridImpulses"
        Me.gridImpulses.Rows.Count = 1
        Me.gridImpulses.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.gridImpulses.Size = New System.Drawing.Size(748, 102)
        Me.gridImpulses.Styles = New C1.Win.C1FlexGrid.CellStyleCollection(resources.GetString("gridImpulses.Styles"))
        Me.gridImpulses.TabIndex = 19
        '
        'StatusBar
        '
        Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.statusNetwork, Me.statusSystem, Me.StatusTime, Me.statusInfo})
        Me.StatusBar.Location = New System.Drawing.Point(0, 463)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Size = New System.Drawing.Size(950, 22)
        Me.StatusBar.TabIndex = 4
        Me.StatusBar.Text = "StatusStrip1"
        '
        'statusNetwork
        '
        Me.statusNetwork.Image = My.Resources.Resources.DRIVEDSC
        Me.statusNetwork.ImageTransparentColor = System.Drawing.Color.Fuchsia
        Me.statusNetwork.Margin = New System.Windows.Forms.Padding(0, 2, 20, 0)
        Me.statusNetwork.Name = "statusNetwork"
        Me.statusNetwork.Size = New System.Drawing.Size(172, 20)
        Me.statusNetwork.Text = "No Network connected"
        '
        'statusSystem
        '
        Me.statusSystem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.statusSystem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.statusSystemBackup, Me.statusSystemMain})
        Me.statusSystem.Image = My.Resources.Resources.picMain
        Me.statusSystem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.statusSystem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.statusSystem.Margin = New System.Windows.Forms.Padding(0, 2, 20, 0)
        Me.statusSystem.Name = "statusSystem"
        Me.statusSystem.Size = New System.Drawing.Size(63, 20)
        Me.statusSystem.Text = "ToolStripDropDownButton1"
        '
        'statusSystemBackup
        '
        Me.statusSystemBackup.Name = "statusSystemBackup"
        Me.statusSystemBackup.Size = New System.Drawing.Size(192, 22)
        Me.statusSystemBackup.Text = "Backup System"
        '
        'statusSystemMain
        '
        Me.statusSystemMain.Name = "statusSystemMain"
        Me.statusSystemMain.Size = New System.Drawing.Size(192, 22)
        Me.statusSystemMain.Text = "Main System"
        '
        'StatusTime
        '
        Me.StatusTime.AutoSize = False
        Me.StatusTime.BackColor = System.Drawing.Color.Black
        Me.StatusTime.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.StatusTime.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.StatusTime.Name = "StatusTime"
        Me.StatusTime.Size = New System.Drawing.Size(100, 20)
        '
        'statusInfo
        '
        Me.statusInfo.Name = "statusInfo"
        Me.statusInfo.Size = New System.Drawing.Size(0, 17)
        '
        'timTimeout
        '
        Me.timTimeout.Enabled = True
        Me.timTimeout.Interval = 6000
        '
        'timImpulsesLocked
        '
        Me.timImpulsesLocked.Interval = 5000
        '
        'frmTerminal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(950, 485)
        Me.Controls.Add(Me.SplitContainer)
        Me.Controls.Add(Me.panelSettings)
        Me.Controls.Add(Me.StatusBar)
        Me.DataBindings.Add(New System.Windows.Forms.Binding("Location", My.MySettings.Default, "FormLocation", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = My.MySettings.Default.FormLocation
        Me.Name = "frmTerminal"
        Me.Text = "Canoe123 Terminal                           (c) SYBELIO"
        Me.panelSettings.ResumeLayout(False)
        Me.grpCommunication.ResumeLayout(False)
        Me.grpCommunication.PerformLayout()
        Me.grpMode.ResumeLayout(False)
        Me.grpMode.PerformLayout()
        Me.SplitContainer.Panel1.ResumeLayout(False)
        Me.SplitContainer.Panel1.PerformLayout()
        Me.SplitContainer.Panel2.ResumeLayout(False)
        Me.SplitContainer.ResumeLayout(False)
        CType(Me.gridOnCourse, System.ComponentModel.ISupportInitialize).EndInit()
        Me.toolsRace.ResumeLayout(False)
        Me.toolsRace.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        CType(Me.gridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gridImpulses, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusBar.ResumeLayout(False)
        Me.StatusBar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
