Imports System.IO

''' <summary>
''' The CVX export, checked by reading its BGL back through the import and comparing the flatten
''' with the sample's. A second check covers making shapes when no shp2vec path is set.
''' </summary>
Public Class CvxTests

    <Fact>
    Sub CvxFileWrittenThenImportedGivesBackTheFlattens()
        UI.Run(Sub()
                   Sample.Project()
                   Main.mnuNodes_Triangulate.PerformClick()
                   Dim nPolys As Integer = listPolys.Count + listTriangles.Count
                   Assert.True(listTriangles.Count > 0)
                   ' The path is set to shp2vec.exe in the test program's startup folder.
                   ' MakeShapesWithoutShp2VecTellsTheUserAndFails shows that an empty path makes
                   ' shape making fail.
                   sPath_Shp2Vec_Man = Path.Combine(Application.StartupPath, "shp2vec.exe")
                   Dim sBgl As String = Path.Combine(Sample.Folder, "area.bgl")
                   ' Both possible outputs are deleted first, so the File.Exists checks pass only
                   ' for files this run writes.
                   File.Delete(Path.Combine(Sample.Folder, "area_CVX.bgl"))
                   File.Delete(sBgl)
                   UI.Answer("Save|" & sBgl)
                   Main.mnuIE_CVXforFSX.PerformClick()
                   ' The user names area.bgl, but the file checked is area_CVX.bgl, written beside
                   ' it with the suffix added.
                   Assert.True(File.Exists(Path.Combine(Sample.Folder, "area_CVX.bgl")))
                   ' Save of an opened project still writes the project, not the export.
                   Dim sProject As String = Path.Combine(Sample.Folder, "area.tsd")
                   ' The project is saved and reopened first, so a later Save has a project path
                   ' to go back to.
                   Assert.True(NodeList_SaveData(sProject))
                   UI.PickRecent(Main.mnuFiles_Open, listProjects_tsd, sProject)
                   Sample.AddRing(listProfile, 47.5, -122.3, 0.01, 100)
                   Main.mnuNodes_Triangulate.PerformClick()
                   UI.Answer("Save|" & sBgl)
                   Main.mnuIE_CVXforFSX.PerformClick()
                   ' The chosen BGL is deleted before Save. If Save wrote the export path, the
                   ' file would reappear, and the last file loaded would no longer be the .tsd.
                   File.Delete(sBgl)
                   Main.mnuFiles_Save.PerformClick()
                   Assert.False(File.Exists(sBgl))
                   Assert.Equal(sProject, sPath_LastFileLoaded)

                   UI.Answer("Import File")
                   UI.PickRecent(Main.mnuIE_ImportBGL, listProjects_bgl, Path.Combine(Sample.Folder, "area_CVX.bgl"))
                   ' The flatten must return as one closed contour at 120 m with the Grass_Flatten
                   ' terrain and four corners, as Sample.Project gives it.
                   Dim flat As Nodelist2 = listNodes.Single(Function(l) l.Type = LineType.Contour)
                   Assert.True(flat.Flat And flat.Closed)
                   Assert.Equal(120, flat.AllElev_M)
                   Assert.Equal(GetTerrainGuid("Grass_Flatten"), flat.Terrain)
                   Assert.Equal(4, flat.Nodes.Count)
               End Sub)
    End Sub

    ''' <summary>
    ''' With the path empty, MakeShapes reports to the user, answered with OK, and returns False.
    ''' </summary>
    <Fact>
    Sub MakeShapesWithoutShp2VecTellsTheUserAndFails()
        UI.Run(Sub()
                   sPath_Shp2Vec_Man = ""
                   UI.Answer("OK")
                   Assert.False(MakeShapes(Path.Combine(Sample.Folder, "shapes")))
               End Sub)
    End Sub

End Class
