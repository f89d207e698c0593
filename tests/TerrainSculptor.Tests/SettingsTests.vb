''' <summary>
''' Checks that settings survive in TS.ini. Values set in memory appear in the file after UI.Start,
''' and a UTF-8 file that has a byte-order mark is written back in UTF-8. ReadIniFile then restores
''' each value after the globals have been changed. A second test saves a one-list project and
''' checks that passing its path to UI.Start loads it and puts its name in the window title.
''' </summary>
Public Class SettingsTests

    <Fact>
    Sub SettingsAreWrittenOnCloseAndReadAtStart()
        UI.Run(Sub()
                   Prefs.SetUnits(True, False)
                   bTooltips = False
                   nSelectBdr = 9
                   nSlewDistInc_M = SLEW_FAST_M
                   listProjects_tsd = New List(Of String) From {"/a/one.tsd", "/b/two.tsd"}
                   Main.Bounds = New Rectangle(20, 30, 900, 600)
                   UI.Start()
                   Assert.Contains("Units - Elevation=M.", IO.File.ReadAllLines(Application.StartupPath & "/TS.ini"))
                   ' A TS.ini in UTF-8 with its mark is written back in UTF-8.
                   IO.File.WriteAllText(Application.StartupPath & "/TS.ini", "Show Tooltips=False", Text.Encoding.UTF8)
                   UI.Start()
                   ' The first three bytes must be EF BB BF, which is the UTF-8 byte-order mark.
                   Assert.Equal({&HEF, &HBB, &HBF}, IO.File.ReadAllBytes(Application.StartupPath & "/TS.ini").Take(3).Select(Function(b) CInt(b)))

                   ' What a new process holds before reading TS.ini
                   Prefs.SetUnits(True, True)
                   bTooltips = True
                   nSelectBdr = 5
                   nSlewDistInc_M = 1
                   listProjects_tsd.Clear()
                   Main.rectForm = Nothing
                   ReadIniFile()

                   Assert.Equal("M.", sUnits_Elev)
                   Assert.Equal(1.0, k2M_Elev)
                   Assert.False(bTooltips)
                   Assert.Equal(9, nSelectBdr)
                   Assert.Equal(SLEW_FAST_M, nSlewDistInc_M)
                   Assert.Equal({"/a/one.tsd", "/b/two.tsd"}, listProjects_tsd)
                   Assert.Equal(New Rectangle(20, 30, 900, 600), Main.rectForm)
               End Sub)
    End Sub

    <Fact>
    Sub ProjectNamedOnCommandLineOpensAtStart()
        UI.Run(Sub()
                   Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath, "ts_cmdline.tsd")
                   listNodes.Clear()
                   Dim list As Nodelist2 = Nodes_AddNewList(listNodes, LineType.Sculpt, -2500, False, "Hill", Guid.Empty, False)
                   list.Nodes.Add(New Node(47.5, -122.3, 100))
                   Assert.True(NodeList_SaveData(sPath))
                   ' The list is cleared after saving, so only the load at start can bring Hill
                   ' back.
                   listNodes.Clear()

                   UI.Start(sPath)
                   Assert.Equal("Hill", listNodes.Single.Name)
                   Assert.Equal(100, listNodes(0).Nodes.Single.Elev_M)
                   Assert.Contains("ts_cmdline", Main.Text)
               End Sub)
    End Sub

End Class
