Imports System.Reflection

''' <summary>The map: drawing, and the mouse and keys on it.</summary>
Public Class MapTests

    ''' <summary>
    ''' Runs the map's key handler directly by invoking the protected Control.OnKeyDown on pbData
    ''' through reflection, so the program's KeyDown code sees the key as if it were pressed.
    ''' </summary>
    Private Sub Key(k As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main.pbData, {New KeyEventArgs(k)})
    End Sub

    <Fact>
    Sub DrawDataDrawsEveryKindOfListAndRedrawsWhenRepainted()
        ' This test has no assertion on pixels. It passes if DrawData completes for a hole, a
        ' blend, an open contour and triangles, and if the aircraft box is rebuilt by the repaint.
        UI.Run(Sub()
                   Sample.Project()
                   Dim flat As Nodelist2 = listNodes(0)
                   ' The hole goes into the flatten's Children, not into listNodes. Its half-side
                   ' of 0.001 keeps it inside the flatten's 0.003 ring.
                   Sample.AddRing(Nodes_AddNewList(flat.Children, LineType.Hole, 120, True, "Hole", Guid.Empty, False), 47.5, -122.3, 0.001, 120)
                   ' A closed blend ring with a half-side of 0.008. It lies outside the flatten
                   ' and inside the 0.01 profile square.
                   Sample.AddRing(Nodes_AddNewList(listNodes, LineType.Blend, -2500, True, "Blend", Guid.Empty, False), 47.5, -122.3, 0.008, -2500)
                   ' Closed is False here, so this contour is drawn as an open line rather than a
                   ' ring.
                   Sample.AddRing(Nodes_AddNewList(listNodes, LineType.Contour, -2500, False, "Open", Guid.Empty, False), 47.5, -122.3, 0.005, 110)
                   ' Triangulating first gives DrawData a filled listTriangles to draw.
                   Main.mnuNodes_Triangulate.PerformClick()
                   Assert.NotEmpty(listTriangles)
                   SetUserACPosn(47.5, -122.305, 90, 100, False, False)
                   ' nSim_Lon is negative, so adding 122.305 gives its distance from the target.
                   ' The wait ends once the program has read the new longitude back to within 1e-6
                   ' degrees.
                   UI.WaitFor(Function() Math.Abs(nSim_Lon + 122.305) < 0.000001)
                   ' Emptying rectAC means the next wait can only pass after the repaint has set
                   ' it again.
                   rectAC = Rectangle.Empty
                   Main.pbData.Invalidate()
                   ' Drawn again after the repaint: the aircraft is where the map shows it.
                   UI.WaitFor(Function() rectAC.Contains(UI.Pixel(47.5, -122.305)))
                   ' DrawData is called once with the select-box flag set and once with it clear,
                   ' so both drawing paths run.
                   bSelectBox = True
                   DrawData()
                   bSelectBox = False
                   DrawData()
               End Sub)
    End Sub

    <Fact>
    Sub ClickSelectsDragMovesDeleteRemovesAndUndoRedoFollow()
        UI.Run(Sub()
                   Sample.Project()
                   ' listNodes(1) is the sculpt list from Sample.Project. It holds one node at
                   ' 47.506, -122.3 and 130 m.
                   Dim sculpt As Nodelist2 = listNodes(1)
                   ' A second sculpt node is added at 110 m. After the delete, the remaining
                   ' elevation shows which node went.
                   sculpt.Nodes.Add(New Node(47.494, -122.3, 110))
                   Dim pt As Point = UI.Pixel(47.506, -122.3)
                   UI.Click(47.506, -122.3)
                   Assert.True(sculpt.Nodes(0).Selected)

                   ' Down, two moves and up on the selected node drag it 40 px to the right.
                   ' Screen x grows eastward, so the longitude must rise.
                   UI.Mouse(Main.pbData, "Down", MouseButtons.Left, pt)
                   UI.Mouse(Main.pbData, "Move", MouseButtons.Left, pt + New Size(20, 0))
                   UI.Mouse(Main.pbData, "Move", MouseButtons.Left, pt + New Size(40, 0))
                   UI.Mouse(Main.pbData, "Up", MouseButtons.Left, pt + New Size(40, 0))
                   Assert.True(sculpt.Nodes(0).Lon > -122.3)
                   Main.btnUndo.PerformClick()
                   ' Undo must put the node back to exactly -122.3, to 9 decimals.
                   Assert.Equal(-122.3, sculpt.Nodes(0).Lon, 9)

                   ' The keys reach the map once a click has given it the focus.
                   UI.Click(47.506, -122.3)
                   Assert.True(Main.pbData.Focused)
                   ' Queues the OK for the confirmation that the delete shows.
                   UI.Answer("OK")
                   Key(Keys.Delete)
                   ' Only the 110 m node is left, so the selected 130 m node was the one removed.
                   Assert.Equal(110, sculpt.Nodes.Single.Elev_M)
                   Main.btnUndo.PerformClick()
                   Assert.Equal(130, sculpt.Nodes(0).Elev_M)
                   Main.btnRedo.PerformClick()
                   Assert.Single(sculpt.Nodes)
                   ' Redo of the delete can itself be undone.
                   Main.btnUndo.PerformClick()
                   Assert.Equal(2, sculpt.Nodes.Count)
               End Sub)
    End Sub

    <Fact>
    Sub SelectBoxSelectsWhatLiesInside()
        UI.Run(Sub()
                   Sample.Project()
                   Dim a As Point = UI.Pixel(47.504, -122.304), b As Point = UI.Pixel(47.496, -122.296)
                   UI.Mouse(Main.pbData, "Down", MouseButtons.Left, a)
                   ' A small first move comes before the move to b, so the drag starts just off
                   ' the press point before the box is stretched to its far corner.
                   UI.Mouse(Main.pbData, "Move", MouseButtons.Left, a + New Size(5, 5))
                   UI.Mouse(Main.pbData, "Move", MouseButtons.Left, b)
                   UI.Mouse(Main.pbData, "Up", MouseButtons.Left, b)
                   ' Corners a and b lie 0.004 from the centre, which encloses all four flatten
                   ' corners (half-side 0.003). The sculpt node at 47.506 stays outside.
                   Assert.All(listNodes(0).Nodes, Sub(n) Assert.True(n.Selected))
                   Assert.False(listNodes(1).Nodes(0).Selected)
               End Sub)
    End Sub

    <Fact>
    Sub WheelAndZoomButtonsChangeTheView()
        UI.Run(Sub()
                   Sample.Project()
                   ' nInc_Lon is in pixels per degree of longitude, so zooming in raises it.
                   Dim n As Double = nInc_Lon
                   ' The cursor is placed over the same point as the wheel event, because the
                   ' wheel zoom may use the screen cursor position.
                   Cursor.Position = Main.pbData.PointToScreen(New Point(100, 100))
                   ' A delta of 120 is one wheel notch upward, which is expected to zoom in.
                   UI.Mouse(Main.pbData, "Wheel", MouseButtons.None, New Point(100, 100), 120)
                   Assert.True(nInc_Lon > n)
                   n = nInc_Lon
                   ' The zoom-out button is held down for 300 ms before release, and it must lower
                   ' nInc_Lon.
                   UI.Mouse(Main.btnZoomOut, "Down", MouseButtons.Left, Point.Empty)
                   UI.Wait(300)
                   UI.Mouse(Main.btnZoomOut, "Up", MouseButtons.Left, Point.Empty)
                   Assert.True(nInc_Lon < n)
               End Sub)
    End Sub

    <Fact>
    Sub ScrollBarsMoveTheViewByTheAmountScrolled()
        UI.Run(Sub()
                   Sample.Project()
                   ' Eight zoom-ins make the data wider than the view, so the horizontal scroll
                   ' bar appears.
                   For i As Integer = 1 To 8
                       UI.Mouse(Main.btnZoomIn, "Down", MouseButtons.Left, Point.Empty)
                       UI.Mouse(Main.btnZoomIn, "Up", MouseButtons.Left, Point.Empty)
                   Next
                   Dim sb As HScrollBar = Main.sb_H, n As Double = nLon_Ctr, nValue As Integer = sb.Value
                   Assert.True(sb.Visible)
                   ' The right arrow: one small step right, and the thumb follows.
                   UI.Mouse(sb, "Down", MouseButtons.Left, New Point(sb.Width - 3, sb.Height \ 2))
                   UI.Mouse(sb, "Up", MouseButtons.Left, New Point(sb.Width - 3, sb.Height \ 2))
                   Assert.Equal(nValue + sb.SmallChange, sb.Value)
                   ' Scroll values are in pixels. The centre longitude therefore moves by
                   ' SmallChange / nInc_Lon degrees.
                   Assert.Equal(n + sb.SmallChange / nInc_Lon, nLon_Ctr, 9)
                   ' The track left of the thumb: a large step left.
                   UI.Mouse(sb, "Down", MouseButtons.Left, New Point(sb.Height + 2, sb.Height \ 2))
                   UI.Mouse(sb, "Up", MouseButtons.Left, New Point(sb.Height + 2, sb.Height \ 2))
                   Assert.Equal(n + (sb.Value - nValue) / nInc_Lon, nLon_Ctr, 9)
                   Assert.True(sb.Value < nValue)
                   ' The thumb dragged right: the view follows it as it moves and where it is let go.
                   Dim r As Rectangle = CType(GetType(ScrollBar).GetField("thumb_pos", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(sb), Rectangle)
                   Dim pt As New Point(r.X + r.Width \ 2, sb.Height \ 2)
                   n = nLon_Ctr : nValue = sb.Value
                   UI.Mouse(sb, "Down", MouseButtons.Left, pt)
                   UI.Mouse(sb, "Move", MouseButtons.Left, pt + New Size(30, 0))
                   Assert.True(sb.Value > nValue)
                   ' During the drag, each change in Value moves the view by the same number of
                   ' pixels converted to degrees.
                   Assert.Equal(n + (sb.Value - nValue) / nInc_Lon, nLon_Ctr, 9)
                   UI.Mouse(sb, "Move", MouseButtons.Left, pt + New Size(60, 0))
                   UI.Mouse(sb, "Up", MouseButtons.Left, pt + New Size(60, 0))
                   Assert.Equal(n + (sb.Value - nValue) / nInc_Lon, nLon_Ctr, 9)
               End Sub)
    End Sub

    <Fact>
    Sub PolyTypeChangesTheSelectedFlattenAfterAsking()
        UI.Run(Sub()
                   Sample.Project()
                   Dim flat As Nodelist2 = listNodes(0)
                   ' Clicking the flatten's first corner selects the flatten. The poly-type combo
                   ' then acts on it.
                   UI.Click(flat.Nodes(0).Lat, flat.Nodes(0).Lon)
                   UI.Raise(Main.cbPolyType, "DropDown")
                   Main.cbPolyType.SelectedItem = "Concrete_Flatten"
                   ' Queues the Yes for the question asked when the type changes. The change is
                   ' applied on DropDownClosed.
                   UI.Answer("Yes")
                   UI.Raise(Main.cbPolyType, "DropDownClosed")
                   Assert.Equal(GetTerrainGuid("Concrete_Flatten"), flat.Terrain)
                   ' Both the flatten's Terrain and the current terrain guid must follow the new
                   ' choice.
                   Assert.Equal(GetTerrainGuid("Concrete_Flatten"), guidTerrain_Current)
               End Sub)
    End Sub

End Class
