' Handles the map panel's interaction: node context-menu commands (consolidate, edit, contour
' elevation), deletion from the menu or the Delete key, Ctrl+Z/Ctrl+Y, an elevation prompt, manual
' slewing of the simulator aircraft, and scroll, zoom, pan, hover, click, drag and select-box
' handling. Screen pixels and map coordinates are converted through nLat_Orig/nLon_Orig (the
' view's top-left) and nInc_Lat/nInc_Lon (pixels per degree). MouseDown hit-tests and sets
' list_Captured/iNode_Captured and clears bDrag/bSlew. MouseMove turns a press into a slew, node
' drag or select box once the pointer passes a breakout distance. MouseUp commits that action and
' resets all three flags. The slew and zoom buttons start and stop tmrSlew and tmrZoom, while
' SlewAC and ZoomByTime each carry out one step.
#Region " Imports "


Imports Ionic.Zip
Imports FSUIPC

#End Region ' Imports

Partial Public Class MainPanel
    Inherits Form

#Region " cmnuNode Subs "

    Private Delegate Sub cmnuNodeProcess()

    ''' <summary>
    ''' Merges the selected nodes into one. The first pass checks that every selected node lies in a
    ''' single list and records their elevation range. The second pass folds the selected nodes into
    ''' one cloned node, moving it to each next selected position and deleting the previous one.
    ''' </summary>
    Private Sub cmnuConsolidateSelectedNodes_Click(sender As Object, e As EventArgs) Handles _
     cmnuConsolidateSelectedNodes.Click
        Dim listFlatten As Nodelist2 = Nothing
        Dim listNonFlatten As Nodelist2 = Nothing
        Dim i1, i2, index1 As Integer
        Dim consNode_List As Nodelist2 = Nothing
        Dim consNode As Node = Nothing
        Dim nElev, nElev_Min, nElev_Max As Single

        Dim bOK As Boolean = True
        ' Starting at the opposite extremes lets the first selected node set both the minimum and
        ' the maximum.
        nElev_Min = Single.MaxValue
        nElev_Max = Single.MinValue
        For Each list As Nodelist2 In listNodes
            For Each n As Node In list.Nodes
                If n.Selected Then
                    If n.Elev_M > nElev_Max Then nElev_Max = n.Elev_M
                    If n.Elev_M < nElev_Min Then nElev_Min = n.Elev_M
                    If list.Type = Nodelist2.Type_Enum.eFlatten Then
                        ' A list is accepted only if none has been chosen yet or it is the one
                        ' already chosen, and only while no list of the other kind is held. For
                        ' example, selected nodes in one flatten and one blend make the blend fail
                        ' this test, so bOK turns False.
                        If (listFlatten Is Nothing OrElse list Is listFlatten) AndAlso listNonFlatten Is Nothing _
                            Then listFlatten = list : GoTo Loop1
                    Else
                        If (listNonFlatten Is Nothing OrElse list Is listNonFlatten) AndAlso listFlatten Is Nothing _
                            Then listNonFlatten = list : GoTo Loop1
                    End If
                    bOK = False
                    GoTo Exit_Sub
                End If
Loop1:
            Next n
            If Not bOK Then Exit For
        Next list
Exit_Sub:
        If bOK Then
            ' Averaging applies only when the selection lies in a flatten. With nothing selected,
            ' the spread below is negative, so there is no prompt, and the loop that follows finds
            ' nothing.
            If listNonFlatten Is Nothing Then
                ' elevations
                nElev = CSng((nElev_Min + nElev_Max) / 2 / k2M_Elev)
                ' If the spread is within nSameElev_M, OrElse skips the prompt and keeps the
                ' midpoint. Otherwise the midpoint is offered as the default, and TryParse writes
                ' the user's value into nElev.
                If nElev_Max - nElev_Min <= nSameElev_M OrElse Single.TryParse(InputBox("These nodes differ significantly in elevation.  You may specify a new elevation (in " & _
                        sUnits_Elev & _
                        "), leave it at the system-calculated average or cancel", "Terrain Sculptor", nElev.ToString("0.##")), _
                        nElev) Then
                    ' Converts the display-unit value back to metres. This happens both for the
                    ' untouched midpoint and for a typed value.
                    nElev *= k2M_Elev
                Else
                    ' Cancelled, or not a number: nothing is consolidated.
                    Exit Sub
                End If
            End If

            ' consolidate
            For i1 = 0 To listNodes.Count - 1
                ' i2 runs downwards, so index1 always points to a position already visited: higher
                ' in the same list, or in an earlier list. Deleting it therefore never shifts the
                ' lower nodes still to be visited.
                For i2 = listNodes(i1).Nodes.Count - 1 To 0 Step -1
                    If listNodes(i1).Nodes(i2).Selected Then
                        ' The first selected node met becomes the running consolidated node. A
                        ' clone is kept, together with the list and index it came from.
                        If consNode Is Nothing Then
                            consNode = listNodes(i1).Nodes(i2).Clone
                            consNode_List = listNodes(i1)
                            index1 = i2
                        ElseIf consNode_List.Type = listNodes(i1).Type Then
                            TweakNode(consNode, listNodes(i1).Nodes(i2))
                            If consNode_List.Type = Nodelist2.Type_Enum.eFlatten Then consNode.Elev_M = nElev
                            Node_AddInsertUpdate(listNodes(i1), i2, consNode, False, False)
                            Node_Delete(consNode_List, index1, False, False)
                            consNode_List = listNodes(i1)
                            index1 = i2
                        Else
                            ' When list types differ, a selected flatten node is dropped outright.
                            ' Otherwise the held copy is removed, and if it came from a flatten,
                            ' the current node is cloned as the new running node.
                            If listNodes(i1).Type = Nodelist2.Type_Enum.eFlatten Then
                                ' delete node in flattens - so it cannot propagate over the rest
                                Node_Delete(listNodes(i1), i2, False, False)
                            Else
                                Node_Delete(consNode_List, index1, False, False)
                                If consNode_List.Type = Nodelist2.Type_Enum.eFlatten Then consNode = listNodes(i1).Nodes(i2).Clone
                            End If
                        End If
                    End If
                Next i2
            Next i1
            ' The display is redrawn once, after all merges and deletions.
            RefreshDisplay()

        Else : MsgBox("You have selected nodes in two or more flattens, blends, holes or sculpt arrays. These" _
         & " nodes cannot be consolidated.")
        End If
    End Sub

    ''' <summary>
    ''' Edits the node captured by the last mouse press if there is one, and otherwise the selected
    ''' node. After EditNode.Open returns, the terrain combo is set to that node's terrain.
    ''' </summary>
    Private Sub cmnuEditNode_Click(sender As Object, e As EventArgs) Handles _
     cmnuEditNode.Click
        Dim list As Nodelist2
        Dim index As Integer
        If list_Captured IsNot Nothing Then
            list = list_Captured
            index = iNode_Captured
        Else
            index = iNode_Selected
            list = list_Selected
        End If
        If list Is Nothing Then Exit Sub
        EditNode.Open(list, index)
        cbPolyType.Text = GetTerrainName(list.Nodes(index).Terrain)
        EnableControls()
        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' The value is typed in display units and converted to metres through k2M_Elev, then applied
    ''' to every node of the selected list. Text that does not parse is ignored without a message.
    ''' </summary>
    Private Sub tbContourElev_LostFocus(sender As Object, e As EventArgs) Handles tbContourElev.LostFocus
        Dim nElev As Single
        If list_Selected IsNot Nothing AndAlso Single.TryParse(tbContourElev.Text, nElev) Then
            list_Selected.AllElev_M = CSng(nElev * k2M_Elev)
            Nodes_SetFlattenNodeElev(list_Selected)
            cmnuEdit.Close()
            NodeChanged(list_Selected)
        End If
    End Sub

#End Region ' cmnuNode Subs

#Region " Link to Keyboard Shortcuts "

    ''' <summary>
    ''' Delete runs the same handler as the context menu. The Ctrl test uses the high bit (32768) of
    ''' GetKeyState, which is set while the key is down. Undo and redo share btnUndo_Click and are
    ''' told apart by the sender passed in.
    ''' </summary>
    Private Sub DeleteKey_KeyDown(sender As Object, e As KeyEventArgs) Handles pbData.KeyDown
        If e.KeyCode = Keys.Delete Then
            cmnuDelete_Click(Nothing, Nothing)
            Exit Sub
        End If
        If (GetKeyState(Keys.ControlKey) And 32768) Then
            If e.KeyCode = Keys.Z Then
                btnUndo_Click(btnUndo, Nothing)
            ElseIf e.KeyCode = Keys.Y Then
                btnUndo_Click(btnRedo, Nothing)
            End If

        End If
    End Sub

