Imports System.IO
Imports SimStandIn

Public Class SimTests

    ''' <summary>
    ''' Moves the aircraft in the sim, once the program's own last move has settled, and waits
    ''' until the program has read it.
    ''' </summary>
    Private Sub PutAircraft(nLat As Double, nLon As Double)
        ' The 300 ms wait lets the program's own last move settle before the sim position is
        ' written.
        UI.Wait(300)
        Sim.Lat = nLat
        Sim.Lon = nLon
        ' Polls until the program has read the new position to within 1e-7 degrees and the sim's
        ' current ground elevation.
        UI.WaitFor(Function() Math.Abs(nSim_Lat - nLat) < 0.0000001 AndAlso Math.Abs(nSim_Lon - nLon) < 0.0000001 AndAlso nSim_GroundElev_M = Sim.GroundElev_M)
    End Sub

    <Fact>
    Sub AircraftGoesToCursorAndToSelectedNode()
        UI.Run(Sub()
                   Sample.Project()
                   PutAircraft(47.49, -122.31)
                   ' A right-button press at the point sets the cursor position that AC to Cursor
                   ' uses.
                   UI.Mouse(Main.pbData, "Down", MouseButtons.Right, UI.Pixel(47.501, -122.302))
                   Main.cmnuACtoCursor.PerformClick()
                   ' Four decimals are enough here because the cursor position is rounded to a
                   ' whole pixel.
                   Assert.Equal(47.501, Sim.Lat, 4)
                   Assert.Equal(-122.302, Sim.Lon, 4)

                   Dim node As Node = listNodes(0).Nodes(2)
                   UI.Click(node.Lat, node.Lon)
                   Main.cmnuACtoNode.PerformClick()
                   ' Moving to a node sends its exact coordinates, so the check uses 9 decimals.
                   Assert.Equal(node.Lat, Sim.Lat, 9)
                   Assert.Equal(node.Lon, Sim.Lon, 9)

                   ' A move that waits to settle and drifts off its target is sent back there.
                   PutAircraft(47.49, -122.31)
                   SetUserACPosn(47.5, -122.3, 0, 100, True, False)
                   ' The sim is pushed 0.002 degrees off the target. The wait passes only once the
                   ' program has sent the aircraft back to 47.5.
                   Sim.Lat = 47.502
                   UI.WaitFor(Function() Math.Abs(nSim_Lat - 47.5) < 0.0000001)
                   Assert.Equal(47.5, Sim.Lat, 7)
               End Sub)
    End Sub

    <Fact>
    Sub NodeAddedAtAircraftHasItsPositionAndGroundElevation()
        UI.Run(Sub()
                   Sample.Project()
                   Sim.GroundElev_M = 42
                   PutAircraft(47.502, -122.305)
                   ' The ground elevation from the sim is shown with two decimals.
                   Assert.Equal("42.00", Main.tbGroundElev.Text)
                   UI.Answer("OK")
                   Main.cmnuAddNodeAtAC.PerformClick()
                   ' The node is added to the sculpt list, listNodes(1), as its last node.
                   Dim node As Node = listNodes(1).Nodes.Last
                   Assert.Equal(47.502, node.Lat, 7)
                   Assert.Equal(-122.305, node.Lon, 7)
                   Assert.Equal(42, node.Elev_M, 2)
                   ' The sim's ground elevation is set back to 0 after the test.
                   Sim.GroundElev_M = 0
               End Sub)
    End Sub

    <Fact>
    Sub NodeMovesToAircraftAndDisplayRecentresOnIt()
        UI.Run(Sub()
                   Sample.Project()
                   Dim node As Node = listNodes(0).Nodes(0)
                   ' Selects the flatten's first corner, at 47.497, -122.303. This is the node
                   ' that Move Node to AC moves.
                   UI.Click(node.Lat, node.Lon)
                   PutAircraft(47.4985, -122.3015)
                   Main.cmnuMoveNodeToAC.PerformClick()
                   Assert.Equal(47.4985, listNodes(0).Nodes(0).Lat, 7)
                   Assert.Equal(-122.3015, listNodes(0).Nodes(0).Lon, 7)
                   Main.btnUndo.PerformClick()
                   ' Undo returns the corner to 47.497. Redo moves it back to the aircraft.
                   Assert.Equal(47.497, listNodes(0).Nodes(0).Lat, 7)
                   Main.btnRedo.PerformClick()

                   PutAircraft(47.52, -122.28)
                   Main.mnuNodes_Recenter_AC.PerformClick()
                   Assert.Equal(47.52, nLat_Ctr, 6)
                   Assert.Equal(-122.28, nLon_Ctr, 6)
                   ' A new project with the aircraft on screen keeps the view.
                   bNodesChanged = False
                   Main.mnuFiles_New.PerformClick()
                   Assert.InRange(nLat_Ctr, 47.49, 47.53)
               End Sub)
    End Sub

    <Fact>
    Sub AircraftIsRepositionedOverDataWhenLoaded()
        UI.Run(Sub()
                   Sample.Project()
                   Dim sPath As String = Path.Combine(Sample.Folder, "reposition.tsd")
                   Assert.True(NodeList_SaveData(sPath))
                   ' The aircraft is put far from the data, so the check below shows it was moved
                   ' on loading.
                   PutAircraft(10, 10)
                   bPosnACatStartup = True
                   UI.PickRecent(Main.mnuFiles_Open, listProjects_tsd, sPath)
                   bPosnACatStartup = False
                   ' With bPosnACatStartup set, opening the file moves the aircraft to the new
                   ' view centre.
                   Assert.Equal(nLat_Ctr, Sim.Lat, 9)
                   Assert.Equal(nLon_Ctr, Sim.Lon, 9)
                   Assert.Equal(47.5015, nLat_Ctr, 9)
               End Sub)
    End Sub

    <Fact>
    Sub SlewMovesAircraftByTheSpeedInTheHeadingReferenceAndPauses()
        UI.Run(Sub()
                   Sample.Project()
                   Sim.Hdg = 90
                   PutAircraft(47.5, -122.3)
                   Main.rbSlew_Fast.PerformClick()
                   ' With the cardinal heading reference, North raises latitude only, whatever the
                   ' aircraft heading.
                   Main.rbHdgRef_Cardinal.PerformClick()
                   UI.Mouse(Main.btnSlewN, "Down", MouseButtons.Left, Point.Empty)
                   UI.Mouse(Main.btnSlewN, "Up", MouseButtons.Left, Point.Empty)
                   ' At Fast, one press moves the latitude by 30 times the constant used in these
                   ' checks.
                   Assert.Equal(47.5 + 30 * 0.000008998425275576772, Sim.Lat, 9)
                   Assert.Equal(-122.3, Sim.Lon, 9)

                   ' Relative to the aircraft heading (east) North moves east; then paused.
                   If Main.chkNoPauseAfterSlew.Checked Then UI.Raise(Main.chkNoPauseAfterSlew, "Click")
                   Main.rbSlew_Medium.PerformClick()
                   Main.rbHdgRef_AC.PerformClick()
                   PutAircraft(47.5, -122.3)
                   UI.Mouse(Main.btnSlewN, "Down", MouseButtons.Left, Point.Empty)
                   UI.Mouse(Main.btnSlewN, "Up", MouseButtons.Left, Point.Empty)
                   Assert.Equal(47.5, Sim.Lat, 9)
                   ' With the aircraft heading east, North moves east by 3 times the same constant
                   ' at Medium. The constant is divided by cos(latitude), because a degree of
                   ' longitude shrinks away from the equator.
                   Assert.Equal(-122.3 + 3 * 0.000008998425275576772 / Math.Cos(47.5 * Math.PI / 180), Sim.Lon, 9)
                   Assert.True(Sim.Paused)
                   ' The box, the sim heading and the pause are set back for later tests.
                   UI.Raise(Main.chkNoPauseAfterSlew, "Click")
                   Sim.Hdg = 0
                   Sim.Paused = False
               End Sub)
    End Sub

    <Fact>
    Sub AircraftIsDraggedWithTheMouse()
        UI.Run(Sub()
                   Sample.Project()
                   PutAircraft(47.5, -122.305)
                   Dim pt As Point = UI.Pixel(47.5, -122.305)
                   UI.Mouse(Main.pbData, "Down", MouseButtons.Left, pt)
                   UI.Mouse(Main.pbData, "Move", MouseButtons.Left, pt + New Size(10, 0))
                   UI.Mouse(Main.pbData, "Move", MouseButtons.Left, pt + New Size(40, 0))
                   UI.Mouse(Main.pbData, "Up", MouseButtons.Left, pt + New Size(40, 0))
                   ' A 40 px drag to the east moves the aircraft by 40 / nInc_Lon degrees of
                   ' longitude. The latitude is unchanged.
                   Assert.Equal(-122.305 + 40 / nInc_Lon, Sim.Lon, 4)
                   Assert.Equal(47.5, Sim.Lat, 4)
               End Sub)
    End Sub

    <Fact>
    Sub SimConnectPathReportsTheAircraft()
        UI.Run(Sub()
                   Assert.True(Communications_SimConnect.OpenConnection())
                   Try
                       PutAircraft(47.51, -122.29)
                       Assert.True(Communications.bSimConnect)
                   Finally
                       ' The connection is closed in Finally, so it is closed even when an
                       ' assertion fails.
                       Communications.CloseConnection("")
                       UI.WaitFor(Function() Communications.bConnected)
                   End Try
               End Sub)
    End Sub

    <Fact>
    Sub ProfileBlendWalksTheBlendOutlineAndSavesTheProfile()
        UI.Run(Sub()
                   Sample.Project()
                   Dim blend As Nodelist2 = Nodes_AddNewList(listNodes, LineType.Blend, -2500, True, "Blend Outline", Guid.Empty, False)
                   ' A small blend ring with a half-side of 0.0004 is placed around the aircraft's
                   ' position.
                   Sample.AddRing(blend, 47.5, -122.3, 0.0004, -2500)
                   Sim.GroundElev_M = 50
                   PutAircraft(47.5, -122.3)
                   Dim sTsp As String = Path.Combine(Sample.Folder, "blend.tsp")
                   ' The old file is deleted, so its existence afterwards shows the save wrote it.
                   File.Delete(sTsp)
                   Main.mnuNodes.ShowDropDown()
                   Main.mnuNodes.HideDropDown()
                   ' Queues the replies in order: the Profile Blends choice, the save to sTsp, and
                   ' closing the window that follows.
                   UI.Answer("Profile Blends", "Save|" & sTsp, "[close]")
                   Main.mnuNodes_MakeProfile.PerformClick()
                   Sim.GroundElev_M = 0
                   Assert.True(File.Exists(sTsp))
                   Assert.True(listProfile.Nodes.Count >= 4)
                   ' Each profile node takes the sim ground elevation of 50 m, read as the blend
                   ' outline is walked.
                   Assert.All(listProfile.Nodes, Sub(n) Assert.Equal(50, n.Elev_M))
                   For Each corner As Node In blend.Nodes
                       ' Each blend corner must have a profile node within 1e-6 degrees of it.
                       Assert.Contains(listProfile.Nodes, Function(n) Math.Abs(n.Lat - corner.Lat) < 0.000001 And Math.Abs(n.Lon - corner.Lon) < 0.000001)
                   Next
               End Sub)
    End Sub

End Class
