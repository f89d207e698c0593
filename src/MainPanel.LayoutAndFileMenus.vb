Imports System.IO

Partial Public Class MainPanel
    Inherits Form
    '
    Private Sub ConfigureDialog(ByVal bRecenter As Boolean)
        '   called from "Slew_Start", []_MouseWheel and MainPanel_Resize
        '
        'position the display area and controls
        Dim nBorder As Integer = Me.FontHeight
        Dim nGap As Integer = nBorder \ 4
        ' Width of the right-hand control strip: the wider of the checkbox and the undo/redo pair
        ' (with its half-font gap), plus a border on each side. For example, with FontHeight 16, a
        ' 120 px checkbox and 50 px buttons, the pair is 50+50+8=108, so the strip is 120+32=152.
        Dim nControlMargin As Integer = Math.Max(chkNoPauseAfterSlew.Width, btnUndo.Width + btnRedo.Width + Me.FontHeight \ 2) + (nBorder * 2)   '   *** allow space hor scrollbar (if any) ***
        '
        'set the data area size
        pbData.Location = New Point(nBorder, nBorder * 2)   'position picturebox control within window
        ' The data area leaves room for the control strip and a right border across, and two
        ' borders above (the poly type row) plus one below. For example, a 1000x700 client with a
        ' 152 margin and 16 border gives 832x652.
        pbData.Size = New Size(Me.ClientSize.Width - nControlMargin - nBorder, Me.ClientSize.Height - (nBorder * 3))  '   *** allow space for cursor position if top or both scroll bars are displayed (hor and top) ***
        '
        'with the data area now placed, position the control strips per the layout above
        '
        'position the cursor info to the top left in the created blank area
        lblCursor.Location = New Point(pbData.Location.X + nBorder, pbData.Location.Y + pbData.Height - (Me.FontHeight * 3 \ 2))
        'put the area indicator under the cursor position indicator
        lblDisplayedArea.Location = New Point(pbData.Location.X + pbData.Width - nBorder - lblDisplayedArea.Width, lblCursor.Location.Y)
        '
        'place the polytype list
        cbPolyType.Location = New Point(pbData.Location.X + pbData.Width - cbPolyType.Width, (pbData.Location.Y - cbPolyType.Height) \ 2)
        ' The label sits half a font height left of the combo. Both are centred in the two-border
        ' band above pbData, so a wider combo pushes the label left.
        lblPolyType.Location = New Point(cbPolyType.Location.X - Me.FontHeight \ 2 - lblPolyType.Width, (pbData.Location.Y - lblPolyType.Height) \ 2)
        '
        'put the zoom controls at the top of the control strip
        Dim ptZoom As Point
        ' Centres the zoom row in the strip. The single FontHeight covers the two half-font gaps
        ' between the three controls.
        Dim nZoom_Left As Integer = (nControlMargin - (btnZoomOut.Width + lblZoom.Width + btnZoomIn.Width + Me.FontHeight)) \ 2
        ptZoom.X = pbData.Location.X + pbData.Width + nZoom_Left
        ptZoom.Y = pbData.Location.Y
        btnZoomOut.Location = ptZoom
        ptZoom.X = btnZoomOut.Location.X + btnZoomOut.Width + (Me.FontHeight \ 2)
        ' The label is centred vertically on the zoom-out button; Y is reset afterwards so zoom-in
        ' lines up with the top.
        ptZoom.Y = ptZoom.Y + ((btnZoomOut.Height - lblZoom.Height) \ 2)
        lblZoom.Location = ptZoom
        ptZoom.X = lblZoom.Location.X + lblZoom.Width + (Me.FontHeight \ 2)
        ptZoom.Y = pbData.Location.Y
        btnZoomIn.Location = ptZoom
        '
        'place the undo buttons at the bottom of the control strip
        Dim nUndoLeft As Integer = (nControlMargin - (btnUndo.Width + btnRedo.Width + Me.FontHeight \ 2)) \ 2
        ' Bottom-aligns the undo/redo pair with the bottom of the data area.
        Dim nPosn_Undo As Integer = pbData.Location.Y + pbData.Height - btnUndo.Height
        btnUndo.Location = New Point(pbData.Location.X + pbData.Width + nUndoLeft, nPosn_Undo)
        btnRedo.Location = New Point(btnUndo.Location.X + btnUndo.Width + (Me.FontHeight \ 2), nPosn_Undo)
        '
        'configure the option groups
        Utilities.ConfigureGroupBox({rbSlew_Fast, rbSlew_Medium, rbSlew_Slow, rbSlew_Nudge}, -1, True, gbSlewSpeed)
        ' The vertical stacking below reads gbSlewSpeed.Height and gbHdgRef.Height, so any size
        ' change to these groups must happen before that.
        Utilities.ConfigureGroupBox({rbHdgRef_AC, rbHdgRef_Cardinal}, -1, True, gbHdgRef)
        '
        'get text posn
        'space control groups from top of zoom to top of undo as follows
        '   ground elev text box
        '   slew
        '   slew rate
        '   elev step
        '   heading ref
        '   no pause
        Dim nPosn_Elev As Integer = btnZoomOut.Location.Y + btnZoomOut.Height
        '
        nPosn_Elev = nPosn_Elev + ((btnUndo.Location.Y - nPosn_Elev - (lblGroundElev.Height + (Me.FontHeight * 7 \ 2) + tbGroundElev.Height) - (lblSlew.Height + Me.FontHeight + btnSlewN.Height + Me.FontHeight + btnSlewS.Height + Me.FontHeight + gbSlewSpeed.Height + Me.FontHeight + gbHdgRef.Height + Me.FontHeight + chkNoPauseAfterSlew.Height)) \ 2)
        '
        'place ground elev group
        lblGroundElev.Location = New Point(pbData.Location.X + pbData.Width + (nControlMargin - lblGroundElev.Width) \ 2, nPosn_Elev)
        nPosn_Elev = nPosn_Elev + (lblGroundElev.Height + (Me.FontHeight \ 2))
        tbGroundElev.Location = New Point(pbData.Location.X + pbData.Width + (nControlMargin - tbGroundElev.Width - (Me.FontHeight \ 4) - lblGroundElev_Units.Width) \ 2, nPosn_Elev)
        lblGroundElev_Units.Location = New Point(tbGroundElev.Location.X + tbGroundElev.Width + (Me.FontHeight \ 4), nPosn_Elev + ((tbGroundElev.Height - lblGroundElev_Units.Height) \ 2))
        ' This advances a fixed three font heights from the text box top. The centring sum above
        ' budgets this group separately, so changing the spacing here also means adjusting that
        ' sum.
        nPosn_Elev = nPosn_Elev + (Me.FontHeight * 3)
        '
        'place slew group
        lblSlew.Location = New Point(pbData.Location.X + pbData.Width + (nControlMargin - lblSlew.Width) \ 2, nPosn_Elev)
        ' This must match the lblSlew.Height + FontHeight term in the centring sum above.
        nPosn_Elev = nPosn_Elev + (lblSlew.Height + Me.FontHeight)
        btnSlewN.Location = New Point(pbData.Location.X + pbData.Width + (nControlMargin - btnSlewN.Width) \ 2, nPosn_Elev)
        btnSlewS.Location = New Point(btnSlewN.Location.X, nPosn_Elev + btnSlewN.Height + Me.FontHeight)
        ' West is centred vertically on the N-S column. The W, N, E row plus one FontHeight of
        ' gaps is centred in the strip.
        btnSlewW.Location = New Point(pbData.Location.X + pbData.Width + (nControlMargin - (btnSlewW.Width + btnSlewN.Width + Me.FontHeight + btnSlewE.Width)) \ 2, nPosn_Elev + (btnSlewN.Height + Me.FontHeight + btnSlewS.Height - btnSlewW.Height) \ 2)
        ' East sits half a font height right of North and level with West.
        btnSlewE.Location = New Point(btnSlewN.Location.X + btnSlewN.Width + (Me.FontHeight \ 2), btnSlewW.Location.Y)
        ' The next group starts one font height below South, as the centring sum assumes.
        nPosn_Elev = btnSlewS.Location.Y + btnSlewS.Height + Me.FontHeight
        '
        'place groundspeed group
        gbSlewSpeed.Location = New Point(pbData.Location.X + pbData.Width + (nControlMargin - gbSlewSpeed.Width) \ 2, nPosn_Elev)
        nPosn_Elev = nPosn_Elev + gbSlewSpeed.Height + Me.FontHeight
        '
        'place heading ref group
        gbHdgRef.Location = New Point(pbData.Location.X + pbData.Width + (nControlMargin - gbHdgRef.Width) \ 2, nPosn_Elev)
        nPosn_Elev = nPosn_Elev + gbHdgRef.Height + Me.FontHeight
        '
        'place no pause checkbox
        chkNoPauseAfterSlew.Location = New Point(pbData.Location.X + pbData.Width + (nControlMargin - chkNoPauseAfterSlew.Width) \ 2, nPosn_Elev)
        '   *************    end of controls configuration    ***************
        '
        'if starting then don't display any data yet as this resets visible area and zoom without scalebars (and clear the selected control snap list as well)
        If Not bStartup And bRecenter Then
            '   redisplay global data
            DisplayData.GetDataBounds()
            DisplayData.CalcScalingFactors(1, True)
            '   display cursor position
            CursorPos()
            If Me.ClientSize <> szLast Then
                szLast = Me.ClientSize
            End If
        End If
    End Sub       'ConfigureDialog()
    '
    '
    Friend Function Minimized() As Boolean
        'called from frmImport.Import_KeyPress()
        '   this is a Sleazy hack but all other means of detecting whether Maximized or Minimized have failed!
        Minimized = Me.Right < 0 Or Me.Bottom < 0
    End Function
    '
    '
    Friend Sub MakeTitle()
        'set the title bar
        sTitle = APP_NAME & " - Version " & APP_VERSION
        '
        'add filedetails if any
        If sTitle_File <> "" Then
            sTitle = sTitle & " - " & sTitle_File
        End If
        'add connection details if any
        If sTitle_Communications <> "" Then
            sTitle = sTitle & " (" & sTitle_Communications & ")"
        End If
        Me.Text = sTitle
    End Sub   'MakeTitle()
    '
    Friend Sub SimPositionUpdate(ByVal nLat As Double, ByVal nLon As Double, ByVal nElev_M As Double, ByVal nHdg As Double, ByVal nAlt_M As Double)
        'called from SimConnect_RecvSimobjectData
        If bTriangulating Then
            ' While triangulating, updates are dropped rather than queued, so the nSim_ values
            ' keep their last reading until an update arrives afterwards.
            Exit Sub
        End If
        nSim_Lat = nLat
        nSim_Lon = nLon
        nSim_GroundElev_M = nElev_M
        nSim_Hdg = nHdg
        nSim_Alt_M = nAlt_M
        ' Only a change in latitude, longitude or heading redraws. An elevation or altitude change
        ' on its own is stored but does not refresh the ground elevation box until one of these
        ' also changes. The comparison is exact, so any Double difference counts.
        If nPrev_Lat <> nSim_Lat OrElse nPrev_Lon <> nSim_Lon OrElse nPrev_Hdg <> nSim_Hdg Then
            bACMoved = True
            ' The previous values are stored before the profile step, whose progress bar lets the
            ' window run its timers, so a reading taken meanwhile is not a second move.
            nPrev_Lat = nSim_Lat
            nPrev_Lon = nSim_Lon
            nPrev_Hdg = nSim_Hdg
            ProfileBlend.UpdatePosn()
            DisplayAC()
        End If
    End Sub
    '
    Friend Sub PositionUpdated()
        'called from DisplayAC(), GetSimPosn(), cmd_Elev_Click(), cbContourFreeze_Click(), pbData_MouseEnter(), pbData_MouseEnter(), pbData_MouseLeave() and tmrMenu_Tick()
        DisplayData.Init_DataView(True)
        DisplayData.RefreshDisplay()
    End Sub   'PositionUpdated()
    '
    Friend Sub UpdatePosn()
        'intended to be called by MessageBox_NonModal every second
        '   not in use but available
    End Sub
    '
    Private Sub ClearSim()
        '
        'clear simulated aircraft position
        nSim_Lat = 0
        nSim_Lon = 0
        ' INVALID_ELEV marks "no ground elevation". DisplayAC tests for this exact value and
        ' blanks the text box instead of showing a number.
        nSim_GroundElev_M = INVALID_ELEV
        nSim_Hdg = 0
        nSim_Alt_M = 0
        DisplayAC()
    End Sub   'ClearSim()
    '
    Friend Sub DisplayAC()
        'called from SimPositionUpdate()
        'display the aircraft data
        '   current data fields are updated on TimerTick
        If nSim_GroundElev_M <> INVALID_ELEV Then
            ' Only reached when a real elevation is held. The metre value is divided by k2M_Elev
            ' and formatted with sFormat_Elev.
            tbGroundElev.Text = (nSim_GroundElev_M / k2M_Elev).ToString(sFormat_Elev)
        Else
            tbGroundElev.Text = ""
        End If
        '
        'moved nodes recalcd in UpdatePosn()
        bACMoved = True
        ' Only the aircraft rectangle is invalidated here.
        pbData.Invalidate(rectAC)
        DisplayData.UpdateDisplay()
    End Sub   'DisplayAC()
    '
    Friend Sub LostConnection()
        'called from Communications.Disconnect() and RecvSimObjectData in Communications.vb
        bACMoved = False
        DisplayData.RefreshDisplay()
    End Sub    'LostConnection()
    '
    Friend Sub EnableControls()
        'called from Get_SimPosn(), DisplayAC(), PoseUpdated()
        '
    End Sub    'EnableControls()
    '
    Private Sub btnUndo_Click(sender As Object, e As EventArgs) Handles btnUndo.Click, btnRedo.Click
        '
        UndoRedo(sender Is btnUndo)
        '
        'get max dimensions of any changes
        DisplayData.GetDataBounds()
        '
        'and refresh the display
        DisplayData.RefreshDisplay()
        EnableControls()
    End Sub   'btnUndo_Click()
    '
    Friend Sub NewFile()
        'called from btnNew_Click()
        Common.listTriangles.Clear()
        'initialise the display data (centre, scale etc)
        DisplayData.Init_DataView(True)
        '
        'ensure nothing captured
        Common.list_Captured = Nothing
        ' -1 means no node.
        Common.iNode_Captured = -1
        'nothing selected
        Common.list_Selected = Nothing
        Common.iNode_Selected = -1
        Common.iLastSelected = -1
        '
        'set button status
        'Can't Undo/Redo since cleared all node lists
        bDrag = False
        Common.bSlew = False
        Common.bSelectBox = False
        HotCursor(Nothing)
        '
        DisplayArea()
        CursorPos()
        bTriangulated = False
        EnableControls()
        '
        'for testing
        If bPosnACatStartup And Common.listNodes.Count > 0 Then
            '   set user aircraft position
            '   posn, speed, heading, slew, startig alt (0 = on ground)
            SetUserACPosn(nLat_Ctr, nLon_Ctr, 0, 300, False, bPauseAfterSlew)
        End If
        '
        DisplayData.RefreshDisplay()
        '
    End Sub   'NewFile()
    '
    Private Sub cbFlattenType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbPolyType.SelectedIndexChanged
        '
        guidTerrain_Current = GetFlattenTypeGuid(cbPolyType.Text)
        ' Guid.Empty means the text matched no flatten type; the width and layout are then left
        ' alone. Otherwise the width is the text width plus 15 px padding.
        If guidTerrain_Current <> Guid.Empty Then
            cbPolyType.Width = Common.GetStringWidth(cbPolyType.Text) + 15
            ' False re-lays out the controls only, without recalculating the data view.
            ConfigureDialog(False)
        End If
        '
    End Sub             'cbFlattenType_SelectedIndexChanged()
    '
    Private Sub cbFlattenType_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbPolyType.DropDown
        '   prevents 1st click from selecting the first item
        iSelectedIndex_cbFlattenType = cbPolyType.SelectedIndex
    End Sub
    '
    Private Sub cbFlattenType_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbPolyType.DropDownClosed
        '
        If Not (iSelectedIndex_cbFlattenType = cbPolyType.SelectedIndex) And iNode_Selected >= 0 Then
            '   have actually changed a proper selection
            ChangeNodeType(list_Selected, iNode_Selected, cbPolyType, cbPolyType.SelectedIndex)
        End If
        ' Returns focus to the map so later keystrokes don't change the combo's selection.
        pbData.Focus()
    End Sub
    '
    Private Sub SelectFile(ByVal menuitem As ToolStripMenuItem, ByVal tbMenu As ToolStripTextBox, ByVal listProjects As List(Of String))
        '   initiate file selection
        '
        'save the calling menu textbox
        tbFileSelect = tbMenu
        ' Cleared first so that picking the same file again still changes the text and raises
        ' TextChanged.
        tbMenu.Text = ""
        tbMenu.Visible = False
        If listProjects.Count > 0 Then
            Dim rectMenuItem As Rectangle = menuitem.Bounds
            Dim rectOwnerItem As Rectangle = menuitem.OwnerItem.Bounds
            ' Places the list to the right of the hovered menu item, below the owning menu's
            ' header.
            lbFileSelect.Location = New Point(rectOwnerItem.X + rectMenuItem.Width + 5, rectOwnerItem.Y + rectOwnerItem.Height + rectMenuItem.Y)
            lbFileSelect.Visible = True
            lbFileSelect.Items.Clear()
            Using gr As Graphics = Me.CreateGraphics
                For i As Integer = 0 To listProjects.Count - 1
                    lbFileSelect.Items.Add(listProjects(i))
                    ' The width only ever grows, to the widest entry plus 15 px. It is never
                    ' reduced, so a wider earlier list keeps the box wide.
                    lbFileSelect.Width = Math.Max(lbFileSelect.Width, CInt(gr.MeasureString(listProjects(i), lbFileSelect.Font).Width) + 15)
                Next
            End Using
            ' Item 0 exists because the count is above zero. All items are assumed to share its
            ' height, plus 5 px.
            lbFileSelect.Height = (lbFileSelect.Items.Count * lbFileSelect.GetItemHeight(0)) + 5
            '
            iFileselect = -1
        End If
    End Sub
    '
    Private Sub lbFileselect_click(sender As Object, e As EventArgs) Handles lbFileSelect.Click
        '
        If lbFileSelect.SelectedIndex >= 0 Then
            Dim sFile As String = lbFileSelect.Items(lbFileSelect.SelectedIndex).ToString
            If FileExists(sFile, True) Then
                ' Setting Text raises TextChanged on the menu textbox, and the open and import
                ' handlers listen to that event, so this line is what starts loading a recent-file
                ' pick. A file that fails FileExists loads nothing and the list just closes. It is
                ' set through the hosted TextBox, which raises TextChanged once (under Mono the
                ' menu textbox's own Text raises it twice, and the file would load twice).
                tbFileSelect.TextBox.Text = sFile
            End If
        End If
        lbFileSelect.Visible = False
    End Sub     'lbFileselect_click()
    '
    Friend Sub ManageList(ByVal list As List(Of String), ByVal item As String)
        'called from mnuFiles_Open_Click()
        '
        'manage the MRU list
        'check for the file already being listed
        For iPos As Integer = (list.Count - 1) To 0 Step -1
            ' Paths compare case-insensitively, so differently cased entries for the same file are
            ' not listed twice.
            If list(iPos).Equals(item, StringComparison.OrdinalIgnoreCase) Then
                'found it
                '   delete the current entry
                list.RemoveAt(iPos)
                ' This routine keeps the list free of duplicates, so one removal is enough.
                Exit For
            End If
        Next
        'list is now ready for the new item
        list.Insert(0, item)   'bottom up list so most recent is at top
        'retain only 10
        If list.Count > 10 Then
            ' At most one entry was just added, so removing one keeps the cap at 10.
            list.RemoveAt(list.Count - 1)
        End If
        '
        'hide the selection box
        lbFileSelect.Visible = False
        '
    End Sub     'ManageList()
    '
    Private Sub mnuFiles_Opening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFiles.DropDownOpening
        'set buttons at opening
        mnuFiles_Save.Enabled = (bProject Or bImport) And listNodes.Count > 0 And bNodesChanged
        ' Save needs a loaded project or import, nodes, and unsaved changes. Save As needs only
        ' nodes.
        mnuFiles_SaveAs.Enabled = listNodes.Count > 0   '   if an imported file and new points added then want to be able to save under a new name
    End Sub
    '
    Friend Sub btnNew_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles mnuFiles_New.Click
        'Reset node list to empty
        If CheckForChanges("Create new file", 0) Then
            bProject = False
            bImport = False
            bProfileLoaded = False
            listNodes.Clear()
            '
            'initialise the default node list
            Nodes_AddNewList(listNodes, TYPE_SCULPT, INVALID_ELEV, False, "Sculpt Nodes", Guid.Empty, False)
            '
            NewFile()   'reset
            ' Cleared after the reset so the fresh default list counts as unchanged.
            bNodesChanged = False
            bProfileChanged = False
            sTitle_File = ""
            sFileName_Current = ""
            MakeTitle()
        End If
    End Sub   'btnNew_Click()
    '
    Private Sub mnuFiles_MouseEnter(sender As Object, e As EventArgs) Handles mnuFiles_New.MouseEnter, mnuFiles_Open.MouseEnter, mnuFiles_Save.MouseEnter, mnuFiles_SaveAs.MouseEnter, mnuFiles_Append.MouseEnter
        'set buttons at opening
        If sender Is mnuFiles_Open Then
            ' Hovering Open shows the recent-project list; the other items hide it.
            SelectFile(sender, tbProjects_tsd, listProjects_tsd)
        Else
            lbFileSelect.Visible = False
        End If
    End Sub
    '
    Private Sub mnuFiles_Open_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFiles_Open.Click, tbProjects_tsd.TextChanged
        'load a project
        'terminate any ongoing status
        If CheckForChanges("Load file", 1) Then
            Dim sFilePath As String
            '
            If sender Is mnuFiles_Open Then
                'set the current dir 
                If listProjects_tsd.Count > 0 Then
                    ' The dialog opens in the folder of the most recent project.
                    sFilePath = Path.GetDirectoryName(listProjects_tsd(0))   'already an absolute path
                Else
                    sFilePath = ""
                End If
                sFilePath = GetFileToOpen(sFilePath, False, "", "tsd", "Please select a Terrain Sculptor data file")
            Else
                If tbProjects_tsd.Text = "" Then
                    ' Empty text, for example from SelectFile clearing the box, means there is
                    ' nothing to load.
                    Exit Sub
                Else
                    sFilePath = tbProjects_tsd.Text
                End If
            End If
            '
            If sFilePath <> "" Then
                '
                'file was selected
                'manage the MRU file list
                ManageList(listProjects_tsd, sFilePath)
                'save the filename as the default title when saving the project
                sFileName_Current = Path.GetFileNameWithoutExtension(sFilePath)
                'save the path for the Save command
                sPath_LastFileLoaded = sFilePath
                Node_GetData(sFilePath)
                bProject = True
                bImport = False
                bProfileLoaded = False
                '
                'tidy up and display the results
                NewFile()
                MakeTitle()
            End If
            sTitle_File = sFileName_Current
            MakeTitle()
        End If
    End Sub   'mnuFiles_Open_Click()
    '
    Private Sub btnAppend_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles mnuFiles_Append.Click
        'append a binary data file for display
        If CheckForChanges("Append file", 1) Then
            '
            'set the current dir
            Dim sPath As String
            If listProjects_tsd.Count > 0 Then
                sPath = Path.GetDirectoryName(listProjects_tsd(0))   'already an absolute path
            Else
                sPath = ""
            End If
            sPath = GetFileToOpen(sPath, False, "", "tsd", "Please select a Terrain Sculptor data file")
            If sPath = "" Then
                Exit Sub
            End If
            'force update of filename
            sFileName_Current = ""
            Node_AppendData(sPath)
            NewFile()  '   reset the display
            'add filedetails if any
            sTitle_File = sTitle_File & ", " & Path.GetFileName(sPath) & " appended"
            MakeTitle()
        End If
    End Sub   'btnAppend_Click()
    '
    Private Sub mnuFiles_Save_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFiles_Save.Click, mnuFiles_SaveAs.Click
        Dim sPath As String
        ' Save As, or any save without a loaded project, prompts for a path. A plain Save on a
        ' project overwrites sPath_LastFileLoaded.
        If sender Is mnuFiles_SaveAs Or Not bProject Then
            '   New file of to be saved under a new name
            '
            'in either case need the path to the data file
            Dim sPathFolder As String
            Dim sFilename As String
            If bProject Then
                sPathFolder = Path.GetDirectoryName(sPath_LastFileLoaded)
                sFilename = Path.GetFileNameWithoutExtension(sPath_LastFileLoaded)
            Else
                sFilename = sFileName_Current
                If sPath_ProjectSave <> "" Then
                    sPathFolder = Path.GetDirectoryName(sPath_ProjectSave)
                Else
                    sPathFolder = ""
                End If
            End If
            sPath = GetFileForSave(sPathFolder, False, sFilename, "Terrain Sculptor", ".tsd", True, Nothing, "Please select file to save")
        Else
            sPath = sPath_LastFileLoaded
        End If
        If sPath <> "" Then
            ' The title and paths are updated only on a successful save; on failure the previous
            ' state is kept.
            If NodeList_SaveData(sPath) Then
                sFileName_Current = Path.GetFileNameWithoutExtension(sPath)
                sTitle_File = sFileName_Current
                MakeTitle()
                MessageBox_NonModal.MsgBox_NonModal("Data Saved", MessageBox_NonModal.PauseLengths.Short, -1)
                'set the default path if want to save the file under another name
                sPath_LastFileLoaded = sPath
            End If
        End If
    End Sub   'mnuFiles_Save_Click()
    '
    Private Sub mnuIE_Opening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuIE.DropDownOpening
        'check file export availability
        mnuIE_BGLforFS9.Enabled = listNodes.Count > 0
        mnuIE_CVXforFSX.Enabled = listNodes.Count > 0
        mnuIE_ExportToSBX_FS9.Enabled = listNodes.Count > 0
        mnuIE_ExportToSBX_FSX.Enabled = listNodes.Count > 0
        mnuIE_ExportToADE.Enabled = listNodes.Count > 0
    End Sub
    '
    Private Sub mnuIE_MouseEnter(sender As Object, e As EventArgs) Handles mnuIE_ImportADE.MouseEnter, mnuIE_ImportBGL.MouseEnter, _
                                                                           mnuIE_ImportSBX.MouseEnter, mnuIE_BGLforFS9.MouseEnter, _
                                                                           mnuIE_CVXforFSX.MouseEnter, mnuIE_ExportToADE.MouseEnter, _
                                                                           mnuIE_ExportToSBX_FSX.MouseEnter
        'set buttons at opening
        If sender Is mnuIE_ImportBGL Then
            SelectFile(sender, tbProjects_bgl, listProjects_bgl)
        ElseIf sender Is mnuIE_ImportSBX Then
            SelectFile(sender, tbProjects_sbx, listProjects_sbx)
        Else
            lbFileSelect.Visible = False
        End If
    End Sub
    '
    Private Function IsReady() As Boolean
        'determine if its OK to export data
        If listPolys.Count = 0 AndAlso listTriangles.Count = 0 Then
            MsgBox("You must triangulate the nodes first.")
            Return False
        End If
        Return True
    End Function        '   IsReady()
    '
    Private Sub mnuIE_BGLforFS9_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuIE_BGLforFS9.Click
        'export data as a LWM file for FS9 use
        '
        If IsReady() Then
            '
            'need the folder of the first file in the list and the filename (choose a portion of the project title if appropriate)
            Dim sFolder As String
            Dim sFilename As String
            If bImport And Path.GetExtension(sPath_LastFileLoaded).Equals(".bgl", StringComparison.OrdinalIgnoreCase) Then
                sFolder = Path.GetDirectoryName(sPath_LastFileLoaded)
                sFilename = Path.GetFileNameWithoutExtension(sPath_LastFileLoaded)
            Else
                sFilename = sFileName_Current
                If sPath_BGL_LWM <> "" Then
                    sFolder = Path.GetDirectoryName(sPath_BGL_LWM)
                Else
                    sFolder = ""
                End If
            End If
            ' InputBox returns "" on Cancel, which aborts the export.
            sFilename = InputBox("Please confirm/specify base file name (will be suffixed with ""_LWM2"" and/or ""_LWM3"" as applicable.)", "Terrain Sculptor", sFilename)
            If sFilename <> "" Then
                '
                'request LWM/LWM folder location
                sFolder = BrowseFolders(sFolder, "Please select the folder for """ & sFilename & """")
                'create the LWM file
                If sFolder <> "" Then
                    ' A base path without an extension; CompileLWM adds the "_LWM2"/"_LWM3"
                    ' suffixes named in the prompt.
                    sPath_BGL_LWM = sFolder & "\" & sFilename
                    If CompileLWM(sPath_BGL_LWM) Then
                        '   file created successfully
                        MessageBox_NonModal.MsgBox_NonModal("File(s) created", MessageBox_NonModal.PauseLengths.Short, -1)
                    End If
                End If
            End If
        End If
    End Sub    'mnuFile_BGLforFS9_Click()
    '
    Private Sub mnuIE_CVXforFSX_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuIE_CVXforFSX.Click
        'export as a CVX file for FSX use
        '
        Dim sFile As String
        Dim sFolder As String = ""
        Dim sFilename As String = ""
        If IsReady() Then
            ' MakeShapes writes into this folder under the program folder, and CVXshapes.bgl is
            ' later copied out of it.
            Dim sFolder_Shapes As String = Application.StartupPath & "\shapes"
            If FolderExists(sFolder_Shapes) Then
                DeleteFiles(sFolder_Shapes, "*.*", False)
            Else
                'create a shapes folder in the installation folder of the Terrain Sculptor.exe file
                CreateFolder(sFolder_Shapes, False)
            End If
            If MakeShapes(sFolder_Shapes) Then
                '
                'need the folder and the filename
                If bImport And Path.GetExtension(sPath_LastFileLoaded).Equals(".bgl", StringComparison.OrdinalIgnoreCase) Then
                    sFolder = Path.GetDirectoryName(sPath_LastFileLoaded)
                    sFilename = Path.GetFileNameWithoutExtension(sPath_LastFileLoaded)
                Else
                    sFilename = sFileName_Current
                    If sPath_BGL_CVX <> "" Then
                        sFolder = Path.GetDirectoryName(sPath_BGL_CVX)
                    Else
                        sFolder = ""
                    End If
                End If
                sFile = GetFileForSave(sFolder, False, sFilename, "", "bgl", True, Nothing, "Please specify/select the "".bgl"" file to create. (The filename will automatically be suffixed with ""_CVX"".)")
                If sFile <> "" Then
                    ' The chosen path is the export's own, not the project's that Save writes to;
                    ' it is normalised to the file actually written below.
                    sPath_BGL_CVX = sFile
                    If sFile.EndsWith(".bgl", StringComparison.OrdinalIgnoreCase) Then
                        sFile = sFile.Substring(0, sFile.Length - 4)
                    End If
                    If sFile.EndsWith("_CVX", StringComparison.OrdinalIgnoreCase) Then
                        sFile = sFile.Substring(0, sFile.Length - 4)
                    End If
                    sPath_BGL_CVX = sFile & "_CVX.bgl"
                    ' Success is reported only when CopyFile returns a positive value.
                    If CopyFile(sFolder_Shapes & "\CVXshapes.bgl", sPath_BGL_CVX, True) > 0 Then
                        MessageBox_NonModal.MsgBox_NonModal("File created", MessageBox_NonModal.PauseLengths.Short, -1)
                    End If
                End If
            End If
            '
        End If
    End Sub     '  mnuIE_CVXforFSX_Click()
    '
    Private Sub mnuIE_ImportADE_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuIE_ImportADE.Click
        MsgBox("ADE Import not yet implemented")
    End Sub
    '
    Private Sub mnuIE_ImportSBX_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuIE_ImportSBX.Click, tbProjects_sbx.TextChanged
        'continue constructing the final main list of "SBX node data"
        '
        If sender Is tbProjects_sbx AndAlso tbProjects_sbx.Text = "" Then Exit Sub 'cleared by SelectFile
        If Not CheckForChanges("Import file", 0) Then Exit Sub
        listNodes.Clear()
        '
        If sender Is mnuIE_ImportSBX Then
            ' A menu click passes an empty path; a recent-file pick passes the chosen file.
            Import.sPath_Import = ""
        Else
            Import.sPath_Import = tbProjects_sbx.Text
        End If
        Import.Open("sbx")
        '
        NewFile()
        '
    End Sub    '  mnuIE_ImportSBX_Click()
    '
    Private Sub mnuIE_ImportBGL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuIE_ImportBGL.Click, tbProjects_bgl.TextChanged
        'continue constructing the final main list of "BGL node data"
        '
        If sender Is tbProjects_bgl AndAlso tbProjects_bgl.Text = "" Then Exit Sub 'cleared by SelectFile
        If Not CheckForChanges("Import file", 0) Then Exit Sub
        listNodes.Clear()
        '
        If sender Is mnuIE_ImportBGL Then
            Import.sPath_Import = ""
        Else
            Import.sPath_Import = tbProjects_bgl.Text
        End If
        Import.Open("bgl")
        '
        NewFile()
        '
    End Sub   '  mnuIE_ImportBGL_Click()
    '
    Private Sub mnuIE_ExportToADE_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuIE_ExportToADE.Click
        'Export selected point(s) to an ADE file
        '
        ExportADE()
    End Sub     '  mnuIE_ExportToADE_Click()
    '
    Private Sub mnuIE_ExportToSBX_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuIE_ExportToSBX_FSX.Click, mnuIE_ExportToSBX_FS9.Click
        'Export data to the SBX file
        '
        Dim bFSX As Boolean
        Dim sExt As String   'file extension
        Dim sFile As String
        Dim sFolder As String = ""
        Dim sFilename As String = ""
        If IsReady() Then
            '
            bFSX = (sender Is mnuIE_ExportToSBX_FSX)
            'need the folder of the first file in the list and the filename (choose a portion of the project title if appropriate)
            If bImport And Path.GetExtension(sPath_LastFileLoaded).Equals(".sbx", StringComparison.OrdinalIgnoreCase) Then
                sFolder = Path.GetDirectoryName(sPath_LastFileLoaded)
                sFilename = Path.GetFileNameWithoutExtension(sPath_LastFileLoaded)
            Else
                sFilename = sFileName_Current
                If bFSX And sPath_SBX_X <> "" Then
                    sFolder = Path.GetDirectoryName(sPath_SBX_X)
                ElseIf Not bFSX And sPath_SBX_9 <> "" Then
                    sFolder = Path.GetDirectoryName(sPath_SBX_9)
                Else
                    sFolder = ""
                End If
            End If
            If bFSX Then
                sExt = "_FSX"
            Else
                sExt = "_FS9"
            End If
            ' The suffix is added once, compared case-insensitively: "airport" becomes
            ' "airport_FSX", and "airport_fsx" is left as is.
            If Not sFilename.EndsWith(sExt, StringComparison.OrdinalIgnoreCase) Then
                sFilename = sFilename & sExt
            End If
            '
            'get the target folder
            sFile = GetFileForSave(sFolder, False, sFilename, "", ".sbx", True, Nothing, "Please confirm/select file to export")
            'attempt to export the data
            If sFile <> "" Then
                If bFSX Then
                    ' The last path is remembered separately for each generation, before the
                    ' export result is known.
                    sPath_SBX_X = sFile
                Else
                    sPath_SBX_9 = sFile
                End If
                '
                If Export.ExportSBX(sFile, bFSX) Then
                    MessageBox_NonModal.MsgBox_NonModal("Data Exported", MessageBox_NonModal.PauseLengths.Short, -1)
                End If
            End If
        End If
    End Sub   'mnuIE_ExportToSBX_Click()
    '
    Private Sub mnuNodes_Opening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNodes.DropDownOpening
        'check the enable status only if want to enable the option whenever a selection is possible 
        '   set MakeProfile option availability for Sculpt Nodes only
        Dim iPos As Integer = -1
        If bConnected Then
            '   sim connected, can pick up AC
            iPos = listNodes.Count - 1
            ' Scans from the end for a blend list. MakeProfile is enabled only when connected and
            ' such a list exists.
            While iPos >= 0
                If listNodes(iPos).Type = TYPE_BLEND Then
                    'sim node
                    Exit While
                End If
                iPos = iPos - 1
            End While
        End If
        mnuNodes_ShowAllData.Enabled = listNodes.Count > 0
        mnuNodes_MakeProfile.Enabled = iPos >= 0
        mnuNodes_Triangulate.Enabled = listNodes.Count > 0
        mnuNodes_SelectList.Enabled = listNodes.Count > 0
        ' AndAlso short-circuits, so list_Captured is not dereferenced when it is Nothing.
        mnuNodes_AdjustFlattenElev.Enabled = Node_CountSelected() = 1 AndAlso Common.list_Captured IsNot Nothing AndAlso Common.list_Captured.Type = Nodes.TerrainPolygonType.Flatten AndAlso Common.list_Captured.Flat
        ' The label is rebuilt on each opening so it shows the current elevation units.
        mnuNodes_AdjustFlattenElev.Text = "Adjust Flatten Elevation (" & sUnits_Elev & ")"
        mnuNodes_ElevDiff.Enabled = listNodes.Count > 0
        mnuNodes_LocateElevDiff.Enabled = listNodes_ElevDiff.Count > 0
        '   
        'set recenter data
        tbRecenter_Lat.Text = FormatPos(nLat_Ctr, sUnits_Posn, True)
        tbRecenter_Lon.Text = FormatPos(nLon_Ctr, sUnits_Posn, False)
        'set Profile/Blend options
        mnuNodes_LoadProfile.Enabled = listNodes.Count > 0
        mnuNodes_SaveProfileAs.Enabled = listProfile.Nodes.Count > 0
        mnuNodes_ClearProfile.Enabled = listProfile.Nodes.Count > 0
    End Sub    '   mnuNodes_Opening()
    '
    Private Sub mnuNodes_MouseEnter(sender As Object, e As EventArgs) Handles mnuNodes_Triangulate.MouseEnter, mnuNodes_SelectList.MouseEnter, mnuNodes_SelectList_cb.MouseEnter, mnuNodes_ShowAllData.MouseEnter, mnuNodes_AutoBlend.MouseEnter, mnuNodes_MakeProfile.MouseEnter, mnuNodes_ElevDiff.MouseEnter, mnuNodes_LocateElevDiff.MouseEnter, mnuNodes_AdjustFlattenElev.MouseEnter, mnuNodes_Recenter_AC.MouseEnter, mnuNodes_LoadProfile.MouseEnter, mnuNodes_SaveProfileAs.MouseEnter, mnuNodes_ClearProfile.MouseEnter
        'set buttons at opening
        If sender Is mnuNodes_LoadProfile Then
            SelectFile(sender, tbLoadProfile, listProjects_tsp)
        Else
            lbFileSelect.Visible = False
        End If
    End Sub
    '
    Private Sub tb_KeyDown_mnuNodes(sender As Object, e As KeyEventArgs) Handles tbRecenter_Lon.KeyDown, tbRecenter_Lat.KeyDown, tbContourElev.KeyDown, tbAdjustFlattenElev.KeyDown, _
        tbRecenter_Lon.KeyUp, tbRecenter_Lat.KeyUp, tbContourElev.KeyUp, tbAdjustFlattenElev.KeyUp
        'used by all tbScrollableMenuItem textboxes in mnuNodes
        ' Under Mono the drop-down takes Enter's KeyDown and closes, so the box sees only KeyUp.
        If e.KeyCode = Keys.Enter Then
            'set the focus to the form (not pbData!)
            Me.Focus()
        End If
    End Sub
    '
End Class
