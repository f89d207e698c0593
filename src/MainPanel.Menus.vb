' Turns the main form's menu bar (Nodes, Options, Help) and the right-click edit menu over the
' data view into changes on shared form state: listNodes, listProfile, list_Selected,
' list_Captured and the option flags. Option boxes are filled from the stored values when their
' menu opens, and are written back only in LostFocus handlers, which Enter triggers by moving
' focus to the form. The edit menu's Opening handler works out iEnclosedBy and the kind of node on
' offer, and the item handlers then use that state. New nodes flow through cmnuAddNode_Click or
' cmnuStart_Click into AddNode or Node_AddInsertUpdate. With the hot cursor enabled, HotCursor
' keeps AddNode_HotCursor in pHotCursor and shows a cross cursor.
Imports System.ComponentModel
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.Strings


Imports System.Math
Imports vb = Microsoft.VisualBasic
Imports System.Drawing.Drawing2D

Partial Public Class MainPanel
    Inherits System.Windows.Forms.Form

#Region "Menus"

    ''' <summary>
    ''' CheckForChanges gates the new profile. Only when it returns True is the blend dialog opened
    ''' and the profile marked changed, so a declined prompt leaves everything as it was.
    ''' </summary>
    Private Sub mnuNodes_MakeProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles mnuNodes_MakeProfile.Click

        If CheckForChanges("Create new profile", -1) Then
            ProfileBlend.Open()
            bProfileChanged = True
        End If
    End Sub

    ''' <summary>
    ''' bTriangulated is set only after the triangulation and the redraw have both run.
    ''' </summary>
    Private Sub mnuNodes_AutoBlend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuNodes_AutoBlend.Click

        Triangulate_AutoBlend()
        RefreshDisplay()
        bTriangulated = True
    End Sub

    ''' <summary>
    ''' OrElse means LoadProfile is called only when the profile has no nodes. Triangulation then
    ''' runs only if that load returns True, so an empty profile with a failed load does nothing.
    ''' </summary>
    Private Sub mnuNodes_Triangulate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuNodes_Triangulate.Click

        If listProfile.Nodes.Count > 0 OrElse LoadProfile("") Then
            Triangulate_Profile()
            RefreshDisplay()
            bTriangulated = True
        End If
    End Sub

    ''' <summary>
    ''' The list is rebuilt on every opening from contour and hole lists only, sorted by name. It is
    ''' then dropped open so the names show without another click.
    ''' </summary>
    Private Sub mnuNodes_SelectList_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuNodes_SelectList.DropDownOpening

        mnuNodes_SelectList_cb.Items.Clear()
        mnuNodes_SelectList_cb.Sorted = True
        mnuNodes_SelectList_cb.Text = ""

        For Each list1 In listNodes
            If list1.Type = TYPE_CONTOUR Or list1.Type = TYPE_HOLE Then
                mnuNodes_SelectList_cb.Items.Add(list1.Name)
            End If
        Next

        mnuNodes_SelectList_cb.DroppedDown = True

    End Sub

    ''' <summary>
    ''' Every list whose name matches gets all its nodes selected, so lists sharing a name are
    ''' selected together. Earlier selections are not cleared, so this adds to them.
    ''' </summary>
    Private Sub mnuNodes_SelectList_cb_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuNodes_SelectList_cb.SelectedIndexChanged

        Dim pNode As Node

        ' Clearing the items when the drop-down reopens can leave no selected index, and this
        ' returns before anything is marked.
        If mnuNodes_SelectList_cb.SelectedIndex < 0 Then Return

        For Each list1 In listNodes
            If list1.Name.Equals(mnuNodes_SelectList_cb.Text) Then
                For Each pNode In list1.Nodes
                    pNode.Selected = True
                Next
            End If
        Next

        ' The menu is hidden before DrawData so the redraw shows the new selection uncovered.
        Me.mnuNodes.HideDropDown()
        DrawData()

    End Sub

    Private Sub mnuNodes_AdjustFlattenElev_DropDownOpened(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuNodes_AdjustFlattenElev.DropDownOpened

        ' With nothing captured, the box keeps whatever text it last had.
        If list_Captured Is Nothing Then Return

        ' The stored elevation is in metres and is shown in display units by dividing by k2M_Elev.
        ' For example, 30 m with k2M_Elev of 3 shows as 10.
        tbAdjustFlattenElev.Text = (list_Captured.AllElev_M / k2M_Elev).ToString

    End Sub

    Private Sub tbAdjustFlattenElev_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles tbAdjustFlattenElev.LostFocus

        Dim nNewElev As Single

        ' Only flat contours have one shared elevation to adjust. An empty box is
        ' ignored.
        If list_Captured Is Nothing OrElse list_Captured.Type <> TYPE_CONTOUR OrElse Not list_Captured.Flat OrElse tbAdjustFlattenElev.Text = "" Then Return

        ' The typed value is in display units and is stored in metres by multiplying by k2M_Elev.
        ' Nodes_SetFlattenNodeElev then receives the captured list. On a parse failure, focus goes
        ' back to the box so the text can be corrected.
        If Single.TryParse(tbAdjustFlattenElev.Text, nNewElev) Then
            list_Captured.AllElev_M = (nNewElev * k2M_Elev)
            Nodes_SetFlattenNodeElev(list_Captured)
        Else
            MsgBox("New elevation must be a valid numeric value")
            tbAdjustFlattenElev.Focus()
        End If

        Return

    End Sub

    Private Sub mnuNodes_ElevDiff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuNodes_ElevDiff.Click


        ' Import.ConsolidateNodes runs over listNodes before ShowElevDiff is called.
        Import.ConsolidateNodes(listNodes, False)
        ShowElevDiff()

    End Sub

    Private Sub mnuNodes_LocateElevDiff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuNodes_LocateElevDiff.Click

        ElevDiff.Open()

    End Sub

    Private Sub mnuNodes_Recenter_AC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuNodes_Recenter_AC.Click

        ' The view is recentred on the last position read from the sim, not on the cursor.
        NewDisplayCenter(nSim_Lat, nSim_Lon)

    End Sub

    Private Sub mnuNodes_ShowAllData_Click(sender As Object, e As EventArgs) _
        Handles mnuNodes_ShowAllData.Click

        ' Init_DataView(True) runs first, then DisplayArea, then the redraw.
        Init_DataView(True)
        DisplayArea()
        RefreshDisplay()

    End Sub

    Private Sub tbRecenter_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles tbRecenter_Lon.LostFocus, tbRecenter_Lat.LostFocus

        Dim nPos As Double
        Dim nBound As Integer
        ' A position shown in radians is read as a plain number and turned into degrees.
        Dim kPos As Double = If(sUnits_Posn = "R", RAD2DEG, 1)

        ' nBound is the bound EvaluatePos checks against: 90 for latitude, 180 for longitude.
        If sender Is tbRecenter_Lat Then
            nBound = 90
        Else
            nBound = 180
        End If

        ' Each box moves only its own axis and keeps the other centre coordinate. A position in
        ' radians is held to the same bound once in degrees.
        If sender Is tbRecenter_Lat AndAlso Geography.EvaluatePos(Me.tbRecenter_Lat.Text, nPos, nBound, "NS", False) _
         AndAlso Math.Abs(nPos * kPos) < nBound Then
            ' In radians, typing 0.5 gives 0.5 × RAD2DEG ≈ 28.65, which is under 90, so the centre
            ' moves to that latitude and nLon_Ctr is kept. In degrees kPos is 1: 45 passes, while
            ' 90 fails because the test is strictly less than.
            NewDisplayCenter(nPos * kPos, nLon_Ctr)
        ElseIf sender Is tbRecenter_Lon AndAlso Geography.EvaluatePos(Me.tbRecenter_Lon.Text, nPos, nBound, "EW", False) _
         AndAlso Math.Abs(nPos * kPos) < nBound Then
            NewDisplayCenter(nLat_Ctr, nPos * kPos)
        Else
            MsgBox("Must be a valid latitude or longitude")
            ' Focus returns to the box that lost it, so the bad text stays there to be corrected.
            DirectCast(sender, ToolStripTextBox).Focus()
        End If

    End Sub

    ''' <summary>
    ''' The menu click and text changes in tbLoadProfile both land here. Only the text box passes
    ''' its text as the profile name. bTriangulated is reset whatever LoadProfile returns, since the
    ''' profile may have changed.
    ''' </summary>
    Private Sub mnuNodes_LoadProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles mnuNodes_LoadProfile.Click, tbLoadProfile.TextChanged

        Dim sProfile As String = ""

        If sender Is tbLoadProfile Then sProfile = tbLoadProfile.Text
        If sender Is tbLoadProfile AndAlso sProfile = "" Then Exit Sub 'cleared by SelectFile

        LoadProfile(sProfile)
        bTriangulated = False

    End Sub

    Private Sub mnuNodes_SaveProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuNodes_SaveProfileAs.Click

        SaveProfile()

    End Sub

    Friend Sub mnuNodes_ClearProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuNodes_ClearProfile.Click

        ' The captured and selected references are dropped before the nodes are cleared, so
        ' neither still refers to the profile once it is empty.
        If CheckForChanges("Clear", -1) Then

            If list_Captured Is listProfile Then list_Captured = Nothing
            If list_Selected Is listProfile Then list_Selected = Nothing
            listProfile.Nodes.Clear()
            RefreshDisplay()
            bTriangulated = False

        End If

    End Sub

    ''' <summary>
    ''' Each opening copies the current settings into the controls. The consolidation tolerances are
    ''' shown in display units: 3 m with k2M_Dist of 3 shows as 1, in sFormat_Dist. Update on
    ''' startup is shown as the inverse of bNoUpdateOnStartup.
    ''' </summary>
    Private Sub mnuOptions_Opening(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuOptions.DropDownOpening

        Dim sPolys As New List(Of String)
        Dim sPoly As String

        tbSelectBdr.Text = nSelectBdr.ToString
        tbBreakout.Text = nMouseBreakout.ToString

        mnuOptions_Consolidate_Elev.Text = "Elevation (" & sUnits_Elev & ")"
        mnuOptions_Consolidate_Lateral.Text = "Lateral (" & sUnits_Dist & ")"
        Me.tbConsolidate_Elev.Text = (nSameElev_M / k2M_Elev).ToString(sFormat_Elev)
        Me.tbConsolidate_Lateral.Text = (nSamePlace_M / k2M_Dist).ToString(sFormat_Dist)

        mnuOptions_UpdateOnStartup.Checked = Not bNoUpdateOnStartup
        mnuOptions_DevelopmentUpdates.Checked = bDevelopmentUpdates
        mnuOptions_SuppressQueries.Checked = bSuppressQueries
        mnuOptions_RepositionAC.Checked = bPosnACatStartup
        mnuOptions_Tooltips.Checked = bTooltips
        mnuOptions_HotCursor.Checked = bHotCursor_Enabled

        ' The list is filled afresh on each opening.
        cbDefaultFlatten.Items.Clear()
        ' The default terrain's name is shown before any items are added. The combo is sized to
        ' that text's width plus 15 pixels.
        cbDefaultFlatten.Text = GetTerrainName(guidTerrain_Default)

        cbDefaultFlatten.Size = New Size(GetStringWidth(cbDefaultFlatten.Text) + 15, cbDefaultFlatten.Size.Height)
        With cbDefaultFlatten
            ' FlattenTypeList is given the drop-down width and returns the names that fill the
            ' list.
            sPolys = FlattenTypeList(.DropDownWidth)
        End With
        For Each sPoly In sPolys
            cbDefaultFlatten.Items.Add(sPoly)
        Next

    End Sub

    Private Sub tb_KeyDown_MnuOptions(sender As Object, e As KeyEventArgs) _
        Handles tbSelectBdr.KeyDown, tbBreakout.KeyDown, tbConsolidate_Elev.KeyDown, _
        tbConsolidate_Lateral.KeyDown, tbSelectBdr.KeyUp, tbBreakout.KeyUp, tbConsolidate_Elev.KeyUp, _
        tbConsolidate_Lateral.KeyUp

        ' Enter moves focus to the form, which fires the LostFocus handlers that validate and
        ' store the value. Under Mono the drop-down takes Enter's KeyDown, so KeyUp does it.
        If e.KeyCode = Keys.Enter Then Me.Focus()

    End Sub

    Private Sub mnuOptions_Formats_Click(sender As Object, e As EventArgs) _
        Handles mnuOptions_Formats.Click

        Preferences.Open()

    End Sub

    ''' <summary>
    ''' A failed TryParse leaves nBoxsize at 0, so non-numeric text, zero and negatives all get the
    ''' same message. For example, "12" stores 12 in nMouseBreakout or nSelectBdr, depending on
    ''' which box lost focus.
    ''' </summary>
    Private Sub tbMouseBdr_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles tbSelectBdr.LostFocus, tbBreakout.LostFocus

        Dim nBoxsize As Integer
        Dim tb As ToolStripTextBox = DirectCast(sender, ToolStripTextBox)

        Integer.TryParse(tb.Text, nBoxsize)

        If nBoxsize > 0 Then
            If sender Is tbBreakout Then
                nMouseBreakout = nBoxsize
            Else
                nSelectBdr = nBoxsize
            End If
        Else
            MsgBox("Must be a positive number")
            tb.Focus()
        End If

    End Sub

    Private Sub tbConsolidate_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles tbConsolidate_Elev.LostFocus, tbConsolidate_Lateral.LostFocus

        Dim nVal As Single
        Dim tb As ToolStripTextBox = DirectCast(sender, ToolStripTextBox)

        ' A failed TryParse leaves nVal at 0, which passes the test, so unparseable text stores a
        ' zero tolerance. Only negatives reach the message.
        Single.TryParse(tb.Text, nVal)

        If nVal >= 0 Then
            If sender Is tbConsolidate_Lateral Then
                ' Tolerances are kept in metres. For example, typing 2 with k2M_Dist of 0.5 stores
                ' 1 m in nSamePlace_M.
                nSamePlace_M = CSng(nVal * k2M_Dist)
            Else
                nSameElev_M = (nVal * k2M_Elev)
            End If
        Else
            MsgBox("Must be 0 or a positive number")
            tb.Focus()
        End If

    End Sub

    Private Sub mnuOptions_Tooltips_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuOptions_Tooltips.Click

        ' The flag is read from Checked after the click has toggled it.
        bTooltips = mnuOptions_Tooltips.Checked

    End Sub

    Private Sub mnuOptions_SuppressQueries_Click(sender As Object, e As EventArgs) _
        Handles mnuOptions_SuppressQueries.Click

        bSuppressQueries = mnuOptions_SuppressQueries.Checked

    End Sub

    Private Sub mnuOptions_UpdateOnStartup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuOptions_UpdateOnStartup.Click

        ' The flag is stored inverted relative to the check mark. Re-enabling it runs an update
        ' check at once, while disabling it only stores the flag.
        bNoUpdateOnStartup = Not mnuOptions_UpdateOnStartup.Checked

        If bNoUpdateOnStartup Then Exit Sub

        Download.CheckForUpdate(True, bNoUpdateOnStartup, True, True, bDevelopmentUpdates)

    End Sub

    Private Sub mnuOptions_DevelopmentUpdates_Click(sender As Object, e As EventArgs) _
        Handles mnuOptions_DevelopmentUpdates.Click

        bDevelopmentUpdates = mnuOptions_DevelopmentUpdates.Checked

        ' Only switching development updates on triggers an immediate check; switching them off
        ' just stores the flag.
        If Not bDevelopmentUpdates Then Return

        Download.CheckForUpdate(True, bNoUpdateOnStartup, True, False, True)

    End Sub

    Private Sub mnuOptions_RepositionAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuOptions_RepositionAC.Click

        bPosnACatStartup = mnuOptions_RepositionAC.Checked

    End Sub

    Private Sub mnuOptions_HotCursor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuOptions_HotCursor.Click

        bHotCursor_Enabled = mnuOptions_HotCursor.Checked
        ' HotCursor(Nothing) always takes its switching-off path, so toggling this option either
        ' way ends any active hot-cursor session and restores the arrow.
        HotCursor(Nothing)

    End Sub

    Private Sub cbDefaultFlatten_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles cbDefaultFlatten.SelectedIndexChanged

        ' guidTerrain_Default is assigned before the check. When the lookup returns Guid.Empty,
        ' only the resize is skipped.
        guidTerrain_Default = GetFlattenTypeGuid(cbDefaultFlatten.Text)

        If guidTerrain_Default = Guid.Empty Then Exit Sub

        cbDefaultFlatten.Size = New Size(GetStringWidth(cbDefaultFlatten.Text) + 15, cbDefaultFlatten.Size.Height)

    End Sub

    Private Sub mnuOptions_LoadOnStartup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuOptions_LoadOnStartup.Click

        bLoadOnStartup = mnuOptions_LoadOnStartup.Checked

    End Sub

    Private Sub mnuHelp_Help_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles mnuHelp_Manual.Click

        Dim sPath_Manual As String
        Dim ex As Exception

        ' The manual is looked for in the application's startup folder, joined with the platform's
        ' separator.
        sPath_Manual = Application.StartupPath & IO.Path.DirectorySeparatorChar & "Terrain Sculptor.pdf"

        Try
            ' Process.Start hands the PDF to the shell. Any exception is shown as a message box
            ' instead of propagating out of the click.
            Process.Start(sPath_Manual)
        Catch ex
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub mnuHelp_About_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles mnuHelp_About.Click

        AboutBox.Open()

    End Sub

    Private Sub mnuHelp_CheckUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuHelp_CheckForUpdate.Click

        ' This runs the same check as re-enabling updates on startup, with the current flags.
        Download.CheckForUpdate(True, bNoUpdateOnStartup, True, True, bDevelopmentUpdates)

    End Sub

