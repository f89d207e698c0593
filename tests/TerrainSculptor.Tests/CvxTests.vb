Imports System.IO

Public Class CvxTests

    <Fact>
    Sub CvxFileWrittenThenImportedGivesBackTheFlattens()
        UI.Run(Sub()
                   Sample.Project()
                   Main.mnuNodes_Triangulate.PerformClick()
                   Dim nPolys As Integer = listPolys.Count + listTriangles.Count
                   Assert.True(listTriangles.Count > 0)
                   sPath_Shp2Vec_Man = Path.Combine(Application.StartupPath, "shp2vec.exe")
                   Dim sBgl As String = Path.Combine(Sample.Folder, "area.bgl")
                   File.Delete(Path.Combine(Sample.Folder, "area_CVX.bgl"))
                   UI.Answer("Save|" & sBgl)
                   Main.mnuIE_CVXforFSX.PerformClick()
                   Assert.True(File.Exists(Path.Combine(Sample.Folder, "area_CVX.bgl")))

                   UI.Answer("Import File")
                   UI.PickRecent(Main.mnuIE_ImportBGL, listProjects_bgl, Path.Combine(Sample.Folder, "area_CVX.bgl"))
                   Dim flat As Nodelist2 = listNodes.Single(Function(l) l.Type = LineType.Contour)
                   Assert.True(flat.Flat And flat.Closed)
                   Assert.Equal(120, flat.AllElev_M)
                   Assert.Equal(GetTerrainGuid("Grass_Flatten"), flat.Terrain)
                   Assert.Equal(4, flat.Nodes.Count)
               End Sub)
    End Sub

    <Fact>
    Sub MakeShapesWithoutShp2VecTellsTheUserAndFails()
        UI.Run(Sub()
                   sPath_Shp2Vec_Man = ""
                   UI.Answer("OK")
                   Assert.False(MakeShapes(Path.Combine(Sample.Folder, "shapes")))
               End Sub)
    End Sub

End Class
