Imports System.IO

''' <summary>The file jobs under Mono, through the menus and the program's own file code.</summary>
Public Class FileTests

    ''' <summary>
    ''' Save As writes the sample project and shows the non-modal "Data Saved" box. New then Open
    ''' brings back both lists, with the flat's four nodes at 120 m and the first sculpt node at 130
    ''' m.
    ''' </summary>
    <Fact>
    Sub ProjectSavedOpenedAndAppendedGivesTheSameLists()
        UI.Run(Sub()
                   Sample.Project()
                   Dim sPath As String = Path.Combine(Sample.Folder, "project.tsd")
                   File.Delete(sPath)
                   UI.Answer("Save|" & sPath)
                   Main.mnuFiles_SaveAs.PerformClick()
                   Assert.True(File.Exists(sPath))
                   Assert.Contains(Application.OpenForms.Cast(Of Form), Function(f) TypeOf f Is MessageBox_NonModal AndAlso f.Controls(0).Text = "Data Saved")

                   Main.mnuFiles_New.PerformClick()
                   UI.Answer("Open|" & sPath)
                   Main.mnuFiles_Open.PerformClick()
                   Assert.Equal({"Flat", "Sculpt Nodes"}, listNodes.Select(Function(l) l.Name))
                   Assert.Equal(4, listNodes(0).Nodes.Count)
                   Assert.Equal(120, listNodes(0).AllElev_M)
                   Assert.Equal(130, listNodes(1).Nodes(0).Elev_M)

                   UI.Answer("Open|" & sPath)
                   ' Appending the same two-list file must leave three lists, not four, with two
                   ' nodes in the second. So the append merges rather than simply adding both
                   ' lists again.
                   Main.mnuFiles_Append.PerformClick()
                   Assert.Equal(3, listNodes.Count)
                   Assert.Equal(2, listNodes(1).Nodes.Count)
               End Sub)
    End Sub

    ''' <summary>A project in the old binary form opens; one holding other types is refused unread.</summary>
    <Fact>
    Sub OldBinaryProjectOpensAndOtherTypesAreRefused()
        UI.Run(Sub()
                   ' Cleared so that Open does not first ask about unsaved changes; the SBX test
                   ' shows that question being asked when the flag is set.
                   bNodesChanged = False
                   Dim sPath As String = Path.Combine(Sample.Folder, "old.tsd")
                   ' The old form is a BinaryFormatter stream of List(Of NodeList), built here
                   ' directly rather than through the program's save code.
                   Dim old As New NodeList With {.Name = "Old", .Type = LineType.Sculpt}
                   old.Nodes.Add(New Node(47.5, -122.3, 90))
                   Using fs As New FileStream(sPath, FileMode.Create)
                       Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                       bf.Serialize(fs, New List(Of NodeList) From {old})
                   End Using
                   UI.Answer("Open|" & sPath)
                   Main.mnuFiles_Open.PerformClick()
                   ' The single node's 90 m elevation shows the old list was read and converted
                   ' into the lists in use.
                   Assert.Equal(90, listNodes.Single.Nodes.Single.Elev_M)

                   ' A file holding an object of another type. If the formatter built it, Marker's
                   ' OnDeserialization would set bMade, so a False flag afterwards proves the file
                   ' was refused without being deserialized.
                   Using fs As New FileStream(sPath, FileMode.Create)
                       Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                       bf.Serialize(fs, New Marker)
                   End Using
                   ' Two answers are given: the path for the open dialog and OK for the refusal
                   ' message.
                   UI.Answer("Open|" & sPath, "OK")
                   Main.mnuFiles_Open.PerformClick()
                   Assert.Equal("This file does not appear to contain node data.", UI.Messages.Last)
                   Assert.False(Marker.bMade)
               End Sub)
    End Sub

    ''' <summary>
    ''' Marker is serializable only so that the refused file can hold it, and its deserialization
    ''' callback records whether it was ever built.
    ''' </summary>
    <Serializable>
    Public Class Marker : Implements Runtime.Serialization.IDeserializationCallback
        Friend Shared bMade As Boolean
        Sub OnDeserialization(sender As Object) Implements Runtime.Serialization.IDeserializationCallback.OnDeserialization
            bMade = True
        End Sub
    End Class

    <Fact>
    Sub SbxExportsAreImportedBackInBothForms()
        UI.Run(Sub()
                   ' Written and read with a dot for the decimals where the culture uses a comma.
                   Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                   ' de-DE writes decimals with a comma. The export must still write "Lat1=47.497"
                   ' with a dot, and the import must read it back, so the culture is restored in
                   ' the Finally block.
                   Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                   Try
                       ' The same round trip is run for the FS9 and FSX forms of the SBX export.
                       For Each item In {Main.mnuIE_ExportToSBX_FS9, Main.mnuIE_ExportToSBX_FSX}
                           Sample.Project()
                           Main.mnuNodes_Triangulate.PerformClick()
                           Dim sPath As String = Path.Combine(Sample.Folder, item.Name & ".sbx")
                           File.Delete(sPath)
                           UI.Answer("Save|" & sPath)
                           item.PerformClick()
                           Assert.Contains("Lat1=47.497", File.ReadAllLines(sPath))
                           ' A section of a type not imported does not cost the next one its first line.
                           If item Is Main.mnuIE_ExportToSBX_FS9 Then File.WriteAllText(sPath, File.ReadAllText(sPath).Replace("[Poly.1]", "[Poly.0]" & vbCrLf & "Name=Road" & vbCrLf & "Type=Road" & vbCrLf & vbCrLf & "[Poly.1]"))
                           ' Consolidation is off so the flatten comes back as written, not joined
                           ' with its neighbours.
                           Import.bConsolidate = False
                           ' Unsaved changes are not dropped unasked.
                           bNodesChanged = True
                           UI.Answer("No")
                           UI.PickRecent(Main.mnuIE_ImportSBX, listProjects_sbx, sPath)
                           Assert.Equal(2, listNodes.Count)
                           UI.Answer("Yes", "Import File")
                           UI.PickRecent(Main.mnuIE_ImportSBX, listProjects_sbx, sPath)
                           ' The window title carries the imported file's name.
                           Assert.Contains("Import of " & item.Name & ".sbx", Main.Text)
                           Dim flat As Nodelist2 = listNodes.Single(Function(l) l.Type = LineType.Contour And l.Flat)
                           Assert.Equal(120, flat.AllElev_M)
                           Assert.Equal(4, flat.Nodes.Count)
                           Assert.Equal(GetTerrainGuid("Grass_Flatten"), flat.Terrain)
                           Assert.Equal("Flat", flat.Name)
                       Next
                   Finally
                       Threading.Thread.CurrentThread.CurrentCulture = culture
                   End Try

                   ' A file of the main section alone imports nothing, without failing.
                   Dim sMain As String = Path.Combine(Sample.Folder, "main.sbx")
                   ' A file with only the [Main] section and no polygons. The import must finish
                   ' without any message that starts with "[exception]".
                   File.WriteAllText(sMain, "[Main]" & vbCrLf & "NoOfPolys=0" & vbCrLf)
                   bNodesChanged = False
                   UI.Answer("Import File", "[close]")
                   UI.PickRecent(Main.mnuIE_ImportSBX, listProjects_sbx, sMain)
                   Assert.DoesNotContain(UI.Messages, Function(m) m.StartsWith("[exception]"))
               End Sub)
    End Sub

    <Fact>
    Sub LwmWrittenAndImportedGivesTheSameFlattens()
        UI.Run(Sub()
                   Sample.Project()
                   ' A negative, fractional elevation of -12.75 m is set on the flatten before
                   ' triangulating, so the round trip also checks sign and fraction.
                   listNodes(0).AllElev_M = -12.75F
                   Nodes_SetFlattenNodeElev(listNodes(0))
                   Main.mnuNodes_Triangulate.PerformClick()
                   bImport = False
                   ' sFileName_Current supplies the base name of the LWM files, which are written
                   ' in the folder of sPath_BGL_LWM.
                   sFileName_Current = "lwm"
                   sPath_BGL_LWM = Path.Combine(Sample.Folder, "x")
                   File.Delete(Path.Combine(Sample.Folder, "lwm_LWM2.bgl"))
                   ' Two OK answers cover the two messages the FS9 BGL export shows.
                   UI.Answer("OK", "OK")
                   Main.mnuIE_BGLforFS9.PerformClick()
                   Assert.True(File.Exists(Path.Combine(Sample.Folder, "lwm_LWM3.bgl")))

                   Import.bConsolidate = False
                   UI.Answer("Import File")
                   UI.PickRecent(Main.mnuIE_ImportBGL, listProjects_bgl, Path.Combine(Sample.Folder, "lwm_LWM2.bgl"))
                   ' The flatten comes back cut at the LWM column boundary at -122.2998.
                   Assert.Equal(2, listNodes.Count)
                   Assert.All(listNodes, Sub(l) Assert.True(l.Type = LineType.Contour And l.Closed And l.Flat And l.AllElev_M = -12.75))
                   Dim nodes = listNodes.SelectMany(Function(l) l.Nodes)
                   Assert.Equal(47.497, nodes.Min(Function(n) n.Lat), 4)
                   Assert.Equal(47.503, nodes.Max(Function(n) n.Lat), 4)
                   Assert.Equal(-122.303, nodes.Min(Function(n) n.Lon), 3)
                   Assert.Equal(-122.297, nodes.Max(Function(n) n.Lon), 3)
                   ' The shared corners are at the same elevation, so none is listed as differing.
                   Assert.Empty(listNodes_ElevDiff)
               End Sub)
    End Sub

    ''' <summary>Import's consolidation joins two flattens that share a run of corners into one outline.</summary>
    <Fact>
    Sub ImportJoinsFlattensThatShareCorners()
        UI.Run(Sub()
                   ' The text is an SBX file of two FLX flattens at 120 m with six corners each.
                   ' They share the run along longitude -122.297 from 47.5 to 47.503, which is
                   ' four corners.
                   Dim sText As String = "[Main]" & vbCrLf & "NoOfLWCIs=0" & vbCrLf
                   Dim rings = {{(47.5, -122.3), (47.5, -122.297), (47.501, -122.297), (47.502, -122.297), (47.503, -122.297), (47.503, -122.3)},
                                {(47.5, -122.297), (47.5, -122.294), (47.503, -122.294), (47.503, -122.297), (47.502, -122.297), (47.501, -122.297)}}
                   For i As Integer = 0 To 1
                       ' The terrain GUID is written in braces, the "B" format.
                       sText &= vbCrLf & "[Poly." & (i + 1) & "]" & vbCrLf & "Name=Part" & i & vbCrLf & "Type=FLX" & vbCrLf & "Guid=" & GetTerrainGuid("Grass_Flatten").ToString("B") & vbCrLf
                       For j As Integer = 0 To 5
                           ' InvariantCulture keeps a dot in the decimals whatever the thread
                           ' culture is.
                           sText &= String.Format(Globalization.CultureInfo.InvariantCulture, "Lat{0}={1}{3}Lon{0}={2}{3}Alt{0}=120{3}", j + 1, rings(i, j).Item1, rings(i, j).Item2, vbCrLf)
                       Next
                   Next
                   Dim sPath As String = Path.Combine(Sample.Folder, "parts.sbx")
                   File.WriteAllText(sPath, sText)
                   bNodesChanged = False
                   ' Consolidation is turned on for this import only and set back to False after
                   ' it.
                   Import.bConsolidate = True
                   UI.Answer("Import File")
                   UI.PickRecent(Main.mnuIE_ImportSBX, listProjects_sbx, sPath)
                   Import.bConsolidate = False
                   ' The join works like this: 12 corners, minus the 4 shared ones counted twice,
                   ' gives 8 distinct corners. The 2 inner shared corners (47.501 and 47.502) drop
                   ' out, leaving the 6 outer corners.
                   Dim flat As Nodelist2 = listNodes.Single(Function(l) l.Nodes.Count > 0)
                   Assert.Equal(6, flat.Nodes.Count)
                   ' The joined outline must also be wound counter-clockwise in latitude and
                   ' longitude.
                   Assert.True(PolyWindingIsCCW_LL(flat.Nodes))
                   ' Each expected corner must match a node within 0.000001 degrees in both
                   ' coordinates.
                   Assert.All({(47.5, -122.3), (47.5, -122.297), (47.5, -122.294), (47.503, -122.294), (47.503, -122.297), (47.503, -122.3)}, Sub(c) Assert.Contains(flat.Nodes, Function(n) Math.Abs(n.Lat - c.Item1) < 0.000001 AndAlso Math.Abs(n.Lon - c.Item2) < 0.000001))
               End Sub)
    End Sub

    ''' <summary>
    ''' A profile is saved, cleared and then loaded back from the recent list, where it must return
    ''' with four nodes, the first at 100 m.
    ''' </summary>
    <Fact>
    Sub ProfileSavedLoadedAndCleared()
        UI.Run(Sub()
                   Sample.Project()
                   Dim sPath As String = Path.Combine(Sample.Folder, "profile.tsp")
                   File.Delete(sPath)
                   UI.Answer("Save|" & sPath)
                   Main.mnuNodes_SaveProfileAs.PerformClick()
                   Assert.True(File.Exists(sPath))

                   ' The Nodes menu is opened and closed before its item is clicked, as a user
                   ' would do; the same is done before LocateElevDiff.
                   Main.mnuNodes.ShowDropDown()
                   Main.mnuNodes.HideDropDown()
                   Main.mnuNodes_ClearProfile.PerformClick()
                   Assert.Empty(listProfile.Nodes)

                   UI.PickRecent(Main.mnuNodes_LoadProfile, listProjects_tsp, sPath)
                   Assert.Equal(4, listProfile.Nodes.Count)
                   Assert.Equal(100, listProfile.Nodes(0).Elev_M)

                   ' A file that is not a profile is reported, and the profile loaded stays.
                   Dim sText As String = Path.Combine(Sample.Folder, "notes.txt")
                   ' Loading a plain text file must report "Unable to retrieve data." and leave
                   ' the four-node profile already loaded in place.
                   File.WriteAllText(sText, "not a profile")
                   UI.Answer("OK")
                   UI.PickRecent(Main.mnuNodes_LoadProfile, listProjects_tsp, sText)
                   Assert.StartsWith("Unable to retrieve data.", UI.Messages.Last)
                   Assert.Equal(4, listProfile.Nodes.Count)
               End Sub)
    End Sub

    <Fact>
    Sub LocateElevationDifferencesSelectsTheNode()
        UI.Run(Sub()
                   Sample.Project()
                   Dim corner As Node = listNodes(0).Nodes(0)
                   ' A sculpt node is placed on the flat's first corner at 125 m, while the flat
                   ' is at 120 m. This gives one elevation difference at that position.
                   listNodes(1).Nodes.Add(New Node(corner.Lat, corner.Lon, 125))
                   UI.Answer("OK")
                   Main.mnuNodes_ElevDiff.PerformClick()
                   Main.mnuNodes.ShowDropDown()
                   Main.mnuNodes.HideDropDown()
                   Main.mnuNodes_LocateElevDiff.PerformClick()
                   Dim dlg As ElevDiff = Application.OpenForms.OfType(Of ElevDiff).Single
                   ' Selecting the first entry in the dialog must mark as selected a node at the
                   ' same latitude and longitude as the first listed difference.
                   dlg.lbElevDiff.SelectedIndex = 0
                   Assert.Contains(listNodes.SelectMany(Function(l) l.Nodes), Function(n) n.Selected And n.Lat = listNodes_ElevDiff(0).Lat And n.Lon = listNodes_ElevDiff(0).Lon)
                   dlg.Close()
               End Sub)
    End Sub

End Class