#End Region

#Region "Edit Menu"

    ''' <summary>
    ''' A non-null delegate, with the hot cursor enabled, arms the hot cursor: the delegate is kept
    ''' in pHotCursor and the cursor becomes a cross. Any other call, with Nothing or with the
    ''' option disabled, switches it off.
    ''' </summary>
    Private Sub HotCursor(p As cmnuNodeProcess)

        If bHotCursor_Enabled And p IsNot Nothing Then

            pHotCursor = p
            pbData.Cursor = Cursors.Cross
            bHotCursor_On = True

        Else

            ' pHotCursor must still be set, so this runs only when an active session ends. A
            ' captured hole, contour or blend left wound clockwise is then rewound to
            ' counter-clockwise before the session is cleared.
            If list_Captured IsNot Nothing AndAlso pHotCursor IsNot Nothing AndAlso _
                            ((list_Captured.Type = TYPE_HOLE Or list_Captured.Type = TYPE_CONTOUR Or list_Captured.Type = TYPE_BLEND) AndAlso _
                                   Not PolyWindingIsCCW_LL(list_Captured.Nodes)) Then

                RewindPoly(list_Captured.Nodes)
                RefreshDisplay()

            End If

            pHotCursor = Nothing
            bHotCursor_On = False
            pbData.Cursor = Cursors.Arrow
            UpdateDisplay()

        End If

    End Sub

    ''' <summary>
    ''' While the hot cursor is on, a right-click only ends it and clears selections, and the menu
    ''' is cancelled. Otherwise the handler finds the polygon under the mouse and decides the node
    ''' kind, then sets item texts and enabled states. iEnclosedBy is kept for cmnuStart_Click.
    ''' </summary>
    Private Sub cmnuEdit_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmnuEdit.Opening

        Dim sTemp As String
        Dim i As Integer
        Dim NodeTemp As New Node  '  node at cusror, etc.
        Dim nSelectedNodes As Integer


        If bHotCursor_On Then

            'cancel out the hot cursor
            HotCursor(Nothing)
            Node_ClearSelections()
            e.Cancel = True
            Exit Sub

        End If

        NodeTemp.Lat = nMouse_Lat
        NodeTemp.Lon = nMouse_Lon

        'see if we're inside a polygon
        iEnclosedBy = NodeEnclosedBy(NodeTemp)

        nSelectedNodes = Node_CountSelected()

        '  Add node menu
        Dim sNodeKind As String = ""

        ' The selected list's type decides the kind. Sculpt and A/C lists give Sculpt; a closed
        ' flat contour gives Flatten; a closed non-flat contour gives Strip; an open contour gives
        ' Contour. With no selection, Sculpt is offered only outside every polygon or inside a
        ' hole. Elsewhere the kind stays empty and adding at the cursor is disabled.
        If list_Selected IsNot Nothing Then
            If list_Selected.Type = TYPE_SCULPT Or list_Selected.Type = TYPE_AC_CAPTURED Then
                sNodeKind = "Sculpt"
            ElseIf list_Selected.Type = TYPE_CONTOUR And list_Selected.Closed And list_Selected.Flat Then
                sNodeKind = "Flatten"
            ElseIf list_Selected.Type = TYPE_CONTOUR And list_Selected.Closed And Not (list_Selected.Flat) Then
                sNodeKind = "Strip"
            ElseIf list_Selected.Type = TYPE_CONTOUR Then
                sNodeKind = "Contour"
            ElseIf list_Selected.Type = TYPE_BLEND Then
                sNodeKind = "Blend"
            ElseIf list_Selected.Type = TYPE_HOLE Then
                sNodeKind = "Hole"
            ElseIf list_Selected.Type = TYPE_PROFILE Then
                sNodeKind = "Profile"
            End If
        Else
            If iEnclosedBy < 0 OrElse listNodes(iEnclosedBy).Type = TYPE_HOLE Then
                sNodeKind = "Sculpt"
            End If
        End If

        '  Set title
        If bHotCursor_On Then
            If list_Captured Is Nothing Then
                sTemp = "Add New "
            ElseIf list_Captured.Type = TYPE_SCULPT Then
                sTemp = "Replace This Node with a "
            Else
                sTemp = "Co-locate "
            End If
            cmnuAddNodeAtCursor.Text = sTemp + sNodeKind + " node"
        Else
            ' For example, with a sculpt node captured, the hot cursor enabled and a closed flat
            ' contour selected, the texts become "Replace with a Flatten Node at Cursor" and "...
            ' at AC".
            If list_Captured Is Nothing And list_Selected Is Nothing Then
                sTemp = "Add New Sculpt"
            ElseIf list_Captured IsNot Nothing AndAlso list_Captured.Type = TYPE_SCULPT AndAlso bHotCursor_Enabled Then
                sTemp = "Replace with a " + sNodeKind
            Else
                sTemp = "Add New " + sNodeKind
            End If
            cmnuAddNodeAtCursor.Text = sTemp + " Node at Cursor"
            cmnuAddNodeAtAC.Text = sTemp + " Node at AC"
            ' The "(Hot Cursor)" suffix appears only when the hot cursor is enabled and the
            ' selected list is a contour, blend or hole.
            If (bHotCursor_Enabled And (list_Selected IsNot Nothing AndAlso (list_Selected.Type = TYPE_CONTOUR Or list_Selected.Type = TYPE_BLEND Or list_Selected.Type = TYPE_HOLE))) Then _
                cmnuAddNodeAtCursor.Text += " (Hot Cursor)"
        End If

        '  2) If list selection option
        cmnuSelectList.Enabled = (listNodes.Count > 0)

        '  3) Add node at cursor
        cmnuAddNodeAtCursor.Enabled = Not sNodeKind = ""

        '  4) Delete selected
        cmnuDelete.Enabled = nSelectedNodes > 0

        '  5) Select Peer Node
        cmnuSelectPeerNodes.Enabled = (nSelectedNodes = 1)

        '  6) Edit Profile Node
        cmnuEditNode.Enabled = (list_Captured IsNot Nothing) AndAlso (list_Captured.Type <> TYPE_AC_CAPTURED) AndAlso (nSelectedNodes = 1)
        ' The edit box is preloaded with the selected list's shared elevation, in display units
        ' with two decimals.
        If cmnuEditNode.Enabled AndAlso list_Selected IsNot Nothing Then tbContourElev.Text = (list_Selected.AllElev_M / k2M_Elev).ToString("#.00")

        '  7) Contour Flatten
        cmnuContourElev.Enabled = (list_Selected IsNot Nothing) AndAlso list_Selected.Type = TYPE_CONTOUR AndAlso list_Selected.Flat

        '  8) Convert Node
        cmnuConvertToSculpts.Enabled = Node_CountSelected() >= 1

        '  9) Consolidate Selected
        cmnuConsolidateSelectedNodes.Enabled = nSelectedNodes > 1

        '  10) Add node at sim
        cmnuAddNodeAtAC.Enabled = bConnected

        '  11) Move selected to sim
        cmnuMoveNodeToAC.Enabled = bConnected And ((nSelectedNodes = 1) Or (nSelectedNodes = 0 And list_Captured IsNot Nothing))

        '  12) AC to node
        cmnuACtoNode.Enabled = bConnected And nSelectedNodes = 1

        '  13) AC to cursor
        cmnuACtoCursor.Enabled = bConnected

        '  Start new object
        '      back up to an incomplete blend polygon
        If iEnclosedBy < 0 Then
            ' The scan goes back from the newest list and stops at the first blend. An empty blend
            ' is removed through DeleteEmptyLists and i is forced to -1. A blend with nodes leaves
            ' i at its index. For [contour, blend with 4 nodes, sculpt], i stops at 1, so a new
            ' blend is disabled. With no blend at all, the loop ends with i at -1.
            For i = listNodes.Count - 1 To 0 Step -1
                With listNodes(i)
                    If .Type = TYPE_BLEND Then
                        If .Nodes.Count = 0 Then
                            DeleteEmptyLists()
                            i = -1
                        End If
                        Exit For
                    End If
                End With
            Next
        End If

        'New blend
        cmnuStart_Blend.Enabled = (iEnclosedBy < 0) And (i < 0)

        'New hole
        cmnuStart_Hole.Enabled = (iEnclosedBy >= 0) AndAlso list_Selected Is listNodes(iEnclosedBy) _
            AndAlso listNodes(iEnclosedBy).Type = TYPE_CONTOUR AndAlso listNodes(iEnclosedBy).Closed

    End Sub

    Private Sub cmnuSelectList_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles cmnuSelectList.DropDownOpening


        ' This is the same rebuild as the Nodes menu's list picker, but it offers contours only.
        cmnuSelectList_cb.Items.Clear()
        cmnuSelectList_cb.Sorted = True
        cmnuSelectList_cb.Text = ""

        For Each list1 In listNodes
            If list1.Type = TYPE_CONTOUR Then cmnuSelectList_cb.Items.Add(list1.Name)
        Next

        cmnuSelectList_cb.DroppedDown = True

    End Sub

    Private Sub cmnuSelectList_cb_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles cmnuSelectList_cb.SelectedIndexChanged

        Dim pNode As Node

        If cmnuSelectList_cb.SelectedIndex < 0 Then Return

        For Each list1 In listNodes
            If list1.Name.Equals(cmnuSelectList_cb.Text) Then
                For Each pNode In list1.Nodes
                    pNode.Selected = True
                Next
            End If
        Next

        ' The context menu is closed before the redraw so the selection shows uncovered.
        cmnuEdit.Close()
        DrawData()

    End Sub

    '  insert new node at a selected list, or newnode at selectedlist insertion point or new node at first list
    Private Sub cmnuAddNode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles cmnuAddNodeAtAC.Click, cmnuAddNodeAtCursor.Click

        ' list1 is replaced in every branch below. The TYPE_NONE check then catches a list that
        ' came back unusable.
        Dim iIndex As Integer
        Dim list1 As New Nodelist2
        Dim nodeNew As New Node   '  node to insert/replace

        '  get selected data

        If sender Is cmnuAddNodeAtAC Then
            nodeNew.Lat = nSim_Lat
            nodeNew.Lon = nSim_Lon
            nodeNew.Elev_M = nSim_GroundElev_M
        Else
            nodeNew.Lat = nMouse_Lat
            nodeNew.Lon = nMouse_Lon
        End If

        '  insert where? 1) selected list, 2) cursor list, 3) last sculpt, 4) new sculpt at start
        If list_Selected IsNot Nothing Then
            list1 = list_Selected
        ElseIf list_Captured IsNot Nothing Then
            list1 = list_Captured
        Else
            ' The scan from the end picks the newest sculpt list. If none exists, the loop leaves
            ' iIndex at -1 and a new sculpt list is made.
            For iIndex = listNodes.Count - 1 To 0 Step -1
                If listNodes(iIndex).Type = TYPE_SCULPT Then
                    list1 = listNodes(iIndex)
                    Exit For
                End If
            Next
            If iIndex < 0 Then list1 = Nodes_AddNewList(listNodes, TYPE_SCULPT, INVALID_ELEV, False, "", guidTerrain_Current, True)
        End If

        If list1 Is Nothing OrElse list1.Type = TYPE_NONE Then Exit Sub

        AddNode(list1, nodeNew)

        ' AndAlso keeps the question from appearing unless the list is closed, has at least three
        ' nodes and is wound clockwise.
        If list1.Nodes.Count >= 3 AndAlso list1.Closed AndAlso Not PolyWindingIsCCW_LL(list1.Nodes) AndAlso _
                MsgBox("This item is not wound counter-clockwise. Rewind?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            RewindPoly(list1.Nodes)
        End If

        ' Only additions at the cursor arm the hot cursor, which then adds each further node to
        ' list_Selected at the mouse.
        If bHotCursor_Enabled And (sender Is cmnuAddNodeAtCursor) Then HotCursor(New cmnuNodeProcess(AddressOf AddNode_HotCursor))

    End Sub

    Private Sub AddNode_HotCursor()

        Dim nodeNew As New Node

        nodeNew.Lat = nMouse_Lat
        nodeNew.Lon = nMouse_Lon
        AddNode(list_Selected, nodeNew)

    End Sub

    ''' <summary>
    ''' The node's elevation and terrain are set from the target list's type, then the node is
    ''' inserted after the selected node or appended. If the elevation prompt yields INVALID_ELEV on
    ''' a list that needs one, nothing is inserted.
    ''' </summary>
    Private Sub AddNode(ByVal list As Nodelist2, ByVal node As Node)

        Dim iIndex As Integer

        If list Is Nothing Then Exit Sub

        ' Blend nodes carry the default flatten terrain and never an elevation.
        If list.Type = TYPE_BLEND Then
            node.Terrain = guidTerrain_Default
            node.Elev_M = INVALID_ELEV
        Else 'no elevation for blend nodes
            ' Flat lists share one elevation, taken from the selected list or else the captured
            ' one.
            If list.Flat Then
                If list_Selected IsNot Nothing Then
                    node.Elev_M = list_Selected.AllElev_M
                Else
                    node.Elev_M = list_Captured.AllElev_M
                End If
            Else
                node.Terrain = guidTerrain_Current
                ' And binds tighter than Or here, so bNodeElevLater only affects contours.
                ' Profile, sculpt and A/C lists always prompt for an elevation, while holes and
                ' deferred-elevation contours get INVALID_ELEV.
                If list.Type = TYPE_PROFILE Or list.Type = TYPE_SCULPT Or list.Type = TYPE_AC_CAPTURED Or list.Type = TYPE_CONTOUR And Not bNodeElevLater Then
                    ' A node at the A/C offers its ground elevation, others the last one entered.
                    node.Elev_M = InputElev("node", If(node.Elev_M <> INVALID_ELEV, node.Elev_M, nLastSculptElev_M))
                    nLastSculptElev_M = node.Elev_M
                Else
                    node.Elev_M = INVALID_ELEV
                End If
            End If
        End If

        '  add/insert, if elev was selected (blend, object have dummy entries without populating prompts)
        If list.Type = TYPE_BLEND Or list.Type = TYPE_AC_CAPTURED Or node.Elev_M <> INVALID_ELEV Then
            ' With a sculpt node captured, adding to a blend or contour first deletes that sculpt
            ' node, so the add acts as the "Replace" the menu offers.
            If list_Captured IsNot Nothing AndAlso list_Captured.Type <> TYPE_AC_CAPTURED AndAlso list_Captured.Type = TYPE_SCULPT Then
                '  replacing a sculpt node - check where it is

                If list.Type = TYPE_BLEND OrElse list.Type = TYPE_CONTOUR Then Node_Delete(list_Captured, iNode_Captured, False, False)

            End If

            ' With no selected list, the node is appended at the end. An A/C list is redirected to
            ' the newest sculpt list, which is created if none exists. Otherwise the node goes
            ' right after the selected node.
            If list_Selected Is Nothing Then

                'default to add new sculpt type
                For iIndex = listNodes.Count - 1 To 0 Step -1
                    If listNodes(iIndex).Type = TYPE_SCULPT Then
                        Exit For
                    End If
                Next

                ' no current sculpt item for the A/C list - create a new one
                If iIndex < 0 AndAlso list.Type = TYPE_AC_CAPTURED Then
                    list = Nodes_AddNewList(listNodes, TYPE_SCULPT, INVALID_ELEV, False, "", guidTerrain_Current, True)
                    iIndex = listNodes.Count - 1
                End If

                ' The A/C list never receives the node directly. It is redirected to the last
                ' sculpt list.
                If list.Type = TYPE_AC_CAPTURED Then list = listNodes(iIndex)


                iIndex = list.Nodes.Count
            Else
                iIndex = iNode_Selected + 1
            End If

            Node_ClearSelections()
            ' Unlike the move handler, which passes a node index as it is, the insertion index
            ' goes in negated minus one. For example, index 3 becomes -4 and index 0 becomes -1.
            Node_AddInsertUpdate(list, 0 - iIndex - 1, node, False, False)

            RefreshDisplay()

        End If

    End Sub

    Private Sub cmnuMoveNodeToAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles cmnuMoveNodeToAC.Click

        Dim iNode As Integer
        Dim list As Nodelist2


        ' A captured node takes priority over the selected one.
        If list_Captured IsNot Nothing Then
            list = list_Captured
            iNode = iNode_Captured
        Else
            iNode = iNode_Selected
            list = list_Selected
        End If

        If list Is Nothing Then Exit Sub

        ' A copy is moved, so the list keeps its own node for Undo.
        Dim nodeMoved As Node = list.Nodes(iNode).Clone
        ' Only the position changes; every other field comes from the clone. The moved node is
        ' then reselected at the same index.
        nodeMoved.Lat = nSim_Lat
        nodeMoved.Lon = nSim_Lon
        Node_AddInsertUpdate(list, iNode, nodeMoved, False, False)
        Node_SelectSingle(list, iNode, True, True)

        RefreshDisplay()

    End Sub


    Private Sub cmnuACtoCursor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles cmnuACtoCursor.Click, cmnuACtoNode.Click

        Dim nodeTo As Node

        If sender Is cmnuACtoCursor Then
            ' Where the menu was opened
            nodeTo = New Node(nMouse_Lat, nMouse_Lon, INVALID_ELEV)
        ElseIf list_Selected IsNot Nothing Then
            nodeTo = list_Selected.Nodes(iNode_Selected)
        Else
            ' The one selected node, looked for where Node_CountSelected counts it
            nodeTo = listProfile.Nodes.Concat(NodeLists_WithHoles().SelectMany(Function(l) l.Nodes)).FirstOrDefault(Function(n) n IsNot Nothing AndAlso n.Selected)
        End If
        ' No target node means no move, so the aircraft stays put.
        If nodeTo Is Nothing Then Exit Sub

        ' Heading and altitude are kept, as when slewing.
        SetUserACPosn(nodeTo.Lat, nodeTo.Lon, nSim_Hdg, nSim_Alt_M, False, bPauseAfterSlew)

    End Sub

    ''' <summary>
    ''' Starts a new blend, hole or contour and puts its first node at the mouse. Blends are always
    ''' closed, with no elevation and no questions. Holes go into the enclosing polygon's Children,
    ''' are always closed and use Guid.Empty for terrain. Contours ask whether they are closed. If
    ''' any elevation prompt returns INVALID_ELEV, no list is made and nothing changes.
    ''' </summary>
    Private Sub cmnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles cmnuStart_Contour.Click, cmnuStart_Hole.Click, cmnuStart_Blend.Click

        Dim bClosed As Boolean
        Dim nodeTemp As New Node  '  node at cusror, etc.
        Dim list As Nodelist2 = Nothing
        Dim guidTerrain As Guid


        guidTerrain = guidTerrain_Current

        If sender Is cmnuStart_Blend Then
            nodeTemp.Elev_M = INVALID_ELEV
            list = Nodes_AddNewList(listNodes, TYPE_BLEND, INVALID_ELEV, True, "", Guid.Empty, True)
            bClosed = True
        Else
            Dim lParent As List(Of Nodelist2)
            Dim iType As Integer

            If sender Is cmnuStart_Hole Then
                iType = TYPE_HOLE
                lParent = listNodes(iEnclosedBy).Children
                guidTerrain = Guid.Empty
            Else
                iType = TYPE_CONTOUR
                lParent = listNodes
            End If

            If iType = TYPE_HOLE OrElse MsgBox("Is this contour to be closed?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                bClosed = True

            Else
                bClosed = False
            End If

            '  Set all nodes to the same elevation?
            If MsgBox("Are all nodes to have the same elevation?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                nodeTemp.Elev_M = InputElev("contour", INVALID_ELEV)
                If nodeTemp.Elev_M <> INVALID_ELEV Then
                    ' Answering Yes and giving an elevation stores it as the list's shared value,
                    ' and the first node carries the same elevation.
                    list = Nodes_AddNewList(lParent, iType, nodeTemp.Elev_M, bClosed, "", guidTerrain, True)
                End If
            Else
                ' bNodeElevLater is form-wide, and AddNode reads it for later contour nodes.
                ' Answering No here makes later nodes skip the elevation prompt.
                bNodeElevLater = (MsgBox("Enter elevation with each node?", MsgBoxStyle.YesNo) = MsgBoxResult.No)
                If bNodeElevLater Then
                    list = Nodes_AddNewList(lParent, iType, INVALID_ELEV, bClosed, "", guidTerrain, True)
                Else
                    ' Entering the first node's elevation is required. If it comes back as
                    ' INVALID_ELEV, no list is created.
                    nodeTemp.Elev_M = InputElev("this first node", INVALID_ELEV)
                    If nodeTemp.Elev_M <> INVALID_ELEV Then
                        ' The list gets INVALID_ELEV because elevations are per node, not shared.
                        list = Nodes_AddNewList(lParent, iType, INVALID_ELEV, bClosed, "", guidTerrain, True)
                    End If
                End If
            End If
        End If

        If list Is Nothing Then Exit Sub

        ' Closed is set again on the new list, whatever Nodes_AddNewList did with it.
        list.Closed = bClosed

        nodeTemp.Lat = nMouse_Lat
        nodeTemp.Lon = nMouse_Lon
        Node_AddInsertUpdate(list, ADD_NODE, nodeTemp, False, False)
        Node_ClearSelections()
        ' The new list becomes the selection with its first node selected. AddNode therefore
        ' inserts the next node at index 1.
        list_Selected = list
        iNode_Selected = 0
        RefreshDisplay()

        ' With the hot cursor enabled, later clicks keep adding nodes to this list.
        If bHotCursor_Enabled Then HotCursor(New cmnuNodeProcess(AddressOf AddNode_HotCursor))

    End Sub

    Private Sub cmnuSelectPeerNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles cmnuSelectPeerNodes.Click

        Node_SelectAllPeers()
        UpdateDisplay()
        ' Focus returns to the data view, so keys go there after the menu closes.
        pbData.Focus()

    End Sub

    Private Sub ConvertToSculpts_Click(sender As Object, e As EventArgs) Handles cmnuConvertToSculpts.Click


        ' The redraw follows the conversion so the converted nodes show at once.
        ConvertNodesToSculpt()
        RefreshDisplay()

    End Sub

#End Region

End Class
