''' <summary>Small projects made through the program's own list code, for the tests.</summary>
Module Sample

    Friend ReadOnly Property Folder As String
        Get
            Dim s As String = IO.Path.Combine(IO.Path.GetTempPath, "ts_tests")
            IO.Directory.CreateDirectory(s)
            Return s
        End Get
    End Property

    ''' <summary>
    ''' A new project: a profile square (100 m) around a flat contour (120 m, Grass_Flatten) and a
    ''' sculpt node (130 m), all wound counter-clockwise.
    ''' </summary>
    Friend Sub Project()
        bNodesChanged = False
        bProfileChanged = False
        Main.mnuFiles_New.PerformClick()
        Prefs.SetUnits(True, False)
        listNodes.Clear()
        listProfile = New Nodelist2 With {.Type = LineType.Profile, .Closed = True, .Name = "Profile"}
        AddRing(listProfile, 47.5, -122.3, 0.01, 100)
        Dim flat As Nodelist2 = Nodes_AddNewList(listNodes, LineType.Contour, 120, True, "Flat", GetTerrainGuid("Grass_Flatten"), False)
        AddRing(flat, 47.5, -122.3, 0.003, 120)
        Dim sculpt As Nodelist2 = Nodes_AddNewList(listNodes, LineType.Sculpt, -2500, False, "Sculpt Nodes", Guid.Empty, False)
        sculpt.Nodes.Add(New Node(47.506, -122.3, 130))
        bNodesChanged = False
        Init_DataView(True)
    End Sub

    ''' <summary>A counter-clockwise square of half-side n degrees around lat, lon.</summary>
    Friend Sub AddRing(list As Nodelist2, lat As Double, lon As Double, n As Double, elev As Single)
        For Each c In {(-1, -1), (-1, 1), (1, 1), (1, -1)}
            list.Nodes.Add(New Node(lat + c.Item1 * n, lon + c.Item2 * n, elev) With {.Terrain = list.Terrain})
        Next
    End Sub

End Module
