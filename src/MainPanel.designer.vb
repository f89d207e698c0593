Partial Class MainPanel
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmnuEdit = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuAddNodeAtCursor = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuAddNodeAtAC = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuMoveNodeToAC = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuSelectList = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuSelectList_cb = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuEditNode = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuContourElev = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbContourElev = New System.Windows.Forms.ToolStripTextBox()
        Me.cmnuSelectPeerNodes = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuConvertToSculpts = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuConsolidateSelectedNodes = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuStart_Contour = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuStart_Hole = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuStart_Blend = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuACtoCursor = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuACtoNode = New System.Windows.Forms.ToolStripMenuItem()
        Me.gbHdgRef = New System.Windows.Forms.GroupBox()
        Me.rbHdgRef_Cardinal = New System.Windows.Forms.RadioButton()
        Me.rbHdgRef_AC = New System.Windows.Forms.RadioButton()
        Me.lblSlew = New System.Windows.Forms.Label()
        Me.gbSlewSpeed = New System.Windows.Forms.GroupBox()
        Me.rbSlew_Nudge = New System.Windows.Forms.RadioButton()
        Me.rbSlew_Medium = New System.Windows.Forms.RadioButton()
        Me.rbSlew_Slow = New System.Windows.Forms.RadioButton()
        Me.rbSlew_Fast = New System.Windows.Forms.RadioButton()
        Me.btnSlewS = New System.Windows.Forms.Button()
        Me.btnSlewW = New System.Windows.Forms.Button()
        Me.btnSlewN = New System.Windows.Forms.Button()
        Me.btnSlewE = New System.Windows.Forms.Button()
        Me.chkNoPauseAfterSlew = New System.Windows.Forms.CheckBox()
        Me.pbData = New System.Windows.Forms.PictureBox()
        Me.btnZoomIn = New System.Windows.Forms.Button()
        Me.btnZoomOut = New System.Windows.Forms.Button()
        Me.lblZoom = New System.Windows.Forms.Label()
        Me.btnUndo = New System.Windows.Forms.Button()
        Me.btnRedo = New System.Windows.Forms.Button()
        Me.tt = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblDisplayedArea = New System.Windows.Forms.Label()
        Me.lblCursor = New System.Windows.Forms.Label()
        Me.mnu = New System.Windows.Forms.MenuStrip()
        Me.mnuFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiles_New = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiles_Open = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbProjects_tsd = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuFiles_Append = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFiles_Save = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiles_SaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIE = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIE_BGLforFS9 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIE_CVXforFSX = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuIE_ImportADE = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIE_ImportSBX = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbProjects_sbx = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuIE_ImportBGL = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbProjects_bgl = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuIE_ExportToADE = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIE_ExportToSBX_FS9 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIE_ExportToSBX_FSX = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNodes = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNodes_AutoBlend = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNodes_MakeProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNodes_Triangulate = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuNodes_SelectList = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNodes_SelectList_cb = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuNodes_AdjustFlattenElev = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbAdjustFlattenElev = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuNodes_ElevDiff = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNodes_LocateElevDiff = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuNodes_Recenter_AC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNodes_Recenter_Posn = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNodes_Recentre_Lat = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbRecenter_Lat = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuNodes_Recenter_Lon = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbRecenter_Lon = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuNodes_ShowAllData = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuNodes_LoadProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbLoadProfile = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuNodes_SaveProfileAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNodes_ClearProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions_Formats = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOptions_Select = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbSelectBdr = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuOptions_Breakout = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbBreakout = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOptions_Consolidate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions_Consolidate_Lateral = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbConsolidate_Lateral = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuOptions_Consolidate_Elev = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbConsolidate_Elev = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOptions_LoadOnStartup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions_SuppressQueries = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions_Updates = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions_UpdateOnStartup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions_DevelopmentUpdates = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions_RepositionAC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions_Tooltips = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions_HotCursor = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.DefaultFlattenTypeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbDefaultFlatten = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp_Manual = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp_About = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp_CheckForUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbPolyType = New System.Windows.Forms.ComboBox()
        Me.lblPolyType = New System.Windows.Forms.Label()
        Me.lblGroundElev = New System.Windows.Forms.Label()
        Me.tbGroundElev = New System.Windows.Forms.TextBox()
        Me.lblGroundElev_Units = New System.Windows.Forms.Label()
        Me.lbFileSelect = New System.Windows.Forms.ListBox()
        Me.cmnuEdit.SuspendLayout()
        Me.gbHdgRef.SuspendLayout()
        Me.gbSlewSpeed.SuspendLayout()
        CType(Me.pbData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnu.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmnuEdit
        '
        Me.cmnuEdit.AllowDrop = True
        Me.cmnuEdit.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuAddNodeAtCursor, Me.cmnuAddNodeAtAC, Me.cmnuMoveNodeToAC, Me.ToolStripSeparator2, Me.cmnuSelectList, Me.ToolStripSeparator12, Me.cmnuEditNode, Me.cmnuContourElev, Me.cmnuSelectPeerNodes, Me.cmnuConvertToSculpts, Me.cmnuConsolidateSelectedNodes, Me.cmnuDelete, Me.ToolStripSeparator1, Me.cmnuStart_Contour, Me.cmnuStart_Hole, Me.cmnuStart_Blend, Me.ToolStripSeparator10, Me.cmnuACtoCursor, Me.cmnuACtoNode})
        Me.cmnuEdit.Name = "cmnu_RightClick"
        Me.cmnuEdit.Size = New System.Drawing.Size(258, 358)
        '
        'cmnuAddNodeAtCursor
        '
        Me.cmnuAddNodeAtCursor.Name = "cmnuAddNodeAtCursor"
        Me.cmnuAddNodeAtCursor.Size = New System.Drawing.Size(257, 22)
        Me.cmnuAddNodeAtCursor.Text = "Add Node at Cursor"
        '
        'cmnuAddNodeAtAC
        '
        Me.cmnuAddNodeAtAC.Name = "cmnuAddNodeAtAC"
        Me.cmnuAddNodeAtAC.Size = New System.Drawing.Size(257, 22)
        Me.cmnuAddNodeAtAC.Text = "Add Node at A/C"
        '
        'cmnuMoveNodeToAC
        '
        Me.cmnuMoveNodeToAC.Name = "cmnuMoveNodeToAC"
        Me.cmnuMoveNodeToAC.Size = New System.Drawing.Size(257, 22)
        Me.cmnuMoveNodeToAC.Text = "Move Node to A/C"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(254, 6)
        '
        'cmnuSelectList
        '
        Me.cmnuSelectList.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuSelectList_cb})
        Me.cmnuSelectList.Name = "cmnuSelectList"
        Me.cmnuSelectList.Size = New System.Drawing.Size(257, 22)
        Me.cmnuSelectList.Text = "Select Nodes by Name"
        '
        'cmnuSelectList_cb
        '
        Me.cmnuSelectList_cb.DropDownStyle = System.Windows.Forms.ComboBoxStyle.Simple
        Me.cmnuSelectList_cb.Name = "cmnuSelectList_cb"
        Me.cmnuSelectList_cb.Size = New System.Drawing.Size(121, 150)
        Me.cmnuSelectList_cb.Sorted = True
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(254, 6)
        '
        'cmnuEditNode
        '
        Me.cmnuEditNode.Name = "cmnuEditNode"
        Me.cmnuEditNode.Size = New System.Drawing.Size(257, 22)
        Me.cmnuEditNode.Text = "Edit Node"
        '
        'cmnuContourElev
        '
        Me.cmnuContourElev.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbContourElev})
        Me.cmnuContourElev.Name = "cmnuContourElev"
        Me.cmnuContourElev.Size = New System.Drawing.Size(257, 22)
        Me.cmnuContourElev.Text = "Change Contour Elevation "
        '
        'tbContourElev
        '
        Me.tbContourElev.Name = "tbContourElev"
        Me.tbContourElev.Size = New System.Drawing.Size(100, 23)
        '
        'cmnuSelectPeerNodes
        '
        Me.cmnuSelectPeerNodes.Name = "cmnuSelectPeerNodes"
        Me.cmnuSelectPeerNodes.Size = New System.Drawing.Size(257, 22)
        Me.cmnuSelectPeerNodes.Text = "Select Peer Nodes"
        '
        'cmnuConvertToSculpts
        '
        Me.cmnuConvertToSculpts.Name = "cmnuConvertToSculpts"
        Me.cmnuConvertToSculpts.Size = New System.Drawing.Size(257, 22)
        Me.cmnuConvertToSculpts.Text = "Convert Selected Nodes To Sculpts"
        '
        'cmnuConsolidateSelectedNodes
        '
        Me.cmnuConsolidateSelectedNodes.Name = "cmnuConsolidateSelectedNodes"
        Me.cmnuConsolidateSelectedNodes.Size = New System.Drawing.Size(257, 22)
        Me.cmnuConsolidateSelectedNodes.Text = "Consolidate Selected Nodes"
        '
        'cmnuDelete
        '
        Me.cmnuDelete.Name = "cmnuDelete"
        Me.cmnuDelete.Size = New System.Drawing.Size(257, 22)
        Me.cmnuDelete.Text = "Delete Selected Node(s)"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(254, 6)
        '
        'cmnuStart_Contour
        '
        Me.cmnuStart_Contour.Name = "cmnuStart_Contour"
        Me.cmnuStart_Contour.Size = New System.Drawing.Size(257, 22)
        Me.cmnuStart_Contour.Text = "Start a New Contour"
        '
        'cmnuStart_Hole
        '
        Me.cmnuStart_Hole.Name = "cmnuStart_Hole"
        Me.cmnuStart_Hole.Size = New System.Drawing.Size(257, 22)
        Me.cmnuStart_Hole.Text = "Start a Hole"
        '
        'cmnuStart_Blend
        '
        Me.cmnuStart_Blend.Name = "cmnuStart_Blend"
        Me.cmnuStart_Blend.Size = New System.Drawing.Size(257, 22)
        Me.cmnuStart_Blend.Text = "Start the Blend Poly"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(254, 6)
        '
        'cmnuACtoCursor
        '
        Me.cmnuACtoCursor.Name = "cmnuACtoCursor"
        Me.cmnuACtoCursor.Size = New System.Drawing.Size(257, 22)
        Me.cmnuACtoCursor.Text = "A/C to Cursor"
        '
        'cmnuACtoNode
        '
        Me.cmnuACtoNode.Name = "cmnuACtoNode"
        Me.cmnuACtoNode.Size = New System.Drawing.Size(257, 22)
        Me.cmnuACtoNode.Text = "A/C to Selected Node"
        '
        'gbHdgRef
        '
        Me.gbHdgRef.Controls.Add(Me.rbHdgRef_Cardinal)
        Me.gbHdgRef.Controls.Add(Me.rbHdgRef_AC)
        Me.gbHdgRef.Location = New System.Drawing.Point(971, 403)
        Me.gbHdgRef.Name = "gbHdgRef"
        Me.gbHdgRef.Size = New System.Drawing.Size(86, 70)
        Me.gbHdgRef.TabIndex = 268
        Me.gbHdgRef.TabStop = False
        Me.gbHdgRef.Text = "Relative to"
        '
        'rbHdgRef_Cardinal
        '
        Me.rbHdgRef_Cardinal.AutoSize = True
        Me.rbHdgRef_Cardinal.Location = New System.Drawing.Point(6, 41)
        Me.rbHdgRef_Cardinal.Name = "rbHdgRef_Cardinal"
        Me.rbHdgRef_Cardinal.Size = New System.Drawing.Size(63, 17)
        Me.rbHdgRef_Cardinal.TabIndex = 209
        Me.rbHdgRef_Cardinal.TabStop = True
        Me.rbHdgRef_Cardinal.Text = "Cardinal"
        Me.rbHdgRef_Cardinal.UseVisualStyleBackColor = True
        '
        'rbHdgRef_AC
        '
        Me.rbHdgRef_AC.AutoSize = True
        Me.rbHdgRef_AC.Location = New System.Drawing.Point(6, 18)
        Me.rbHdgRef_AC.Name = "rbHdgRef_AC"
        Me.rbHdgRef_AC.Size = New System.Drawing.Size(67, 17)
        Me.rbHdgRef_AC.TabIndex = 107
        Me.rbHdgRef_AC.TabStop = True
        Me.rbHdgRef_AC.Text = "A/C Hdg"
        Me.rbHdgRef_AC.UseVisualStyleBackColor = True
        '
        'lblSlew
        '
        Me.lblSlew.AutoSize = True
        Me.lblSlew.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSlew.Location = New System.Drawing.Point(967, 166)
        Me.lblSlew.Name = "lblSlew"
        Me.lblSlew.Size = New System.Drawing.Size(84, 13)
        Me.lblSlew.TabIndex = 267
        Me.lblSlew.Text = "Slew Controls"
        '
        'gbSlewSpeed
        '
        Me.gbSlewSpeed.Controls.Add(Me.rbSlew_Nudge)
        Me.gbSlewSpeed.Controls.Add(Me.rbSlew_Medium)
        Me.gbSlewSpeed.Controls.Add(Me.rbSlew_Slow)
        Me.gbSlewSpeed.Controls.Add(Me.rbSlew_Fast)
        Me.gbSlewSpeed.Location = New System.Drawing.Point(972, 270)
        Me.gbSlewSpeed.Name = "gbSlewSpeed"
        Me.gbSlewSpeed.Size = New System.Drawing.Size(79, 120)
        Me.gbSlewSpeed.TabIndex = 266
        Me.gbSlewSpeed.TabStop = False
        Me.gbSlewSpeed.Text = "Speed"
        '
        'rbSlew_Nudge
        '
        Me.rbSlew_Nudge.AutoSize = True
        Me.rbSlew_Nudge.Location = New System.Drawing.Point(6, 94)
        Me.rbSlew_Nudge.Name = "rbSlew_Nudge"
        Me.rbSlew_Nudge.Size = New System.Drawing.Size(57, 17)
        Me.rbSlew_Nudge.TabIndex = 210
        Me.rbSlew_Nudge.TabStop = True
        Me.rbSlew_Nudge.Text = "Nudge"
        Me.rbSlew_Nudge.UseVisualStyleBackColor = True
        '
        'rbSlew_Medium
        '
        Me.rbSlew_Medium.AutoSize = True
        Me.rbSlew_Medium.Location = New System.Drawing.Point(6, 44)
        Me.rbSlew_Medium.Name = "rbSlew_Medium"
        Me.rbSlew_Medium.Size = New System.Drawing.Size(62, 17)
        Me.rbSlew_Medium.TabIndex = 209
        Me.rbSlew_Medium.TabStop = True
        Me.rbSlew_Medium.Text = "Medium"
        Me.rbSlew_Medium.UseVisualStyleBackColor = True
        '
        'rbSlew_Slow
        '
        Me.rbSlew_Slow.AutoSize = True
        Me.rbSlew_Slow.Location = New System.Drawing.Point(6, 69)
        Me.rbSlew_Slow.Name = "rbSlew_Slow"
        Me.rbSlew_Slow.Size = New System.Drawing.Size(48, 17)
        Me.rbSlew_Slow.TabIndex = 108
        Me.rbSlew_Slow.TabStop = True
        Me.rbSlew_Slow.Text = "Slow"
        Me.rbSlew_Slow.UseVisualStyleBackColor = True
        '
        'rbSlew_Fast
        '
        Me.rbSlew_Fast.AutoSize = True
        Me.rbSlew_Fast.Location = New System.Drawing.Point(6, 19)
        Me.rbSlew_Fast.Name = "rbSlew_Fast"
        Me.rbSlew_Fast.Size = New System.Drawing.Size(45, 17)
        Me.rbSlew_Fast.TabIndex = 107
        Me.rbSlew_Fast.TabStop = True
        Me.rbSlew_Fast.Text = "Fast"
        Me.rbSlew_Fast.UseVisualStyleBackColor = True
        '
        'btnSlewS
        '
        Me.btnSlewS.Location = New System.Drawing.Point(995, 234)
        Me.btnSlewS.Name = "btnSlewS"
        Me.btnSlewS.Size = New System.Drawing.Size(28, 28)
        Me.btnSlewS.TabIndex = 265
        Me.btnSlewS.Text = "\/"
        Me.btnSlewS.UseVisualStyleBackColor = True
        '
        'btnSlewW
        '
        Me.btnSlewW.Location = New System.Drawing.Point(961, 213)
        Me.btnSlewW.Name = "btnSlewW"
        Me.btnSlewW.Size = New System.Drawing.Size(28, 28)
        Me.btnSlewW.TabIndex = 264
        Me.btnSlewW.Text = "<--"
        Me.btnSlewW.UseVisualStyleBackColor = True
        '
        'btnSlewN
        '
        Me.btnSlewN.Location = New System.Drawing.Point(995, 191)
        Me.btnSlewN.Name = "btnSlewN"
        Me.btnSlewN.Size = New System.Drawing.Size(28, 28)
        Me.btnSlewN.TabIndex = 263
        Me.btnSlewN.Text = "/\"
        Me.btnSlewN.UseVisualStyleBackColor = True
        '
        'btnSlewE
        '
        Me.btnSlewE.Location = New System.Drawing.Point(1029, 213)
        Me.btnSlewE.Name = "btnSlewE"
        Me.btnSlewE.Size = New System.Drawing.Size(28, 28)
        Me.btnSlewE.TabIndex = 262
        Me.btnSlewE.Text = "-->"
        Me.btnSlewE.UseVisualStyleBackColor = True
        '
        'chkNoPauseAfterSlew
        '
        Me.chkNoPauseAfterSlew.AutoSize = True
        Me.chkNoPauseAfterSlew.Location = New System.Drawing.Point(949, 479)
        Me.chkNoPauseAfterSlew.Name = "chkNoPauseAfterSlew"
        Me.chkNoPauseAfterSlew.Size = New System.Drawing.Size(124, 17)
        Me.chkNoPauseAfterSlew.TabIndex = 325
        Me.chkNoPauseAfterSlew.Text = "No Pause After Slew"
        Me.chkNoPauseAfterSlew.UseVisualStyleBackColor = True
        '
        'pbData
        '
        Me.pbData.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.pbData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbData.ContextMenuStrip = Me.cmnuEdit
        Me.pbData.Location = New System.Drawing.Point(23, 27)
        Me.pbData.Name = "pbData"
        Me.pbData.Size = New System.Drawing.Size(909, 592)
        Me.pbData.TabIndex = 108
        Me.pbData.TabStop = False
        '
        'btnZoomIn
        '
        Me.btnZoomIn.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnZoomIn.Location = New System.Drawing.Point(958, 37)
        Me.btnZoomIn.Name = "btnZoomIn"
        Me.btnZoomIn.Size = New System.Drawing.Size(25, 25)
        Me.btnZoomIn.TabIndex = 106
        Me.btnZoomIn.Text = "+"
        Me.btnZoomIn.UseVisualStyleBackColor = True
        '
        'btnZoomOut
        '
        Me.btnZoomOut.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnZoomOut.Location = New System.Drawing.Point(1029, 36)
        Me.btnZoomOut.Name = "btnZoomOut"
        Me.btnZoomOut.Size = New System.Drawing.Size(25, 25)
        Me.btnZoomOut.TabIndex = 107
        Me.btnZoomOut.Text = "-"
        Me.btnZoomOut.UseVisualStyleBackColor = True
        '
        'lblZoom
        '
        Me.lblZoom.AutoSize = True
        Me.lblZoom.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblZoom.Location = New System.Drawing.Point(989, 44)
        Me.lblZoom.Name = "lblZoom"
        Me.lblZoom.Size = New System.Drawing.Size(38, 13)
        Me.lblZoom.TabIndex = 109
        Me.lblZoom.Text = "Zoom"
        '
        'btnUndo
        '
        Me.btnUndo.Location = New System.Drawing.Point(953, 578)
        Me.btnUndo.Name = "btnUndo"
        Me.btnUndo.Size = New System.Drawing.Size(53, 26)
        Me.btnUndo.TabIndex = 329
        Me.btnUndo.Text = "Undo"
        Me.btnUndo.UseVisualStyleBackColor = True
        '
        'btnRedo
        '
        Me.btnRedo.Location = New System.Drawing.Point(1012, 578)
        Me.btnRedo.Name = "btnRedo"
        Me.btnRedo.Size = New System.Drawing.Size(48, 26)
        Me.btnRedo.TabIndex = 330
        Me.btnRedo.Text = "Redo"
        Me.btnRedo.UseVisualStyleBackColor = True
        '
        'lblDisplayedArea
        '
        Me.lblDisplayedArea.AutoSize = True
        Me.lblDisplayedArea.Location = New System.Drawing.Point(703, 596)
        Me.lblDisplayedArea.Name = "lblDisplayedArea"
        Me.lblDisplayedArea.Size = New System.Drawing.Size(81, 13)
        Me.lblDisplayedArea.TabIndex = 331
        Me.lblDisplayedArea.Text = "Displayed Area:"
        Me.lblDisplayedArea.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblCursor
        '
        Me.lblCursor.AutoSize = True
        Me.lblCursor.Location = New System.Drawing.Point(39, 596)
        Me.lblCursor.Name = "lblCursor"
        Me.lblCursor.Size = New System.Drawing.Size(69, 13)
        Me.lblCursor.TabIndex = 332
        Me.lblCursor.Text = "Cursor Pos'n:"
        '
        'mnu
        '
        Me.mnu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFiles, Me.mnuIE, Me.mnuNodes, Me.mnuOptions, Me.mnuHelp})
        Me.mnu.Location = New System.Drawing.Point(0, 0)
        Me.mnu.Name = "mnu"
        Me.mnu.Size = New System.Drawing.Size(1094, 24)
        Me.mnu.TabIndex = 337
        Me.mnu.Text = "mnu"
        '
        'mnuFiles
        '
        Me.mnuFiles.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFiles_New, Me.mnuFiles_Open, Me.mnuFiles_Append, Me.ToolStripSeparator4, Me.mnuFiles_Save, Me.mnuFiles_SaveAs})
        Me.mnuFiles.Name = "mnuFiles"
        Me.mnuFiles.Size = New System.Drawing.Size(61, 20)
        Me.mnuFiles.Text = "Projects"
        '
        'mnuFiles_New
        '
        Me.mnuFiles_New.Name = "mnuFiles_New"
        Me.mnuFiles_New.Size = New System.Drawing.Size(126, 22)
        Me.mnuFiles_New.Text = "New"
        '
        'mnuFiles_Open
        '
        Me.mnuFiles_Open.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbProjects_tsd})
        Me.mnuFiles_Open.Name = "mnuFiles_Open"
        Me.mnuFiles_Open.Size = New System.Drawing.Size(126, 22)
        Me.mnuFiles_Open.Text = "Open"
        '
        'tbProjects_tsd
        '
        Me.tbProjects_tsd.AutoSize = False
        Me.tbProjects_tsd.Name = "tbProjects_tsd"
        Me.tbProjects_tsd.Size = New System.Drawing.Size(121, 23)
        '
        'mnuFiles_Append
        '
        Me.mnuFiles_Append.Name = "mnuFiles_Append"
        Me.mnuFiles_Append.Size = New System.Drawing.Size(126, 22)
        Me.mnuFiles_Append.Text = "Append"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(123, 6)
        '
        'mnuFiles_Save
        '
        Me.mnuFiles_Save.Name = "mnuFiles_Save"
        Me.mnuFiles_Save.Size = New System.Drawing.Size(126, 22)
        Me.mnuFiles_Save.Text = "Save"
        '
        'mnuFiles_SaveAs
        '
        Me.mnuFiles_SaveAs.Name = "mnuFiles_SaveAs"
        Me.mnuFiles_SaveAs.Size = New System.Drawing.Size(126, 22)
        Me.mnuFiles_SaveAs.Text = "Save As ..."
        '
        'mnuIE
        '
        Me.mnuIE.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuIE_BGLforFS9, Me.mnuIE_CVXforFSX, Me.ToolStripSeparator5, Me.mnuIE_ImportADE, Me.mnuIE_ImportSBX, Me.mnuIE_ImportBGL, Me.ToolStripSeparator3, Me.mnuIE_ExportToADE, Me.mnuIE_ExportToSBX_FS9, Me.mnuIE_ExportToSBX_FSX})
        Me.mnuIE.Name = "mnuIE"
        Me.mnuIE.Size = New System.Drawing.Size(93, 20)
        Me.mnuIE.Text = "Import/Export"
        '
        'mnuIE_BGLforFS9
        '
        Me.mnuIE_BGLforFS9.Name = "mnuIE_BGLforFS9"
        Me.mnuIE_BGLforFS9.Size = New System.Drawing.Size(241, 22)
        Me.mnuIE_BGLforFS9.Text = "Create LWM2/3 .bgl file for FS9"
        '
        'mnuIE_CVXforFSX
        '
        Me.mnuIE_CVXforFSX.Name = "mnuIE_CVXforFSX"
        Me.mnuIE_CVXforFSX.Size = New System.Drawing.Size(241, 22)
        Me.mnuIE_CVXforFSX.Text = "Create CVX .bgl file for FSX/P3D"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(238, 6)
        '
        'mnuIE_ImportADE
        '
        Me.mnuIE_ImportADE.Name = "mnuIE_ImportADE"
        Me.mnuIE_ImportADE.Size = New System.Drawing.Size(241, 22)
        Me.mnuIE_ImportADE.Text = "Import from ADE"
        '
        'mnuIE_ImportSBX
        '
        Me.mnuIE_ImportSBX.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbProjects_sbx})
        Me.mnuIE_ImportSBX.Name = "mnuIE_ImportSBX"
        Me.mnuIE_ImportSBX.Size = New System.Drawing.Size(241, 22)
        Me.mnuIE_ImportSBX.Text = "Import .SBX File "
        '
        'tbProjects_sbx
        '
        Me.tbProjects_sbx.Name = "tbProjects_sbx"
        Me.tbProjects_sbx.Size = New System.Drawing.Size(121, 23)
        '
        'mnuIE_ImportBGL
        '
        Me.mnuIE_ImportBGL.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbProjects_bgl})
        Me.mnuIE_ImportBGL.Name = "mnuIE_ImportBGL"
        Me.mnuIE_ImportBGL.Size = New System.Drawing.Size(241, 22)
        Me.mnuIE_ImportBGL.Text = "Import .BGL File"
        '
        'tbProjects_bgl
        '
        Me.tbProjects_bgl.Name = "tbProjects_bgl"
        Me.tbProjects_bgl.Size = New System.Drawing.Size(121, 23)
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(238, 6)
        '
        'mnuIE_ExportToADE
        '
        Me.mnuIE_ExportToADE.Name = "mnuIE_ExportToADE"
        Me.mnuIE_ExportToADE.Size = New System.Drawing.Size(241, 22)
        Me.mnuIE_ExportToADE.Text = "Export to ADE"
        '
        'mnuIE_ExportToSBX_FS9
        '
        Me.mnuIE_ExportToSBX_FS9.Name = "mnuIE_ExportToSBX_FS9"
        Me.mnuIE_ExportToSBX_FS9.Size = New System.Drawing.Size(241, 22)
        Me.mnuIE_ExportToSBX_FS9.Text = "Export to sBuilder (FS9)"
        '
        'mnuIE_ExportToSBX_FSX
        '
        Me.mnuIE_ExportToSBX_FSX.Name = "mnuIE_ExportToSBX_FSX"
        Me.mnuIE_ExportToSBX_FSX.Size = New System.Drawing.Size(241, 22)
        Me.mnuIE_ExportToSBX_FSX.Text = "Export to sBuilderX (FSX/P3D)"
        '
        'mnuNodes
        '
        Me.mnuNodes.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNodes_AutoBlend, Me.mnuNodes_MakeProfile, Me.mnuNodes_Triangulate, Me.ToolStripSeparator11, Me.mnuNodes_SelectList, Me.mnuNodes_AdjustFlattenElev, Me.ToolStripSeparator15, Me.mnuNodes_ElevDiff, Me.mnuNodes_LocateElevDiff, Me.ToolStripSeparator14, Me.mnuNodes_Recenter_AC, Me.mnuNodes_Recenter_Posn, Me.mnuNodes_ShowAllData, Me.ToolStripSeparator13, Me.mnuNodes_LoadProfile, Me.mnuNodes_SaveProfileAs, Me.mnuNodes_ClearProfile})
        Me.mnuNodes.Name = "mnuNodes"
        Me.mnuNodes.Size = New System.Drawing.Size(53, 20)
        Me.mnuNodes.Text = "Nodes"
        '
        'mnuNodes_AutoBlend
        '
        Me.mnuNodes_AutoBlend.Name = "mnuNodes_AutoBlend"
        Me.mnuNodes_AutoBlend.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_AutoBlend.Text = "AutoBlend"
        '
        'mnuNodes_MakeProfile
        '
        Me.mnuNodes_MakeProfile.Name = "mnuNodes_MakeProfile"
        Me.mnuNodes_MakeProfile.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_MakeProfile.Text = "Profile Blend Outline"
        '
        'mnuNodes_Triangulate
        '
        Me.mnuNodes_Triangulate.Name = "mnuNodes_Triangulate"
        Me.mnuNodes_Triangulate.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_Triangulate.Text = "Triangulate"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(233, 6)
        '
        'mnuNodes_SelectList
        '
        Me.mnuNodes_SelectList.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNodes_SelectList_cb})
        Me.mnuNodes_SelectList.Name = "mnuNodes_SelectList"
        Me.mnuNodes_SelectList.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_SelectList.Text = "Select Nodes by Name"
        '
        'mnuNodes_SelectList_cb
        '
        Me.mnuNodes_SelectList_cb.DropDownStyle = System.Windows.Forms.ComboBoxStyle.Simple
        Me.mnuNodes_SelectList_cb.Name = "mnuNodes_SelectList_cb"
        Me.mnuNodes_SelectList_cb.Size = New System.Drawing.Size(121, 150)
        Me.mnuNodes_SelectList_cb.Sorted = True
        '
        'mnuNodes_AdjustFlattenElev
        '
        Me.mnuNodes_AdjustFlattenElev.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbAdjustFlattenElev})
        Me.mnuNodes_AdjustFlattenElev.Name = "mnuNodes_AdjustFlattenElev"
        Me.mnuNodes_AdjustFlattenElev.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_AdjustFlattenElev.Text = "Adjust Level Contour Elevation"
        '
        'tbAdjustFlattenElev
        '
        Me.tbAdjustFlattenElev.Name = "tbAdjustFlattenElev"
        Me.tbAdjustFlattenElev.Size = New System.Drawing.Size(100, 23)
        '
        'ToolStripSeparator15
        '
        Me.ToolStripSeparator15.Name = "ToolStripSeparator15"
        Me.ToolStripSeparator15.Size = New System.Drawing.Size(233, 6)
        '
        'mnuNodes_ElevDiff
        '
        Me.mnuNodes_ElevDiff.Name = "mnuNodes_ElevDiff"
        Me.mnuNodes_ElevDiff.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_ElevDiff.Text = "Check Elevation Differences"
        '
        'mnuNodes_LocateElevDiff
        '
        Me.mnuNodes_LocateElevDiff.Name = "mnuNodes_LocateElevDiff"
        Me.mnuNodes_LocateElevDiff.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_LocateElevDiff.Text = "Locate Elevation Differences"
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        Me.ToolStripSeparator14.Size = New System.Drawing.Size(233, 6)
        '
        'mnuNodes_Recenter_AC
        '
        Me.mnuNodes_Recenter_AC.Name = "mnuNodes_Recenter_AC"
        Me.mnuNodes_Recenter_AC.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_Recenter_AC.Text = "Re-Center Display on A/C"
        '
        'mnuNodes_Recenter_Posn
        '
        Me.mnuNodes_Recenter_Posn.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNodes_Recentre_Lat, Me.mnuNodes_Recenter_Lon})
        Me.mnuNodes_Recenter_Posn.Name = "mnuNodes_Recenter_Posn"
        Me.mnuNodes_Recenter_Posn.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_Recenter_Posn.Text = "Re-Center Display (Lat/Lon)"
        '
        'mnuNodes_Recentre_Lat
        '
        Me.mnuNodes_Recentre_Lat.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbRecenter_Lat})
        Me.mnuNodes_Recentre_Lat.Name = "mnuNodes_Recentre_Lat"
        Me.mnuNodes_Recentre_Lat.Size = New System.Drawing.Size(94, 22)
        Me.mnuNodes_Recentre_Lat.Text = "Lat"
        '
        'tbRecenter_Lat
        '
        Me.tbRecenter_Lat.Name = "tbRecenter_Lat"
        Me.tbRecenter_Lat.Size = New System.Drawing.Size(100, 23)
        '
        'mnuNodes_Recenter_Lon
        '
        Me.mnuNodes_Recenter_Lon.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbRecenter_Lon})
        Me.mnuNodes_Recenter_Lon.Name = "mnuNodes_Recenter_Lon"
        Me.mnuNodes_Recenter_Lon.Size = New System.Drawing.Size(94, 22)
        Me.mnuNodes_Recenter_Lon.Text = "Lon"
        '
        'tbRecenter_Lon
        '
        Me.tbRecenter_Lon.Name = "tbRecenter_Lon"
        Me.tbRecenter_Lon.Size = New System.Drawing.Size(100, 23)
        '
        'mnuNodes_ShowAllData
        '
        Me.mnuNodes_ShowAllData.Name = "mnuNodes_ShowAllData"
        Me.mnuNodes_ShowAllData.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_ShowAllData.Text = "Show All Data"
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(233, 6)
        '
        'mnuNodes_LoadProfile
        '
        Me.mnuNodes_LoadProfile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbLoadProfile})
        Me.mnuNodes_LoadProfile.Name = "mnuNodes_LoadProfile"
        Me.mnuNodes_LoadProfile.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_LoadProfile.Text = "Load Profile"
        '
        'tbLoadProfile
        '
        Me.tbLoadProfile.Name = "tbLoadProfile"
        Me.tbLoadProfile.Size = New System.Drawing.Size(100, 23)
        '
        'mnuNodes_SaveProfileAs
        '
        Me.mnuNodes_SaveProfileAs.Name = "mnuNodes_SaveProfileAs"
        Me.mnuNodes_SaveProfileAs.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_SaveProfileAs.Text = "Save Profile As ..."
        '
        'mnuNodes_ClearProfile
        '
        Me.mnuNodes_ClearProfile.Name = "mnuNodes_ClearProfile"
        Me.mnuNodes_ClearProfile.Size = New System.Drawing.Size(236, 22)
        Me.mnuNodes_ClearProfile.Text = "Clear Profile"
        '
        'mnuOptions
        '
        Me.mnuOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOptions_Formats, Me.ToolStripSeparator6, Me.mnuOptions_Select, Me.mnuOptions_Breakout, Me.ToolStripSeparator7, Me.mnuOptions_Consolidate, Me.ToolStripSeparator8, Me.mnuOptions_LoadOnStartup, Me.mnuOptions_SuppressQueries, Me.mnuOptions_Updates, Me.mnuOptions_RepositionAC, Me.mnuOptions_Tooltips, Me.mnuOptions_HotCursor, Me.ToolStripSeparator9, Me.DefaultFlattenTypeToolStripMenuItem})
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(61, 20)
        Me.mnuOptions.Text = "Options"
        '
        'mnuOptions_Formats
        '
        Me.mnuOptions_Formats.Name = "mnuOptions_Formats"
        Me.mnuOptions_Formats.Size = New System.Drawing.Size(255, 22)
        Me.mnuOptions_Formats.Text = "Display Formats/Units"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(252, 6)
        '
        'mnuOptions_Select
        '
        Me.mnuOptions_Select.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbSelectBdr})
        Me.mnuOptions_Select.Name = "mnuOptions_Select"
        Me.mnuOptions_Select.Size = New System.Drawing.Size(255, 22)
        Me.mnuOptions_Select.Text = "Select Proximity (pixels)"
        '
        'tbSelectBdr
        '
        Me.tbSelectBdr.Name = "tbSelectBdr"
        Me.tbSelectBdr.Size = New System.Drawing.Size(100, 23)
        '
        'mnuOptions_Breakout
        '
        Me.mnuOptions_Breakout.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbBreakout})
        Me.mnuOptions_Breakout.Name = "mnuOptions_Breakout"
        Me.mnuOptions_Breakout.Size = New System.Drawing.Size(255, 22)
        Me.mnuOptions_Breakout.Text = "Mouse Breakout (pixels)"
        '
        'tbBreakout
        '
        Me.tbBreakout.Name = "tbBreakout"
        Me.tbBreakout.Size = New System.Drawing.Size(100, 23)
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(252, 6)
        '
        'mnuOptions_Consolidate
        '
        Me.mnuOptions_Consolidate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOptions_Consolidate_Lateral, Me.mnuOptions_Consolidate_Elev})
        Me.mnuOptions_Consolidate.Name = "mnuOptions_Consolidate"
        Me.mnuOptions_Consolidate.Size = New System.Drawing.Size(255, 22)
        Me.mnuOptions_Consolidate.Text = "Auto-Consolidate"
        '
        'mnuOptions_Consolidate_Lateral
        '
        Me.mnuOptions_Consolidate_Lateral.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbConsolidate_Lateral})
        Me.mnuOptions_Consolidate_Lateral.Name = "mnuOptions_Consolidate_Lateral"
        Me.mnuOptions_Consolidate_Lateral.Size = New System.Drawing.Size(122, 22)
        Me.mnuOptions_Consolidate_Lateral.Text = "Lateral"
        '
        'tbConsolidate_Lateral
        '
        Me.tbConsolidate_Lateral.Name = "tbConsolidate_Lateral"
        Me.tbConsolidate_Lateral.Size = New System.Drawing.Size(100, 23)
        '
        'mnuOptions_Consolidate_Elev
        '
        Me.mnuOptions_Consolidate_Elev.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbConsolidate_Elev})
        Me.mnuOptions_Consolidate_Elev.Name = "mnuOptions_Consolidate_Elev"
        Me.mnuOptions_Consolidate_Elev.Size = New System.Drawing.Size(122, 22)
        Me.mnuOptions_Consolidate_Elev.Text = "Elevation"
        '
        'tbConsolidate_Elev
        '
        Me.tbConsolidate_Elev.Name = "tbConsolidate_Elev"
        Me.tbConsolidate_Elev.Size = New System.Drawing.Size(100, 23)
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(252, 6)
        '
        'mnuOptions_LoadOnStartup
        '
        Me.mnuOptions_LoadOnStartup.CheckOnClick = True
        Me.mnuOptions_LoadOnStartup.Name = "mnuOptions_LoadOnStartup"
        Me.mnuOptions_LoadOnStartup.Size = New System.Drawing.Size(255, 22)
        Me.mnuOptions_LoadOnStartup.Text = "Load Last Project  on Startup"
        '
        'mnuOptions_SuppressQueries
        '
        Me.mnuOptions_SuppressQueries.CheckOnClick = True
        Me.mnuOptions_SuppressQueries.Name = "mnuOptions_SuppressQueries"
        Me.mnuOptions_SuppressQueries.Size = New System.Drawing.Size(255, 22)
        Me.mnuOptions_SuppressQueries.Text = "Suppress Confirmation Queries"
        '
        'mnuOptions_Updates
        '
        Me.mnuOptions_Updates.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOptions_UpdateOnStartup, Me.mnuOptions_DevelopmentUpdates})
        Me.mnuOptions_Updates.Name = "mnuOptions_Updates"
        Me.mnuOptions_Updates.Size = New System.Drawing.Size(255, 22)
        Me.mnuOptions_Updates.Text = "Check for Updates at Startup"
        '
        'mnuOptions_UpdateOnStartup
        '
        Me.mnuOptions_UpdateOnStartup.Checked = True
        Me.mnuOptions_UpdateOnStartup.CheckOnClick = True
        Me.mnuOptions_UpdateOnStartup.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuOptions_UpdateOnStartup.Name = "mnuOptions_UpdateOnStartup"
        Me.mnuOptions_UpdateOnStartup.Size = New System.Drawing.Size(192, 22)
        Me.mnuOptions_UpdateOnStartup.Text = "General Releasess"
        '
        'mnuOptions_DevelopmentUpdates
        '
        Me.mnuOptions_DevelopmentUpdates.Checked = True
        Me.mnuOptions_DevelopmentUpdates.CheckOnClick = True
        Me.mnuOptions_DevelopmentUpdates.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuOptions_DevelopmentUpdates.Name = "mnuOptions_DevelopmentUpdates"
        Me.mnuOptions_DevelopmentUpdates.Size = New System.Drawing.Size(192, 22)
        Me.mnuOptions_DevelopmentUpdates.Text = "Development Releases"
        '
        'mnuOptions_RepositionAC
        '
        Me.mnuOptions_RepositionAC.CheckOnClick = True
        Me.mnuOptions_RepositionAC.Name = "mnuOptions_RepositionAC"
        Me.mnuOptions_RepositionAC.Size = New System.Drawing.Size(255, 22)
        Me.mnuOptions_RepositionAC.Text = "Reposition A/C when Data Loaded"
        '
        'mnuOptions_Tooltips
        '
        Me.mnuOptions_Tooltips.Checked = True
        Me.mnuOptions_Tooltips.CheckOnClick = True
        Me.mnuOptions_Tooltips.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuOptions_Tooltips.Name = "mnuOptions_Tooltips"
        Me.mnuOptions_Tooltips.Size = New System.Drawing.Size(255, 22)
        Me.mnuOptions_Tooltips.Text = "Show Tooltips"
        '
        'mnuOptions_HotCursor
        '
        Me.mnuOptions_HotCursor.CheckOnClick = True
        Me.mnuOptions_HotCursor.Name = "mnuOptions_HotCursor"
        Me.mnuOptions_HotCursor.Size = New System.Drawing.Size(255, 22)
        Me.mnuOptions_HotCursor.Text = "Enable Hot-Cursor"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(252, 6)
        '
        'DefaultFlattenTypeToolStripMenuItem
        '
        Me.DefaultFlattenTypeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbDefaultFlatten})
        Me.DefaultFlattenTypeToolStripMenuItem.Name = "DefaultFlattenTypeToolStripMenuItem"
        Me.DefaultFlattenTypeToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.DefaultFlattenTypeToolStripMenuItem.Text = "Default Flatten Type"
        '
        'cbDefaultFlatten
        '
        Me.cbDefaultFlatten.DropDownHeight = 200
        Me.cbDefaultFlatten.IntegralHeight = False
        Me.cbDefaultFlatten.Name = "cbDefaultFlatten"
        Me.cbDefaultFlatten.Size = New System.Drawing.Size(100, 23)
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelp_Manual, Me.mnuHelp_About, Me.mnuHelp_CheckForUpdate})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(44, 20)
        Me.mnuHelp.Text = "Help"
        '
        'mnuHelp_Manual
        '
        Me.mnuHelp_Manual.Name = "mnuHelp_Manual"
        Me.mnuHelp_Manual.Size = New System.Drawing.Size(166, 22)
        Me.mnuHelp_Manual.Text = "User Manual"
        '
        'mnuHelp_About
        '
        Me.mnuHelp_About.Name = "mnuHelp_About"
        Me.mnuHelp_About.Size = New System.Drawing.Size(166, 22)
        Me.mnuHelp_About.Text = "About"
        '
        'mnuHelp_CheckForUpdate
        '
        Me.mnuHelp_CheckForUpdate.Name = "mnuHelp_CheckForUpdate"
        Me.mnuHelp_CheckForUpdate.Size = New System.Drawing.Size(166, 22)
        Me.mnuHelp_CheckForUpdate.Text = "Check for Update"
        '
        'cbPolyType
        '
        Me.cbPolyType.FormattingEnabled = True
        Me.cbPolyType.Location = New System.Drawing.Point(758, 3)
        Me.cbPolyType.Name = "cbPolyType"
        Me.cbPolyType.Size = New System.Drawing.Size(174, 21)
        Me.cbPolyType.TabIndex = 338
        '
        'lblPolyType
        '
        Me.lblPolyType.AutoSize = True
        Me.lblPolyType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPolyType.Location = New System.Drawing.Point(638, 6)
        Me.lblPolyType.Name = "lblPolyType"
        Me.lblPolyType.Size = New System.Drawing.Size(114, 13)
        Me.lblPolyType.TabIndex = 339
        Me.lblPolyType.Text = "Poly/Exclude Type"
        '
        'lblGroundElev
        '
        Me.lblGroundElev.AutoSize = True
        Me.lblGroundElev.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGroundElev.Location = New System.Drawing.Point(968, 112)
        Me.lblGroundElev.Name = "lblGroundElev"
        Me.lblGroundElev.Size = New System.Drawing.Size(105, 13)
        Me.lblGroundElev.TabIndex = 340
        Me.lblGroundElev.Text = "Ground Elevation"
        '
        'tbGroundElev
        '
        Me.tbGroundElev.Location = New System.Drawing.Point(990, 128)
        Me.tbGroundElev.Name = "tbGroundElev"
        Me.tbGroundElev.ReadOnly = True
        Me.tbGroundElev.Size = New System.Drawing.Size(45, 20)
        Me.tbGroundElev.TabIndex = 343
        Me.tbGroundElev.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblGroundElev_Units
        '
        Me.lblGroundElev_Units.AutoSize = True
        Me.lblGroundElev_Units.Location = New System.Drawing.Point(1038, 131)
        Me.lblGroundElev_Units.Name = "lblGroundElev_Units"
        Me.lblGroundElev_Units.Size = New System.Drawing.Size(27, 13)
        Me.lblGroundElev_Units.TabIndex = 344
        Me.lblGroundElev_Units.Text = "   m."
        Me.lblGroundElev_Units.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbFileSelect
        '
        Me.lbFileSelect.FormattingEnabled = True
        Me.lbFileSelect.Location = New System.Drawing.Point(460, 8)
        Me.lbFileSelect.Name = "lbFileSelect"
        Me.lbFileSelect.Size = New System.Drawing.Size(120, 95)
        Me.lbFileSelect.TabIndex = 345
        '
        'MainPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1094, 636)
        Me.Controls.Add(Me.lbFileSelect)
        Me.Controls.Add(Me.lblGroundElev_Units)
        Me.Controls.Add(Me.tbGroundElev)
        Me.Controls.Add(Me.lblGroundElev)
        Me.Controls.Add(Me.lblPolyType)
        Me.Controls.Add(Me.cbPolyType)
        Me.Controls.Add(Me.mnu)
        Me.Controls.Add(Me.lblCursor)
        Me.Controls.Add(Me.lblDisplayedArea)
        Me.Controls.Add(Me.btnRedo)
        Me.Controls.Add(Me.btnUndo)
        Me.Controls.Add(Me.chkNoPauseAfterSlew)
        Me.Controls.Add(Me.gbHdgRef)
        Me.Controls.Add(Me.lblSlew)
        Me.Controls.Add(Me.gbSlewSpeed)
        Me.Controls.Add(Me.btnSlewS)
        Me.Controls.Add(Me.btnSlewW)
        Me.Controls.Add(Me.btnSlewN)
        Me.Controls.Add(Me.btnSlewE)
        Me.Controls.Add(Me.lblZoom)
        Me.Controls.Add(Me.pbData)
        Me.Controls.Add(Me.btnZoomOut)
        Me.Controls.Add(Me.btnZoomIn)
        Me.MainMenuStrip = Me.mnu
        Me.Name = "MainPanel"
        Me.cmnuEdit.ResumeLayout(False)
        Me.gbHdgRef.ResumeLayout(False)
        Me.gbHdgRef.PerformLayout()
        Me.gbSlewSpeed.ResumeLayout(False)
        Me.gbSlewSpeed.PerformLayout()
        CType(Me.pbData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnu.ResumeLayout(False)
        Me.mnu.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
