''' <summary>Node editing, the Nodes menu and the Options that act on nodes.</summary>
Public Class NodeTests

    ''' <summary>
    ''' Returns half the cross product of two edges, with longitude as x and latitude as y. The
    ''' result is positive for a counter-clockwise triangle. For example, (0,0), (1,0), (0,1) gives
    ''' (1·1 − 0·0)/2 = 0.5.
    ''' </summary>
    Private Function Area(tri As Triangulate.Triangle) As Double
        Dim n As List(Of Node) = tri.nodes
        Return ((n(1).Lon - n(0).Lon) * (n(2).Lat - n(0).Lat) - (n(2).Lon - n(0).Lon) * (n(1).Lat - n(0).Lat)) / 2
    End Function

    ''' <summary>Opens and closes the context menu at a position, as its Opening sets the items.</summary>
    Private Sub ContextMenuAt(nLat As Double, nLon As Double)
        ' The right-click selects what is under the cursor. Show then raises Opening, which sets
        ' which items are enabled, and Close hides the menu again. The items can afterwards be run
        ' with PerformClick.
        UI.Click(nLat, nLon, MouseButtons.Right)
        Main.cmnuEdit.Show(Main.pbData, UI.Pixel(nLat, nLon))
        Main.cmnuEdit.Close()
    End Sub

    <Fact>
    Sub TriangulateCoversTheProfileLessTheFlattenWoundCounterClockwise()
        UI.Run(Sub()
                   Sample.Project()
                   Main.mnuNodes_Triangulate.PerformClick()
                   ' The profile is 0.02 degrees square and the flatten is 0.006 degrees square.
                   ' The triangles must cover 0.0004 − 0.000036 = 0.000364 square degrees, which
                   ' is the profile less the hole left by the flatten.
                   Assert.Equal(0.02 * 0.02 - 0.006 * 0.006, listTriangles.Sum(Function(t) Area(t)), 9)
                   ' Every triangle must have a positive signed area, which means it is wound
                   ' counter-clockwise.
                   Assert.All(listTriangles, Sub(t) Assert.True(Area(t) > 0))
                   ' The flatten is also kept as the single polygon in listPolys.
                   Assert.Equal("Flat", listPolys.Single.Name)

                   ' Triangles take a flatten's corners at the flatten's elevation.
                   Sample.Project()
                   listNodes(0).AllElev_M = 125
                   Main.mnuNodes_Triangulate.PerformClick()
                   ' Only triangle corners that match a flatten corner in Lat and Lon are checked.
                   ' Each must carry the 125 m just set on the flatten.
                   Assert.All(listTriangles.SelectMany(Function(t) t.nodes).Where(Function(n) listNodes(0).Nodes.Exists(Function(c) c.Lat = n.Lat AndAlso c.Lon = n.Lon)), Sub(n) Assert.Equal(125, n.Elev_M))
               End Sub)
    End Sub

    <Fact>
    Sub AutoBlendTriangulatesTheBoundsOfTheDataWithoutTheBlend()
        UI.Run(Sub()
                   Sample.Project()
                   Sample.AddRing(Nodes_AddNewList(listNodes, LineType.Blend, -2500, True, "Blend", Guid.Empty, False), 47.5, -122.3, 0.008, -2500)
                   ' The sculpt list is replaced by four nodes whose latitudes run from 47.495 to
                   ' 47.505. That sets the data bounds the auto blend should keep to.
                   listNodes(1).Nodes.Clear()
                   For Each c In {(47.505, -122.301), (47.495, -122.299), (47.501, -122.305), (47.499, -122.295)}
                       listNodes(1).Nodes.Add(New Node(c.Item1, c.Item2, 130))
                   Next
                   Main.mnuNodes_AutoBlend.PerformClick()
                   ' The blend list is gone after the auto blend, and its 0.008 ring must not
                   ' widen the triangulated area.
                   Assert.DoesNotContain(listNodes, Function(l) l.Type = LineType.Blend)
                   Assert.NotEmpty(listTriangles)
                   ' Within the bounds of the data, and none inside the flatten.
                   Assert.All(listTriangles.SelectMany(Function(t) t.nodes), Sub(n) Assert.InRange(n.Lat, 47.495, 47.505))
                   ' Each triangle's centroid must lie outside the flatten. This shows the flatten
                   ' is left as a hole.
                   Assert.All(listTriangles, Sub(t) Assert.False(PtInPoly(New Node(t.nodes.Average(Function(n) n.Lat), t.nodes.Average(Function(n) n.Lon), 0), listNodes(0).Nodes)))
               End Sub)
    End Sub

    <Fact>
    Sub ContextMenuStartsAHoleInsideTheSelectedContourAndAddsNodesAtTheCursor()
        UI.Run(Sub()
                   Sample.Project()
                   Dim flat As Nodelist2 = listNodes(0)
                   UI.Click(flat.Nodes(0).Lat, flat.Nodes(0).Lon)
                   ' The point 47.501, -122.301 lies inside the selected flatten, so Start Hole is
                   ' enabled there.
                   ContextMenuAt(47.501, -122.301)
                   Assert.True(Main.cmnuStart_Hole.Enabled)
                   ' Queues the replies to the three dialogs that Start Hole shows, in order: Yes,
                   ' then 120 entered with OK, then the name Pond entered with OK.
                   UI.Answer("Yes", "OK|120", "OK|Pond")
                   Main.cmnuStart_Hole.PerformClick()
                   Dim hole As Nodelist2 = flat.Children.Single
                   Assert.Equal(LineType.Hole, CType(hole.Type, LineType))
                   Assert.Equal("Pond", hole.Name)
                   Assert.Single(hole.Nodes)
                   ' The hole's single node is the cursor point, inside the flatten ring.
                   Assert.True(PtInPoly(hole.Nodes(0), flat.Nodes))
                   ' Selections are cleared and counted in holes too.
                   Assert.False(hole.Nodes(0).Selected)
                   UI.Click(hole.Nodes(0).Lat, hole.Nodes(0).Lon)
                   ' Node_CountSelected counts nodes in child holes as well, so it gives 1 here.
                   Assert.Equal(1, Node_CountSelected())

                   ' Add Node at Cursor on the sculpt list asks the elevation.
                   UI.Click(47.509, -122.309)
                   Assert.False(hole.Nodes(0).Selected)
                   ContextMenuAt(47.509, -122.309)
                   UI.Answer("OK|140")
                   Main.cmnuAddNodeAtCursor.PerformClick()
                   Dim sculpt As Nodelist2 = listNodes.Single(Function(l) l.Type = LineType.Sculpt)
                   Assert.Equal(2, sculpt.Nodes.Count)
                   ' The latitude is compared to 1e-4 because the cursor position is rounded to a
                   ' whole pixel.
                   Assert.Contains(sculpt.Nodes, Function(n) n.Elev_M = 140 AndAlso Math.Abs(n.Lat - 47.509) < 0.0001)

                   ' Delete takes selected hole nodes (Undo gives them back) and a hole left empty.
                   Sample.AddRing(hole, 47.5, -122.3, 0.002, 120)
                   UI.Click(hole.Nodes(1).Lat, hole.Nodes(1).Lon)
                   ContextMenuAt(hole.Nodes(1).Lat, hole.Nodes(1).Lon)
                   UI.Answer("OK")
                   Main.cmnuDelete.PerformClick()
                   Assert.Equal(4, hole.Nodes.Count)
                   Main.btnUndo.PerformClick()
                   Assert.Equal(5, hole.Nodes.Count)
                   UI.Click(hole.Nodes(1).Lat, hole.Nodes(1).Lon)
                   ContextMenuAt(hole.Nodes(1).Lat, hole.Nodes(1).Lon)
                   ' Select Peer Nodes selects every node in the hole. Deleting them all also
                   ' removes the now empty hole from flat.Children.
                   Main.cmnuSelectPeerNodes.PerformClick()
                   UI.Answer("OK")
                   Main.cmnuDelete.PerformClick()
                   Assert.Empty(flat.Children)

                   ' A contour with a hole, all selected, is kept when its deletion is declined,
                   ' while another list's selected node goes.
                   Sample.AddRing(Nodes_AddNewList(flat.Children, LineType.Hole, 120, True, "Hole", Guid.Empty, False), 47.5, -122.3, 0.002, 120)
                   flat.Nodes.ForEach(Sub(n) n.Selected = True)
                   sculpt.Nodes(1).Selected = True
                   ' The OK confirms the delete. The No declines deleting the fully selected
                   ' contour, which keeps the flatten and its hole, while the selected sculpt node
                   ' is still removed.
                   UI.Answer("OK", "No")
                   Main.cmnuDelete.PerformClick()
                   Assert.Equal(4, flat.Nodes.Count)
                   Assert.Single(flat.Children)
                   Assert.Single(sculpt.Nodes)
               End Sub)
    End Sub

    <Fact>
    Sub NodeAddedToTheListUnderTheCursorWhenNoneIsSelected()
        UI.Run(Sub()
                   Sample.Project()
                   ' A sculpt node's peers selected: no list is selected, and the menu opens.
                   UI.Click(47.506, -122.3)
                   Main.cmnuSelectPeerNodes.PerformClick()
                   ContextMenuAt(47.506, -122.3)
                   Assert.True(Main.cmnuEditNode.Enabled)

                   ' With no sculpt list, a node added on a contour's peers goes into the contour.
                   listNodes.RemoveAt(1)
                   Dim flat As Nodelist2 = listNodes(0)
                   UI.Click(flat.Nodes(0).Lat, flat.Nodes(0).Lon)
                   Main.cmnuSelectPeerNodes.PerformClick()
                   ContextMenuAt(flat.Nodes(1).Lat, flat.Nodes(1).Lon)
                   ' With the sculpt list removed and the flatten's peers selected, the new node
                   ' joins the flatten. It takes 120 m without a question, and no new list is
                   ' made.
                   Main.cmnuAddNodeAtCursor.PerformClick()
                   Assert.Single(listNodes)
                   Assert.Equal(5, flat.Nodes.Count)
                   Assert.Equal(120, flat.Nodes.Last.Elev_M)
               End Sub)
    End Sub

    <Fact>
    Sub SelectedContourNodesConvertToSculptsAndConsolidateIntoOne()
        UI.Run(Sub()
                   Sample.Project()
                   ' The drop-down is shown first so its combo box is ready. Picking Flat in it
                   ' then selects every node of that list.
                   Main.mnuNodes_SelectList.ShowDropDown()
                   Main.mnuNodes_SelectList_cb.SelectedItem = "Flat"
                   Assert.All(listNodes(0).Nodes, Sub(n) Assert.True(n.Selected))
                   ContextMenuAt(47.51, -122.31)
                   ' The four corners share 120 m, so they are merged into one node at that
                   ' elevation without asking.
                   Main.cmnuConsolidateSelectedNodes.PerformClick()
                   Assert.Single(listNodes(0).Nodes)
                   Assert.Equal(120, listNodes(0).Nodes(0).Elev_M)

                   ' Elevations that differ ask for one; Cancel consolidates nothing.
                   Sample.Project()
                   listNodes(0).Nodes(1).Elev_M = 150
                   listNodes(0).Nodes(0).Selected = True
                   listNodes(0).Nodes(1).Selected = True
                   ContextMenuAt(47.51, -122.31)
                   ' Node 1 now has 150 m, so an elevation is asked for. Cancel leaves all four
                   ' corners in place.
                   UI.Answer("Cancel")
                   Main.cmnuConsolidateSelectedNodes.PerformClick()
                   Assert.Equal(4, listNodes(0).Nodes.Count)

                   Sample.Project()
                   ' The point 47.497, -122.303 is the flatten's first corner, at the centre less
                   ' 0.003 on both axes.
                   UI.Click(47.497, -122.303)
                   ContextMenuAt(47.497, -122.303)
                   Main.cmnuConvertToSculpts.PerformClick()
                   Assert.Equal(3, listNodes.Single(Function(l) l.Name = "Flat").Nodes.Count)
                   Assert.Contains(listNodes.Where(Function(l) l.Type = LineType.Sculpt).SelectMany(Function(l) l.Nodes), Function(n) n.Lat = 47.497 AndAlso n.Lon = -122.303)
                   ' The conversion can be undone.
                   Main.btnUndo.PerformClick()
                   ' It takes two Undo presses to put the corner back at the start of the flatten
                   ' and leave the sculpt list with only its own node.
                   Main.btnUndo.PerformClick()
                   Assert.Equal(47.497, listNodes(0).Nodes(0).Lat, 9)
                   Assert.Equal(4, listNodes(0).Nodes.Count)
                   Assert.Single(listNodes(1).Nodes)
               End Sub)
    End Sub

    <Fact>
    Sub FlattenElevationAndDisplayCentreAreSetFromTheNodesMenu()
        UI.Run(Sub()
                   Sample.Project()
                   ' With the second argument True, elevations are shown in feet. With False, as
                   ' in Sample.Project, they are shown in metres.
                   Prefs.SetUnits(True, True)
                   Dim flat As Nodelist2 = listNodes(0)
                   UI.Click(flat.Nodes(0).Lat, flat.Nodes(0).Lon)
                   Main.mnuNodes.ShowDropDown()
                   Main.mnuNodes_AdjustFlattenElev.ShowDropDown()
                   ' Opening the submenu fills the box with the flatten's 120 m shown in feet,
                   ' which is 393.7.
                   Assert.Equal("393.7", CSng(Main.tbAdjustFlattenElev.Text).ToString("0.0"))
                   Main.mnuNodes.HideDropDown()
                   UI.Enter(Main.tbAdjustFlattenElev, "410")
                   ' The 410 typed in feet is stored in metres using the test's factor of
                   ' 0.304801. Every node of the flatten then takes the same value.
                   Assert.Equal(410 * 0.304801, flat.AllElev_M, 3)
                   Assert.All(flat.Nodes, Sub(n) Assert.Equal(flat.AllElev_M, n.Elev_M))

                   ' Enter applies the box, or says what is wrong with it.
                   UI.Answer("OK")
                   UI.Enter(Main.tbRecenter_Lat, "abc")
                   Assert.Equal("Must be a valid latitude or longitude", UI.Messages.Last)
                   UI.Enter(Main.tbRecenter_Lat, "47.6")
                   Assert.Equal(47.6, nLat_Ctr, 6)
                   Main.mnuNodes_ShowAllData.PerformClick()
                   ' Show All Data re-centres on the data, which is centred at 47.5.
                   Assert.InRange(nLat_Ctr, 47.49, 47.51)
               End Sub)
    End Sub

    <Fact>
    Sub PreferencesSetTheElevationUnitsAndThePositionFormat()
        UI.Run(Sub()
                   Sample.Project()
                   Using p As New Preferences
                       ' Metres is checked and then feet, so the handler runs for a real change.
                       ' Feet is left in effect.
                       p.rbUnits_Elev_M.Checked = True
                       p.rbUnits_Elev_Ft.Checked = True
                   End Using
                   ' Node_TooltipText formats the elevation by the current unit: 393.7 Ft. or
                   ' 120.00 M.
                   Assert.Contains("393.7 Ft.", Node_TooltipText(listNodes(0), 0))
                   Prefs.SetUnits(True, False)
                   Assert.Contains("120.00 M.", Node_TooltipText(listNodes(0), 0))

                   ' Radians are shown, and read back by Edit Node.
                   Using p As New Preferences
                       p.rbFormat_Posn_R.Checked = True
                   End Using
                   Cursor.Position = Main.pbData.PointToScreen(UI.Pixel(47.5, -122.3))
                   Main.CursorPos()
                   ' In radians, 47.5° is about 0.8290 and −122.3° is about −2.1345.
                   Assert.Matches("^Cursor Pos'n: 0\.8290\d+ -2\.1345\d+$", Main.lblCursor.Text)
                   UI.Click(47.506, -122.3)
                   ContextMenuAt(47.506, -122.3)
                   UI.Answer("Save Changes")
                   Main.cmnuEditNode.PerformClick()
                   ' Re-Center holds a position in radians to a valid latitude.
                   UI.Answer("OK")
                   ' In radians, 47.5 lies outside the valid latitude range, so it is rejected and
                   ' the centre stays near 47.5 degrees.
                   UI.Enter(Main.tbRecenter_Lat, "47.5")
                   Assert.Equal("Must be a valid latitude or longitude", UI.Messages.Last)
                   Assert.InRange(nLat_Ctr, 47.49, 47.51)
                   ' Puts the position format back to degrees.
                   sUnits_Posn = "D"
                   Assert.Equal(47.506, listNodes(1).Nodes(0).Lat, 6)
                   Assert.Equal(-122.3, listNodes(1).Nodes(0).Lon, 6)
               End Sub)
    End Sub

    ''' <summary>The rules the node jobs rest on.</summary>
    <Fact>
    Sub EnclosureWindingAndTypeChangeRules()
        UI.Run(Sub()
                   Sample.Project()
                   Dim flat As Nodelist2 = listNodes(0)
                   ' Inside, outside, and the list that encloses a point.
                   Assert.True(PtInPoly(New Node(47.5, -122.3, 0), flat.Nodes))
                   Assert.False(PtInPoly(New Node(47.504, -122.3, 0), flat.Nodes))
                   Assert.Equal(0, NodeEnclosedBy(New Node(47.5, -122.3, 0)))
                   ' NodeEnclosedBy gives the index of the enclosing list in listNodes, here 0 for
                   ' the flatten, and −1 when no list encloses the point.
                   Assert.Equal(-1, NodeEnclosedBy(New Node(47.52, -122.3, 0)))

                   ' A clockwise ring is found and rewound.
                   Assert.True(PolyWindingIsCCW_LL(flat.Nodes))
                   ' Reversing the corners makes the ring clockwise. RewindPoly must then restore
                   ' counter-clockwise order.
                   flat.Nodes.Reverse()
                   Assert.False(PolyWindingIsCCW_LL(flat.Nodes))
                   RewindPoly(flat.Nodes)
                   Assert.True(PolyWindingIsCCW_LL(flat.Nodes))

                   ' A flatten changes as a whole; sculpt nodes change only where selected; "No"
                   ' changes nothing.
                   Dim iConcrete As Integer = Main.cbPolyType.Items.IndexOf("Concrete_Flatten")
                   ' After a No, ChangeNodeType leaves the flatten's terrain as Grass_Flatten.
                   UI.Answer("No")
                   ChangeNodeType(flat, 0, Main.cbPolyType, iConcrete)
                   Assert.Equal(GetTerrainGuid("Grass_Flatten"), flat.Terrain)
                   Dim sculpt As Nodelist2 = listNodes(1)
                   sculpt.Nodes.Add(New Node(47.494, -122.3, 110))
                   sculpt.Nodes(1).Selected = True
                   UI.Answer("Yes")
                   ChangeNodeType(sculpt, 1, Main.cbPolyType, iConcrete)
                   ' On the sculpt list only the selected node 1 takes the new terrain. Node 0
                   ' keeps its own.
                   Assert.Equal(GetTerrainGuid("Concrete_Flatten"), sculpt.Nodes(1).Terrain)
                   Assert.NotEqual(GetTerrainGuid("Concrete_Flatten"), sculpt.Nodes(0).Terrain)
               End Sub)
    End Sub

End Class