#End Region ' Link to Keyboard Shortcuts

#Region " Delete Data "

    ''' <summary>
    ''' HotCursor(Nothing) is called before anything else. Confirmation is skipped when
    ''' bSuppressQueries is set, and nothing is deleted unless ChkSelectedOnScreen agrees.
    ''' </summary>
    Private Sub cmnuDelete_Click(sender As Object, e As EventArgs) Handles cmnuDelete.Click
        HotCursor(Nothing)
        If Not bSuppressQueries AndAlso MsgBox( _
         "Please confirm selected node(s)/object(s) are to be deleted.", MsgBoxStyle.OkCancel) _
         <> MsgBoxResult.Ok Then Exit Sub
        If Not ChkSelectedOnScreen() Then Exit Sub

        Dim i1, i2, i3, i4 As Integer
        For i1 = 0 To listNodes.Count - 1
        ' The inner loop stops at the first unselected node. So i2 reaches Count only when every
        ' node is selected, which is also the case for a list with no nodes.
        For i2 = 0 To listNodes(i1).Nodes.Count - 1
                If Not listNodes(i1).Nodes(i2).Selected Then Exit For
            Next i2
            If i2 >= listNodes(i1).Nodes.Count Then
                ' A fully selected list without children is deleted as a whole with no further
                ' question. One with children is deleted only after a Yes.
                If listNodes(i1).Children.Count = 0 OrElse MsgBox( _
                    "You have selected all nodes of an entity that has ""children"".  If " & _
                    "you proceed, the ""children"" will also be deleted.  Delete this entity?", _
                    MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then DeleteNodeList(listNodes(i1))
            Else
                ' Removes every selected node from all lists, holes included, and the profile.
                ' Descending indices keep the remaining positions valid during deletion. A list
                ' with children, all selected, is left to its own question above.
                For Each list As Nodelist2 In NodeLists_WithHoles().Reverse
                    If list.Children.Count > 0 AndAlso list.Nodes.All(Function(n) n.Selected) Then Continue For
                    i3 = list.Nodes.Count - 1
                    Do While i3 >= 0
                        If list.Nodes(i3).Selected Then Node_Delete(list, i3, False, False)
                        i3 -= 1
                    Loop
                    ' The profile's selected nodes are removed in the same pass, also from highest
                    ' index down.
                    For i4 = listProfile.Nodes.Count - 1 To 0 Step -1
                        If listProfile.Nodes(i4).Selected Then Node_Delete(listProfile, i4, False, False)
                    Next i4
                Next list
            End If
        Next i1
        ' Once all deletions are done, lists left empty are removed and the data bounds
        ' recomputed, and only then is the view redrawn and the controls enabled.
        DeleteEmptyLists()
        GetDataBounds()
        RefreshDisplay()
        EnableControls()
    End Sub


    Private Function SelectedNodeOffScreen(ByRef list As List(Of Node), ByVal iNode As Integer, ByRef oPass As Object) _
     As Integer
    ' Returns 1 if the selected node is off the screen, 0 if not.
        If list(iNode).Selected Then
            ' Edges count as off screen: latitude at or above nLat_Orig or at or below
            ' nLat_Bottom, and longitude at or below nLon_Orig or at or above nLon_Right. For
            ' example, with nLat_Orig at 50, a selected node at latitude 50 returns 1.
            If list(iNode).Lat >= nLat_Orig OrElse list(iNode).Lat <= nLat_Bottom _
                OrElse list(iNode).Lon <= nLon_Orig OrElse list(iNode).Lon >= nLon_Right Then Return 1
        End If
        Return 0
    End Function

#End Region ' Delete Data

#Region " InputElev() "

    ''' <summary>
    ''' Prompts for an elevation in display units and returns it in metres. For example, with
    ''' nInitElev 30.48 and k2M_Elev 2, the prompt is prefilled with "15.24".
    ''' </summary>
    Private Function InputElev(ByVal sType As String, ByVal nInitElev As Single) As Single
        Dim nElev As Single
        Dim s, sValue As String

        s = "Please enter/edit the elevation of this " & sType & " (" & sUnits_Elev & ")"
        sValue = ""
        ' INVALID_ELEV means "no elevation": the prompt then starts empty, and INVALID_ELEV is
        ' also returned on Cancel.
        If nInitElev <> INVALID_ELEV Then sValue = (nInitElev / k2M_Elev).ToString("0.00")
        Do
            Try
                ' InputBox returns "" on Cancel or an empty OK, which ends the loop with
                ' INVALID_ELEV. s serves as both prompt and reply.
                s = InputBox(s, , sValue)
                ' Single.Parse throws on text that is not a number. The Catch then replaces the
                ' prompt with an error message and the loop asks again, still offering the
                ' original sValue as the default.
                If s <> "" Then nElev = CSng(Single.Parse(s) * k2M_Elev)
                Exit Do
            Catch ex As Exception
                s = "Must enter a valid number or Cancel. Please enter the elevation of this " & _
                    sType & " (" & sUnits_Elev & ")"
            End Try
        Loop
        If s <> "" Then Return nElev Else Return INVALID_ELEV
    End Function

#End Region ' InputElev()

#Region " AC Slew Control "

    '**********************
    ' Manual Slew Controls
    '**********************

    Private Sub rbSlew_Mode_click(sender As Object, e As EventArgs) Handles rbHdgRef_Cardinal.Click _
     , rbHdgRef_AC.Click
         ' Both buttons raise Click, but only the one now checked acts. bSlewMode_Hdg becomes True
         ' when slewing is relative to the aircraft's heading, and False for cardinal directions.
         If CType(sender, RadioButton).Checked Then bSlewMode_Hdg = (sender Is rbHdgRef_AC)
    End Sub


    Private Sub rbSlewSpeed_CheckedChanged(sender As Object, e As EventArgs) Handles rbSlew_Medium.CheckedChanged _
     , rbSlew_Nudge.CheckedChanged, rbSlew_Slow.CheckedChanged, rbSlew_Fast.CheckedChanged
         ' Whichever speed button is checked sets the step distance in metres. If none of fast,
         ' medium or slow is checked, the nudge step is used.
         If rbSlew_Fast.Checked Then
            nSlewDistInc_M = SLEW_FAST_M
         ElseIf rbSlew_Medium.Checked Then
             nSlewDistInc_M = SLEW_MEDIUM_M
         ElseIf rbSlew_Slow.Checked Then
             nSlewDistInc_M = SLEW_SLOW_M
         Else : nSlewDistInc_M = SLEW_NUDGE_M
        End If
    End Sub


    Private Sub btnSlew_MouseDown(sender As Object, e As EventArgs) Handles btnSlewN.MouseDown _
     , btnSlewS.MouseDown, btnSlewW.MouseDown, btnSlewE.MouseDown
        ' The pressed button is stored so that SlewAC can read the direction from it. One step is
        ' taken at once rather than waiting for the timer.
        btnMouseOver = CType(sender, Button)
        tmrSlew.Enabled = True
        SlewAC(sender, Nothing)
    End Sub

    ''' <summary>
    ''' With sender Nothing, dLat and dLon stay 0 and the interval is 500 ms, so the current
    ''' position is sent again. Otherwise one step of nSlewDistInc_M is taken and the interval is
    ''' 100 ms.
    ''' </summary>
    Private Sub SlewAC(ByVal sender As Object, e As EventArgs)
        Dim nInterval As Integer
        Dim nDist_Deg, nHdg, dLat, dLon As Double
        If sender Is Nothing Then
            nInterval = 500
        Else
            nInterval = 100
            nDist_Deg = nSlewDistInc_M * M2DEG

            ' Set heading relative to cardinal or aircraft
            If bSlewMode_Hdg Then nHdg = nSim_Hdg Else nHdg = 0
            ' Each direction adds a clockwise offset to the base heading, and north adds nothing.
            ' For example, with the aircraft heading at 350 and east pressed, the heading becomes
            ' 80.
            If btnMouseOver Is btnSlewE Then nHdg = (nHdg + 90) Mod 360
            If btnMouseOver Is btnSlewS Then nHdg = (nHdg + 180) Mod 360
            If btnMouseOver Is btnSlewW Then nHdg = (nHdg + 270) Mod 360

            ' calc changed coords
            dLat = nDist_Deg * Math.Cos(nHdg * DTR)
            ' The longitude step is divided by the cosine of the latitude so that the ground
            ' distance matches the latitude step. At latitude 60 it is doubled.
            dLon = nDist_Deg * Math.Sin(nHdg * DTR) _
             / Math.Cos(nSim_Lat * DTR)

            ' A step that would reach a pole is dropped, while longitude wraps around. For
            ' example, 179.9 plus 0.2 gives 180.1, and subtracting 360 turns it into -179.9.
            If nSim_Lat + dLat >= 90 Or nSim_Lat + dLat <= -90 Then dLat = 0
            If nSim_Lon + dLon >= 180 Then dLon -= 360
            If nSim_Lon + dLon <= -180 Then dLon += 360
        End If

        SetUserACPosn(nSim_Lat + dLat, nSim_Lon + dLon, nSim_Hdg, nSim_Alt_M, False, bPauseAfterSlew)

        ' The timer restarts with the interval chosen above, so after the first step, later steps
        ' use 100 ms.
        tmrSlew.Enabled = True
        tmrSlew.Interval = nInterval
        tmrSlew.Start()
    End Sub

    Private Sub btnSlew_MouseUp(sender As Object, e As EventArgs) Handles btnSlewN.MouseCaptureChanged _
     , btnSlewS.MouseCaptureChanged, btnSlewW.MouseCaptureChanged, btnSlewE.MouseCaptureChanged _
     , btnSlewN.MouseUp, btnSlewS.MouseUp, btnSlewW.MouseUp, btnSlewE.MouseUp
        ' Losing mouse capture stops slewing just as a release does. The aircraft is always
        ' unpaused at the end.
        tmrSlew.Stop()
        tmrSlew.Enabled = False
        btnMouseOver = Nothing
        PauseUserAC(-1)  ' unpause simulator
    End Sub

    Private Sub chkPauseAfterSlew_Click(sender As Object, e As EventArgs) Handles _
     chkNoPauseAfterSlew.Click
        ' The checkbox means "no pause", so its state is inverted. Turning pausing on pauses the
        ' aircraft at once through PauseUserAC(1).
        bPauseAfterSlew = Not chkNoPauseAfterSlew.Checked
        If bPauseAfterSlew Then PauseUserAC(1)
    End Sub


#End Region ' AC Slew Control

#Region " Scroll, Zoom and Navigation "

    Private Sub sbScroll(sender As Object, se As ScrollEventArgs) Handles _
     sb_H.Scroll, sb_V.Scroll
        ' Scroll units become degrees through nInc_Lon and nInc_Lat. Vertical is subtracted
        ' because latitude falls as the bar moves down. The step is taken from the value the view
        ' was last placed at, kept in the bar's Tag: under Mono OldValue is -1, and while the
        ' thumb is dragged the bar already holds the new value.
        Dim nInc As Integer = se.NewValue - CInt(CType(sender, ScrollBar).Tag)  ' new value - old value
        ' A bar whose Tag is still Nothing converts to 0 under CInt, so the first scroll is
        ' measured from 0. For example, with NewValue 150, Tag 100 and nInc_Lon 200, the centre
        ' longitude moves by 0.25.
        CType(sender, ScrollBar).Tag = se.NewValue
        If nInc = 0 Then Exit Sub
        If sender Is sb_H Then nLon_Ctr += nInc / nInc_Lon _
            Else nLat_Ctr -= nInc / nInc_Lat
        CalcScalingFactors(1, False)
        CursorPos()
        RefreshDisplay()
    End Sub


    ''' <summary>
    ''' The counter is reset before the first call, so the immediate step is a large 0.5 and the
    ''' timed steps that follow are 0.01.
    ''' </summary>
    Private Sub btnZoom_MouseDown(sender As Object, e As EventArgs) Handles btnZoomIn.MouseDown _
     , btnZoomOut.MouseDown
        btnMouseOver = CType(sender, Button)
        tmrZoom.Interval = 200
        tmrZoom.Start()
        nTimedZoomCount = 0
        ZoomByTime(Nothing, Nothing)
    End Sub

    Private Sub ZoomByTime(sender As Object, e As EventArgs)
        ' At most ten steps are taken per press: one of 0.5 and then up to nine of 0.01. After
        ' that the timer stops even if the button is still held.
        If nTimedZoomCount < 10 Then
            nTimedZoomCount += 1
            Zoom(btnMouseOver Is btnZoomIn, CSng(IIf(nTimedZoomCount > 1, 0.01, 0.5F)))
        Else
            tmrZoom.Stop()
        End If
    End Sub

    Private Sub btnZoom_MouseUp(sender As Object, e As EventArgs) Handles btnZoomIn.MouseCaptureChanged _
     , btnZoomOut.MouseCaptureChanged, btnZoomIn.MouseUp, btnZoomOut.MouseUp, btnZoomIn.MouseLeave _
     , btnZoomOut.MouseLeave
        ' Releasing, losing capture or leaving the button all stop zooming.
        tmrZoom.Stop()
    End Sub


    Private Sub pbData_MouseWheel(sender As Object, e As MouseEventArgs) Handles pbData.MouseWheel
        Dim p As Point = Me.PointToClient(System.Windows.Forms.Control.MousePosition)
        ' The pointer is tested in form client coordinates against the two zoom buttons and the
        ' map, so the wheel is ignored anywhere else on the form.
        If New Rectangle(btnZoomIn.Location, btnZoomIn.Size).Contains(p) _
         Or New Rectangle(btnZoomOut.Location, btnZoomOut.Size).Contains(p) _
         Or New Rectangle(pbData.Location, pbData.Size).Contains(p) Then Zoom_MouseWheel(e.Delta)
    End Sub

    Private Sub Zoom_MouseWheel(ByVal eDelta As Integer)
        Dim s As Single = 0.5
        ' The test is equality, so only Alt on its own gives the finer 0.05 step. Alt together
        ' with another modifier keeps 0.5.
        If (Control.ModifierKeys = Keys.Alt) Then s /= 10
        If eDelta > 0 Then Zoom(True, s) Else Zoom(False, s)
    End Sub

    Private Sub Zoom(ByVal bZoomIn As Boolean, ByVal nChange As Single)
        ' After the zoom, the enabled state, the cursor label and the area label are refreshed
        ' before the redraw, because they depend on the new scale.
        DisplayData.Zoom(bZoomIn, nChange)
        EnableControls()
        CursorPos()
        DisplayArea()
        RefreshDisplay()
    End Sub


#End Region ' Scroll, Zoom and Navigation

#Region " Mouse Click Events - Select Node etc "

    Private Sub CapturedNode(ByRef list As Nodelist2, ByRef iNode As Integer)
    ' In the wildest of circumstances, e.g. AC over nodes on separate lists, node could be selected from an 
    '     underlying node, e.g. profile under profile.

        Dim nAC_Hdg, nAC_Dist, nSelectMargin_Deg As Double
        ' Is AC within margin, return AC in list
        nSelectMargin_Deg = nSelectBdr / nInc_Y
        list = Nothing
        iNode = -1
        CalcDistAndHeading(nSim_Lat, nSim_Lon, nMouse_Lat, nMouse_Lon, nAC_Dist, nAC_Hdg, False)
        If nAC_Dist <= nSelectMargin_Deg Then list = listAC_Captured

        ' Otherwise is a node within margin?
        If list Is Nothing Then
            Dim i As Integer
            ' bFwdBck flips on every hit-testing mouse press, so repeated clicks on overlapping
            ' profile and entity nodes alternate which is found first. Hovering calls this as well
            ' but does not flip it.
            If bFwdBck Then
                ' Scan profile nodes first then all nodes
                If listProfile.Nodes.Count > 0 Then
                    ' There are profile nodes - check just these first
                    list = listProfile
                    FindSelectedNodeInList(list, iNode, nSelectMargin_Deg)
                End If
                If iNode < 0 Then
                    ' if no profile nodes or nothing selected, continue search
                    For i = 0 To listNodes.Count - 1
                        list = listNodes(i)
                        If FindSelectedNodeInList(list, iNode, nSelectMargin_Deg) Then Exit For
                    Next i
                End If
            Else
                ' Scan all nodes first
                For i = 0 To listNodes.Count - 1
                    list = listNodes(i)
                    If FindSelectedNodeInList(list, iNode, nSelectMargin_Deg) Then Exit For
                Next i
                If iNode < 0 And listProfile.Nodes.Count > 0 Then
                    ' if nothing is selected, check profile
                    list = listProfile
                    FindSelectedNodeInList(list, iNode, nSelectMargin_Deg)
                End If
            End If
            ' This keeps list Nothing whenever no node was found, so a caller sees either a node,
            ' the aircraft with iNode -1, or nothing.
            If iNode < 0 Then list = Nothing

        End If

    End Sub


    ''' <summary>
    ''' Searches the list's nodes from last to first and stops at the first one within nSelectDist.
    ''' If none is close enough, each child list is searched the same way, and a hit there replaces
    ''' the ByRef list with that child.
    ''' </summary>
    Private Function FindSelectedNodeInList(ByRef list As Nodelist2, ByRef iNode As Integer, _
     ByVal nSelectDist As Double) As Boolean
        Dim nNode_Hdg, nNode_Dist As Double
        If list IsNot Nothing Then
            iNode = list.Nodes.Count - 1
            Do While iNode >= 0
                CalcDistAndHeading(list.Nodes(iNode).Lat, list.Nodes(iNode).Lon, _
                           nMouse_Lat, nMouse_Lon, nNode_Dist, nNode_Hdg, False)
                If nNode_Dist <= nSelectDist Then Exit Do
                iNode -= 1
            Loop
            ' Else check children
            If nNode_Dist > nSelectDist Then
                Dim c As Integer
                For c = list.Children.Count - 1 To 0 Step -1
                    iNode = list.Children(c).Nodes.Count - 1
                    Do While iNode >= 0
                        CalcDistAndHeading(list.Children(c).Nodes(iNode).Lat, list.Children(c).Nodes(iNode).Lon, _
                                   nMouse_Lat, nMouse_Lon, nNode_Dist, nNode_Hdg, False)
                        If nNode_Dist <= nSelectDist Then Exit Do
                        iNode -= 1
                    Loop
                    If nNode_Dist <= nSelectDist Then
                        list = list.Children(c)
                        Exit For
                    End If
                Next c
            End If
        Else
            iNode = -1
        End If
        Return iNode >= 0
    End Function

    Private Sub pbData_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) _
     Handles pbData.MouseDown

        Dim bCtrlDn, bShiftDn, bHotCursor As Boolean
        Dim list1 As Nodelist2 = Nothing
        Dim iNode1 As Integer = -1

        nMouse_X = e.X : nMouse_Y = e.Y
        ' Delete, Ctrl+Z and Ctrl+Y reach the map's KeyDown once it holds the focus.
        pbData.Focus()

        Select Case e.Button
            ' A right click with a selection keeps the selected node as its target, so the context
            ' menu acts on it. A left click always hit-tests.
            Case MouseButtons.Left, MouseButtons.Right

                ' Get key statuses, current coords, and what the nearest node is
                bCtrlDn = GetKeyState(Keys.ControlKey) And 32768
                bShiftDn = GetKeyState(Keys.ShiftKey) And 32768
                bHotCursor = pHotCursor IsNot Nothing
                nCaptured_Mouse_X = e.X : nCaptured_Mouse_Y = e.Y
                ' The pixel position is turned into map coordinates, with latitude falling as y
                ' grows. For example, with nLat_Orig 51, nInc_Lat 1000 and e.Y 500, the latitude
                ' is 50.5.
                nMouse_Lat = nLat_Orig - e.Y / nInc_Lat
                nMouse_Lon = nLon_Orig + e.X / nInc_Lon

                If list_Selected Is Nothing Or e.Button = MouseButtons.Left Then
                    CapturedNode(list1, iNode1)
                    bFwdBck = Not bFwdBck
                Else
                    list1 = list_Selected
                    iNode1 = iNode_Selected
                End If

                If list1 IsNot Nothing Then
                    ' Node captured (or else AC)
                    Dim nLat, nLon As Double
                    If list1 Is listAC_Captured Then
                        nLat = nSim_Lat : nLon = nSim_Lon
                    ElseIf list1 Is listProfile Then
                        nLat = listProfile.Nodes(iNode1).Lat
                        nLon = listProfile.Nodes(iNode1).Lon
                    Else
                        nLat = list1.Nodes(iNode1).Lat
                        nLon = list1.Nodes(iNode1).Lon
                    End If
                    ' Stores the gap between the click and the captured point's own pixel, which
                    ' MouseMove later subtracts so the point keeps the grab offset. For example,
                    ' with the node at x 200 and a click at 203, the offset is 3.
                    nCaptured_MouseOffset_X = e.X - CInt((nLon - nLon_Orig) * nInc_Lon)
                    nCaptured_MouseOffset_Y = e.Y - CInt((nLat_Orig - nLat) * nInc_Lat)
                    list_Captured = list1
                    iNode_Captured = iNode1

                    If bHotCursor_On = False Then
                        ' Node select routine
                        If e.Button = MouseButtons.Left And (bCtrlDn = False _
                         Or list1 Is listAC_Captured) Then Node_ClearSelections()
                        If list1 IsNot listAC_Captured Then
                            If bShiftDn Then
                                Node_SelectRange()
                            ElseIf e.Button = MouseButtons.Left Then
                                Node_SelectToggle(list1, iNode1, bCtrlDn = False)
                            End If
                            ' iLastSelected follows the clicked node only while that node ends up
                            ' selected.
                            If list1.Nodes(iNode1).Selected Then iLastSelected = iNode1 Else iLastSelected = -1
                        End If
                        ' The terrain combo follows a plain click only, and never a profile node.
                        ' It shows the last selected node's terrain, or else the list's own
                        ' terrain.
                        If bCtrlDn = False And bShiftDn = False AndAlso list1 IsNot listProfile Then
                            If iLastSelected >= 0 AndAlso iLastSelected < list1.Nodes.Count Then
                                cbPolyType.Text = GetTerrainName(list1.Nodes(iLastSelected).Terrain)
                            Else : cbPolyType.Text = GetTerrainName(list1.Terrain)
                            End If
                        End If
                    Else
                        If e.Button = MouseButtons.Left AndAlso list1 Is list_Selected _
                         Then MsgBox("A node already exists here")
                    End If
                Else
                    ' A left click on empty map clears the selection unless Ctrl is held or a hot
                    ' cursor is set. The capture is always cleared.
                    If e.Button = MouseButtons.Left And bCtrlDn = False And bHotCursor = False Then _
                     Node_ClearSelections()
                    list_Captured = Nothing
                    iNode_Captured = -1
                End If

                ' Slew and drag start over on each press and only become True in MouseMove after
                ' the breakout distance is passed.
                bDrag = False
                bSlew = False
                ' A set hot cursor takes a left click unless the click captured the selected list,
                ' and the ordinary display update is skipped in that case.
                If pHotCursor IsNot Nothing And e.Button = MouseButtons.Left And list1 IsNot list_Selected Then
                    pHotCursor.Invoke()
                Else
                    UpdateDisplay()
                    EnableControls()
                End If

        End Select

    End Sub

    Private Sub pbData_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) _
     Handles pbData.MouseMove
        Dim iNode As Integer
        Dim listHit As Nodelist2 = Nothing
        Dim iNode_Previous As Integer
        Dim list_Previous As Nodelist2 = Nothing
        Dim nLat, nLon As Double

        CursorPos()

        ' With no button held, the pointer is hit-tested for hovering. Hovering over the aircraft
        ' is ignored.
        If e.Button = MouseButtons.None Then

            'Show selected node in tooltip
            nMouse_Lat = nLat_Orig - e.Y / nInc_Lat
            nMouse_Lon = nLon_Orig + e.X / nInc_Lon

            ' Remove MouseOver from screen
            CapturedNode(listHit, iNode)
            If listHit IsNot listAC_Captured Then
                ' When the hovered target changes, the new one is stored, the previous one is
                ' redrawn, and the tooltip is deactivated so that its text is rebuilt below.
                If iNode <> iNode_MouseOver OrElse listHit IsNot list_MouseOver Then
                    list_Previous = list_MouseOver
                    iNode_Previous = iNode_MouseOver
                    list_MouseOver = listHit
                    iNode_MouseOver = iNode
                    tt.Active = False
                    If list_Previous IsNot Nothing Then DisplayData.UpdateDisplay(list_Previous, iNode_Previous)
                End If

                ' Now display
                If list_MouseOver IsNot Nothing Then
                    If bTooltips AndAlso tt.Active = False Then
                        tt.SetToolTip(pbData, Node_TooltipText(list_MouseOver, iNode_MouseOver))
                        If tt.Active = False Then tt.Active = True
                        ' Shown at once: the pointer is already inside the map, so no new
                        ' MouseEnter starts the tip's own delay.
                        tt.Show(tt.GetToolTip(pbData), pbData, e.X + 12, e.Y + 12, tt.AutoPopDelay)
                    End If
                    DisplayData.UpdateDisplay(list_MouseOver, iNode_MouseOver)
                Else
                    If tt.Active Then DisplayData.UpdateDisplay(list_Previous, iNode_Previous)
                    tt.Active = False
                End If
            End If

        Else

            Select Case e.Button

                Case MouseButtons.Left

                    ' is this captured AC, node drag or select box
                    nMouse_X = e.X : nMouse_Y = e.Y
                    ' The grab offset is removed and the result clamped to valid latitude and
                    ' longitude. For example, with offset 3, e.X 303 and nInc_Lon 100, the
                    ' longitude is nLon_Orig plus 3.
                    nLat = Math.Max(-90, Math.Min(90, (nCaptured_MouseOffset_Y - e.Y) / nInc_Lat + nLat_Orig))
                    nLon = Math.Max(-180, Math.Min(180, (e.X - nCaptured_MouseOffset_X) / nInc_Lon + nLon_Orig))
                    If bSlew Then
                        Communications.SetUserACPosn(nLat, nLon, nSim_Hdg, nSim_Alt_M, False, True)
                    ElseIf bDrag Then
                        list_Captured.Nodes(iNode_Captured).Lat = nLat
                        list_Captured.Nodes(iNode_Captured).Lon = nLon
                        NodeChanged(list_Captured)
                        RefreshDisplay()

                    Else
                        If list_Captured Is Nothing Then
                            ' A select box is drawn whenever the press point was not exactly (0,
                            ' 0). Holding Ctrl is passed on as the flag to Node_SelectInSelectBox.
                            bSelectBox = nCaptured_Mouse_X <> 0 OrElse nCaptured_Mouse_Y <> 0
                            If bSelectBox Then Node_SelectInSelectBox(GetKeyState(Keys.ControlKey) And 32768)
                            UpdateDisplay()
                        Else
                            ' Nothing moves until the pointer has travelled nMouseBreakout pixels
                            ' on either axis. A node drag then starts only when exactly one node
                            ' is selected.
                            If Math.Abs(e.X - nCaptured_Mouse_X) >= nMouseBreakout OrElse Math.Abs( _
                             e.Y - nCaptured_Mouse_Y) >= nMouseBreakout Then
                                If list_Captured Is listAC_Captured Then 'AC pole captured
                                    bSlew = True
                                Else
                                    nodeDrag_Lat = list_Captured.Nodes(iNode_Captured).Lat
                                    nodeDrag_Lon = list_Captured.Nodes(iNode_Captured).Lon
                                    bDrag = Node_CountSelected() = 1
                                End If
                            End If
                        End If
                    End If

                Case MouseButtons.Middle
                    ' The centre moves against the pointer, so the map follows the hand. For
                    ' example, moving 50 px right with nInc_Lon 100 lowers the centre longitude by
                    ' 0.5.
                    nLon_Ctr = nLon_Ctr - (e.X - nMouse_X) / nInc_Lon
                    nLat_Ctr = nLat_Ctr + (e.Y - nMouse_Y) / nInc_Lat
                    nMouse_X = e.X : nMouse_Y = e.Y
                    CalcScalingFactors(1, True)
                    RefreshDisplay()

                Case Else
                    UpdateDisplay()

            End Select

        End If

    End Sub

    Friend Sub DisplayArea()
        Dim nWidth, nLength As Double
        Dim s As String
        ' The map's pixel size divided by pixels per degree gives degrees, which are multiplied by
        ' 60. When k2M_Dist is 1, the values are scaled by the fixed factor and labelled km, and
        ' otherwise nm.
        nWidth = pbData.ClientSize.Width / nInc_Lat * 60
        nLength = pbData.ClientSize.Height / nInc_Lat * 60
        If k2M_Dist = 1 Then
            nWidth *= 1.8521764164376766
            nLength *= 1.8521764164376766
            s = " km."
        Else : s = " nm."
        End If
        lblDisplayedArea.Text = "Displayed area: " & nWidth.ToString("0.00") & s & " x " & _
            nLength.ToString("0.00") & s
        ' The label is placed at the map's bottom-right corner, inset by the font height and by
        ' whichever scroll bars are visible.
        lblDisplayedArea.Location = New Point(pbData.Location.X + pbData.Width - Me.FontHeight - _
            lblDisplayedArea.Width - CInt(IIf(sb_V.Visible, sb_V.Width, 0)), pbData.Location.Y _
            + pbData.Height - (Me.FontHeight * 3 \ 2) - CInt(IIf(sb_H.Visible, sb_H.Height, 0)))
    End Sub

    Friend Sub CursorPos()
        Dim p As Point

        ' The Win32 cursor position, in screen coordinates, is converted to form client
        ' coordinates and then offset by the map's location to give map pixels, which are turned
        ' into latitude and longitude.
        GetCursorPos(p)
        If p = ptCursor Then Exit Sub

        ScreenToClient(Me.Handle, p)
        p.X -= (pbData.Location.X + Me.ClientRectangle.X)
        p.Y -= (pbData.Location.Y + Me.ClientRectangle.Y)
        lblCursor.Text = "Cursor Pos'n: " & FormatPos(nLat_Orig - p.Y / nInc_Lat, sUnits_Posn, True _
            ) & " " & FormatPos(nLon_Orig + p.X / nInc_Lon, sUnits_Posn, False)
        lblCursor.Location = New Point(lblCursor.Location.X, pbData.Location.Y + pbData.Height _
            - (Me.FontHeight * 3 \ 2) - CInt(IIf(sb_H.Visible, sb_H.Height, 0)))
        ptCursor = p        ' remember last position
    End Sub

