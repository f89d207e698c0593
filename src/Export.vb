Imports System.IO
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri

Friend Module Export

    Public Function ExportADE() As Boolean
        MsgBox("ADE Export not yet implemented")

        Return True

    End Function

    ''' <summary>
    ''' Writes the triangulated data, polygons then triangles as ExportSBX's FSX layout reads them,
    ''' as a shapefile of PolygonZ shapes (Lon, Lat, Elev_M) with the terrain Guid as an attribute
    ''' into sFolder, and runs shp2vec on it. True when sFolder\CVXshapes.bgl was made.
    ''' </summary>
    Friend Function MakeShapes(ByVal sFolder As String) As Boolean
        Dim listShapes As New List(Of IFeature)
        Dim guidTerrain As Guid = Guid.Empty

        sPath_Shp2Vec_Use = sPath_Shp2Vec_Man
        If sPath_Shp2Vec_Use = "" Then sPath_Shp2Vec_Use = sPath_Shp2Vec.FirstOrDefault(Function(s) s <> "")
        If Not FileExists(sPath_Shp2Vec_Use) Then
            MsgBox("shp2vec.exe was not found. Please install the FSX or P3D SDK, or give the path to shp2vec.exe as " _
                   & """Path to shp2vec (Specified)"" in TS.ini.")
            Return False
        End If

        For Each poly As Nodelist2 In listPolys
            listShapes.Add(MakeShape(poly.Nodes, poly.Terrain))
        Next
        For Each tri As Triangulate.Triangle In listTriangles
            ' As in ExportSBX, a triangle with an empty Terrain takes the last one seen.
            If tri.Terrain <> Guid.Empty Then guidTerrain = tri.Terrain
            listShapes.Add(MakeShape(tri.nodes, guidTerrain))
        Next
        Shapefile.WriteAllFeatures(listShapes, sFolder & "\shapes.shp")

        Dim pr As New Process
        pr.StartInfo.FileName = sPath_Shp2Vec_Use
        pr.StartInfo.Arguments = """" & sFolder & """ shapes"
        pr.StartInfo.UseShellExecute = False
        Try
            pr.Start()
            pr.WaitForExit()
        Catch ex As Exception
            MsgBox("Unable to run """ & sPath_Shp2Vec_Use & """." & vbCrLf & vbCrLf & ex.Message)
        Finally
            pr.Dispose()
        End Try
        Return FileExists(sFolder & "\CVXshapes.bgl")
    End Function

    Private Function MakeShape(ByVal nodes As List(Of Node), ByVal guidTerrain As Guid) As IFeature
        Dim listCoords As List(Of Coordinate) = nodes.Select(Function(n) CType(New CoordinateZ(n.Lon, n.Lat, n.Elev_M), Coordinate)).ToList
        listCoords.Add(listCoords(0))       'a ring ends on its first point
        Dim attributes As New AttributesTable
        attributes.Add("Guid", guidTerrain.ToString("B"))
        Return New Feature(New Polygon(New LinearRing(listCoords.ToArray)), attributes)
    End Function

    ''' <summary>
    ''' Writes one [Poly.n] section per line and then per triangle, numbered from 1 across both.
    ''' bFSX picks the FSX layout or the other one. The return value comes from WriteTextFile_List.
    ''' </summary>
    Friend Function ExportSBX(ByVal sPath_SBX As String, ByVal bFSX As Boolean) As Boolean
        Dim listFile As New List(Of String)
        Dim guidTerrain As Guid
        Dim nLineCnt As Integer
        ' FSX writes this as six hex digits plus "00", giving "80808000". The other layout writes
        ' it in decimal.
        Dim nColorLineStart As Integer = 8421504
        Dim nShapeCnt As Integer = 1
        Dim nodeSel As Node
        Dim nAltMax As Single
        Dim nAltMin As Single
        Dim nIndxPolyMin As Integer
        Dim nIndxPolyMax As Integer

        'Write the file header
        listFile.Add("[Main]" & vbCrLf & "CopyRight=PTSIM SB" & IIf(bFSX, "313", "205").ToString & vbCrLf & "Name=" & Path.GetFileNameWithoutExtension(sPath_SBX) & "_Flatten" & vbCrLf & "NoOfPolys=" & CStr(listTriangles.Count + listPolys.Count))

        Dim sFolder As String = Path.GetDirectoryName(sPath_SBX)
        If bFSX Then
            listFile.Add("BGLProjectFolder=" & sFolder)
            listFile.Add("NoOfLWCIs=0")     'marks the sBuilderX form, which Import .SBX looks for
        Else
            listFile.Add("ClassGridVIEW=0")
        End If
        listFile.Add("LatDispCenter=" & nLat_Ctr.ToString(CultureInfo.InvariantCulture) & vbCrLf & "LonDispCenter=" & nLon_Ctr.ToString(CultureInfo.InvariantCulture))
        listFile.Add("Zoom=13")

        'Iterate through lines
        For indxPoly = 0 To listPolys.Count - 1

            'Note this position in the file in case the Flatten polygon property needs to be modified after processing
            nLineCnt = listFile.Count

            'Iterate through all nodes in this line or shape to create a polygon
            If Not bFSX Then
                ' The max starts at MinValue and the min at MaxValue, so the first node sets both.
                ' Indices are 1-based. A line with no nodes keeps index 0 and these extreme
                ' values.
                nAltMin = Single.MaxValue
                nAltMax = Single.MinValue
                nIndxPolyMin = 0
                nIndxPolyMax = 0
            End If

            ' The header for this shape is inserted later at nLineCnt, because it needs the min
            ' and max found from its points.
            For indxNode = 0 To listPolys(indxPoly).Nodes.Count - 1

                nodeSel = listPolys(indxPoly).Nodes(indxNode)

                'Process each of the points in this line
                Dim sPtIndx As String = (indxNode + 1).ToString

                ' Each entry holds three lines, with keys numbered from 1 to match NoOfPoints.
                listFile.Add("Lat" & sPtIndx & "=" & nodeSel.Lat.ToString(CultureInfo.InvariantCulture) & vbCrLf & "Lon" & sPtIndx & "=" & nodeSel.Lon.ToString(CultureInfo.InvariantCulture) & vbCrLf & "Alt" & sPtIndx & "=" & nodeSel.Elev_M.ToString(CultureInfo.InvariantCulture))

                If Not bFSX Then
                    ' Strict comparisons keep the earliest point on ties. For elevations 10, 30,
                    ' 30, 5, the max is 30 at point 2 and the min is 5 at point 4.
                    If nodeSel.Elev_M > nAltMax Then
                        nAltMax = nodeSel.Elev_M
                        nIndxPolyMax = indxNode + 1
                    End If
                    If nodeSel.Elev_M < nAltMin Then
                        nAltMin = nodeSel.Elev_M
                        nIndxPolyMin = indxNode + 1
                    End If
                End If

            Next indxNode

            Dim sLine As String = "[Poly." & nShapeCnt.ToString & "]" & vbCrLf & "Name=" & listPolys(indxPoly).Name & vbCrLf

            If bFSX Then
                ' The GUID is written in braces and upper case.
                sLine &= "Type=FLX" & vbCrLf & "Guid=" & listPolys(indxPoly).Terrain.ToString("B").ToUpper & vbCrLf & "Color=" & nColorLineStart.ToString("x6") & "00" & vbCrLf & "NoOfChilds=0"
            Else
                ' The field order is max elevation, min elevation, point of max, then point of
                ' min.
                sLine &= "Type=LWM//Flatten//" & nAltMax.ToString(CultureInfo.InvariantCulture) & "//" & nAltMin.ToString(CultureInfo.InvariantCulture) & "//" & nIndxPolyMax.ToString & "//" & nIndxPolyMin.ToString & vbCrLf & "Color=" & nColorLineStart.ToString
            End If

            'Insert the shape header ahead of its points
            listFile.Insert(nLineCnt, vbCrLf & sLine & vbCrLf & "NoOfPoints=" & listPolys(indxPoly).Nodes.Count)

            'Increase the shape count
            nShapeCnt += 1

        Next indxPoly

        'Iterate through triangles
        For indxPoly = 0 To listTriangles.Count - 1

            'Note this position in the file in case the Flatten polygon property needs to be modified after processing
            nLineCnt = listFile.Count

            'Iterate through all nodes in this line or shape to create a polygon
            If Not bFSX Then
                nAltMin = Single.MaxValue
                nAltMax = Single.MinValue
                nIndxPolyMin = 0
                nIndxPolyMax = 0
            End If

            ' A triangle with an empty Terrain reuses the last non-empty one. If none has been
            ' seen yet, Guid.Empty is written.
            If listTriangles(indxPoly).Terrain <> Guid.Empty Then
                guidTerrain = listTriangles(indxPoly).Terrain
            End If

            For indxNode = 0 To 2

                nodeSel = listTriangles(indxPoly).nodes(indxNode)

                'Process each of the points in this line
                Dim sPtIndx As String = (indxNode + 1).ToString
                listFile.Add("Lat" & sPtIndx & "=" & nodeSel.Lat.ToString(CultureInfo.InvariantCulture) & vbCrLf & "Lon" & sPtIndx & "=" & nodeSel.Lon.ToString(CultureInfo.InvariantCulture) & vbCrLf & "Alt" & sPtIndx & "=" & nodeSel.Elev_M.ToString(CultureInfo.InvariantCulture))

                If Not bFSX Then
                    If nodeSel.Elev_M > nAltMax Then
                        nAltMax = nodeSel.Elev_M
                        nIndxPolyMax = indxNode + 1
                    End If
                    If nodeSel.Elev_M < nAltMin Then
                        nAltMin = nodeSel.Elev_M
                        nIndxPolyMin = indxNode + 1
                    End If
                End If

            Next indxNode

            ' nShapeCnt continues from the lines, so with 4 lines the first triangle is
            ' Triangle_5.
            Dim sLine As String = "[Poly." & nShapeCnt.ToString & "]" & vbCrLf & "Name=Triangle_" & nShapeCnt.ToString & vbCrLf

            If bFSX Then
                sLine &= "Type=FLX" & vbCrLf & "Guid=" & guidTerrain.ToString("B").ToUpper & vbCrLf & "Color=" & nColorLineStart.ToString("x6") & "00" & vbCrLf & "NoOfChilds=0"
            Else
                sLine &= "Type=LWM//Flatten//" & nAltMax.ToString(CultureInfo.InvariantCulture) & "//" & nAltMin.ToString(CultureInfo.InvariantCulture) & "//" & nIndxPolyMax.ToString & "//" & nIndxPolyMin.ToString & vbCrLf & "Color=" & nColorLineStart.ToString

            End If

            'Insert the shape header ahead of its points
            listFile.Insert(nLineCnt, vbCrLf & sLine & vbCrLf & "NoOfPoints=3")

            'Increase the shape count
            nShapeCnt += 1

        Next indxPoly

        'Save the file at the very end
        Return WriteTextFile_List(sPath_SBX, listFile)

    End Function

End Module
