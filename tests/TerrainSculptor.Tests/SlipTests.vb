Imports System.IO

''' <summary>Rules restored where the first commit's lines gave wrong results, grouped by file.</summary>
Public Class SlipTests

    ''' <summary>MainPanel: the export reuses the imported .bgl's folder and name.</summary>
    <Fact>
    Sub ExportAfterImportDefaultsToTheImportedFileAndFolder()
        UI.Run(Sub()
                   Dim sDir As String = Path.Combine(Sample.Folder, "reuse")
                   Directory.CreateDirectory(sDir)
                   Sample.Project()
                   Main.mnuNodes_Triangulate.PerformClick()
                   Assert.True(CompileLWM(Path.Combine(sDir, "field")))
                   UI.Answer("Import File")
                   UI.PickRecent(Main.mnuIE_ImportBGL, listProjects_bgl, Path.Combine(sDir, "field_LWM2.bgl"))
                   listProfile = New Nodelist2 With {.Type = LineType.Profile, .Closed = True}
                   Sample.AddRing(listProfile, 47.5, -122.3, 0.01, 100)
                   Main.mnuNodes_Triangulate.PerformClick()

                   File.Delete(Path.Combine(sDir, "field_LWM2_LWM2.bgl"))
                   UI.Answer("OK", "OK")
                   Main.mnuIE_BGLforFS9.PerformClick()
                   Assert.True(File.Exists(Path.Combine(sDir, "field_LWM2_LWM2.bgl")))
               End Sub)
    End Sub

    ''' <summary>MainPanel: the Options boxes store their values (proximity, breakout, lateral in metres).</summary>
    <Fact>
    Sub OptionBoxesStoreTheirValues()
        UI.Run(Sub()
                   Prefs.SetUnits(False, False)
                   UI.Enter(Main.tbSelectBdr, "7")
                   Main.tbBreakout.Text = "4"
                   UI.Raise(Main.tbBreakout, "LostFocus")
                   Main.tbConsolidate_Lateral.Text = "20"
                   UI.Raise(Main.tbConsolidate_Lateral, "LostFocus")
                   Assert.Equal(7, nSelectBdr)
                   Assert.Equal(4, nMouseBreakout)
                   Assert.Equal(20, nSamePlace_M)
                   nSelectBdr = 5 : nMouseBreakout = 3 : nSamePlace_M = 15
               End Sub)
    End Sub

    ''' <summary>MainPanel: each opening of Options lists every flatten type once, and keeps the default picked.</summary>
    <Fact>
    Sub DefaultFlattenTypeIsListedOnceAndKept()
        UI.Run(Sub()
                   Dim guidWas As Guid = guidTerrain_Default
                   Main.mnuOptions.ShowDropDown()
                   Main.cbDefaultFlatten.SelectedItem = "Concrete_Flatten"
                   Main.mnuOptions.HideDropDown()
                   Main.mnuOptions.ShowDropDown()
                   Main.mnuOptions.HideDropDown()
                   Dim items As List(Of Object) = Main.cbDefaultFlatten.Items.Cast(Of Object).ToList
                   Assert.Equal(items.Distinct.Count, items.Count)
                   Assert.Contains("Concrete_Flatten", items)
                   Assert.Equal(GetTerrainGuid("Concrete_Flatten"), guidTerrain_Default)
                   guidTerrain_Default = guidWas
               End Sub)
    End Sub

    ''' <summary>MainPanel: Change Contour Elevation shows the elevation in the user's units and keeps it.</summary>
    <Fact>
    Sub ContourElevationBoxShowsAndKeepsTheElevation()
        UI.Run(Sub()
                   Sample.Project()
                   Prefs.SetUnits(True, True)
                   Dim flat As Nodelist2 = listNodes(0)
                   Dim pt As Point = UI.Pixel(flat.Nodes(0).Lat, flat.Nodes(0).Lon)
                   UI.Click(flat.Nodes(0).Lat, flat.Nodes(0).Lon)
                   Main.cmnuEdit.Show(Main.pbData, pt)
                   Main.cmnuEdit.Close()
                   Assert.Equal("393.70", Main.tbContourElev.Text)
                   UI.Raise(Main.tbContourElev, "LostFocus")
                   Assert.Equal(120, flat.AllElev_M, 2)
                   Prefs.SetUnits(True, False)
               End Sub)
    End Sub

    ''' <summary>Nodes: the elevation tolerance in Check Elevation Differences is in elevation units.</summary>
    <Fact>
    Sub ElevationDifferencesAreListedWithTheToleranceInElevationUnits()
        UI.Run(Sub()
                   Sample.Project()
                   Prefs.SetUnits(True, True)
                   Prefs.SetUnits(False, False)
                   Dim corner As Node = listNodes(0).Nodes(0)
                   listNodes(1).Nodes.Add(New Node(corner.Lat, corner.Lon, 125))
                   UI.Answer("OK")
                   Main.mnuNodes_ElevDiff.PerformClick()
                   Assert.Contains("more than 0.8 Ft.", UI.Messages.Last)
                   Assert.Contains(listNodes_ElevDiff, Function(n) n.Lat = corner.Lat And n.Lon = corner.Lon)
                   Prefs.SetUnits(True, False)
               End Sub)
    End Sub

    ''' <summary>FS9_Compiler: a triangle crossing LWM cell boundaries is cut into pieces that cover it once.</summary>
    <Fact>
    Sub TriangleAcrossCellBoundariesIsCoveredOnce()
        UI.Run(Sub()
                   Sample.Project()
                   listTriangles.Clear()
                   listPolys.Clear()
                   ' Across the column boundary at -122.3038 and the row boundary at 47.5039
                   listTriangles.Add(New Triangulate.Triangle(New Node(47.499, -122.308, 80), New Node(47.499, -122.299, 80), New Node(47.508, -122.303, 80)))
                   Dim sPath As String = Path.Combine(Sample.Folder, "tri")
                   Assert.True(CompileLWM(sPath))
                   Import.bConsolidate = False
                   UI.Answer("Import File")
                   UI.PickRecent(Main.mnuIE_ImportBGL, listProjects_bgl, sPath & "_LWM3.bgl")
                   Dim nArea As Double = listNodes.Sum(Function(l) Math.Abs(Area(l.Nodes)))
                   Assert.True(listNodes.Count >= 4)
                   Assert.InRange(nArea, 0.0000405 * 0.97, 0.0000405 * 1.03)
               End Sub)
    End Sub

    Private Function Area(nodes As List(Of Node)) As Double
        Return Enumerable.Range(0, nodes.Count).Sum(Function(i) nodes(i).Lon * nodes((i + 1) Mod nodes.Count).Lat - nodes((i + 1) Mod nodes.Count).Lon * nodes(i).Lat) / 2
    End Function

    ''' <summary>Triangulate: a second run without edits gives the same polygons, not twice as many.</summary>
    <Fact>
    Sub TriangulateTwiceGivesTheSamePolygons()
        UI.Run(Sub()
                   Sample.Project()
                   Main.mnuNodes_Triangulate.PerformClick()
                   Dim nPolys As Integer = listPolys.Count
                   Main.mnuNodes_Triangulate.PerformClick()
                   Assert.Equal(1, nPolys)
                   Assert.Equal(nPolys, listPolys.Count)
               End Sub)
    End Sub

    ''' <summary>EditNode: Undo after Edit Node restores the node as it was.</summary>
    <Fact>
    Sub UndoAfterEditNodeRestoresTheNode()
        UI.Run(Sub()
                   Sample.Project()
                   UI.Click(47.506, -122.3)
                   UI.Answer("Save Changes|140|tbElev")
                   Main.cmnuEditNode.PerformClick()
                   Assert.Equal(140, listNodes(1).Nodes(0).Elev_M)
                   Main.btnUndo.PerformClick()
                   Assert.Equal(130, listNodes(1).Nodes(0).Elev_M)
               End Sub)
    End Sub

    ''' <summary>ProgressBar: a bar closed from its own window is no longer open, and the next one opens.</summary>
    <Fact>
    Sub ProgressBarClosedFromItsWindowIsNoLongerOpen()
        UI.Run(Sub()
                   Dim pb As ProgressBar = Global.Terrain_Sculptor.My.MyProject.Forms.ProgressBar
                   pb.NewProgressBar_1(10, "One", "", ProgressBarStyle.Continuous, False)
                   UI.WaitFor(Function() Application.OpenForms.OfType(Of ProgressBar).Any)
                   Application.OpenForms.OfType(Of ProgressBar).Single.Close()
                   Assert.False(pb.IsProgressBarOpen_1)
                   pb.IncProgressBar_1(1)
                   pb.NewProgressBar_1(10, "Two", "", ProgressBarStyle.Continuous, False)
                   UI.WaitFor(Function() Application.OpenForms.OfType(Of ProgressBar).Any)
                   Assert.Equal("Two", Application.OpenForms.OfType(Of ProgressBar).Single.lblInform.Text)
                   pb.CloseProgressBar_1()
               End Sub)
    End Sub

    ''' <summary>ProfileBlend: Abort stops the profile and discards it; ProgressBar: one window a bar.</summary>
    <Fact>
    Sub AbortStopsTheProfileBlend()
        UI.Run(Sub()
                   Sample.Project()
                   Dim blend As Nodelist2 = Nodes_AddNewList(listNodes, LineType.Blend, -2500, True, "Blend Outline", Guid.Empty, False)
                   Sample.AddRing(blend, 47.5, -122.3, 0.004, -2500)
                   ' Triangulate's bar closes within its delay, before its window opens.
                   Main.mnuNodes_Triangulate.PerformClick()
                   Main.mnuNodes.ShowDropDown()
                   Main.mnuNodes.HideDropDown()
                   UI.Answer("Profile Blends", "[close]")
                   Main.mnuNodes_MakeProfile.PerformClick()
                   UI.WaitFor(Function() Application.OpenForms.OfType(Of ProgressBar).Any)
                   Assert.Single(Application.OpenForms.OfType(Of ProgressBar))
                   UI.WaitFor(Function() listProfile.Nodes.Count > 0)
                   UI.Answer("Abort")
                   ' The bar closes and the partial profile is dropped, and the aircraft stops.
                   UI.WaitFor(Function() listProfile.Nodes.Count = 0 AndAlso Not Global.Terrain_Sculptor.My.MyProject.Forms.ProgressBar.IsProgressBarOpen_1)
                   Dim nLat As Double = nSim_Lat
                   UI.Wait(1000)
                   Assert.Equal(0, listProfile.Nodes.Count)
                   Assert.Equal(nLat, nSim_Lat)
               End Sub)
    End Sub

End Class