#End Region ' Mouse Click Events - Select Node etc

#Region " MouseUp event "

    Private Sub Process_MouseUp(sender As Object, e As MouseEventArgs) Handles pbData.MouseUp
        If e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Right Then
            ' Releasing the left or right button ends whichever action MouseMove started. A slew
            ' unpauses the aircraft, and a select box runs one final selection pass.
            If bSlew Then
                PauseUserAC(-1)
            ElseIf bSelectBox Then
                Node_SelectInSelectBox(GetKeyState(Keys.ControlKey) And 32768)
            ElseIf bDrag Then
            ' Select Node, then drag until right or left mouse-up
                Dim n As Node
                ' The dragged position is cloned, the node is restored to its pre-drag
                ' coordinates, and the clone is then applied through Node_AddInsertUpdate. The
                ' move therefore goes through the same update path as other node edits.
                n = list_Selected.Nodes(iNode_Selected).Clone
                list_Selected.Nodes(iNode_Selected).Lat = nodeDrag_Lat
                list_Selected.Nodes(iNode_Selected).Lon = nodeDrag_Lon
                Node_AddInsertUpdate(list_Selected, iNode_Selected, n, False, False)
                ' A profile edit sets bProfileChanged, and any other edit sets bNodesChanged.
                If list_Selected.Type = Nodelist2.Type_Enum.eProfile Then bProfileChanged = True Else bNodesChanged = True
            End If
            ' All three flags are cleared for every left or right release, so the next press
            ' starts from idle.
            bSlew = False
            bDrag = False
            bSelectBox = False
            EnableControls()
            UpdateDisplay()
        End If
    End Sub

#End Region ' MouseUp event

#Region " New Segment trigger "

    Private Sub mnu_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles mnu.ItemClicked
    End Sub

#End Region ' New Segment trigger

End Class
