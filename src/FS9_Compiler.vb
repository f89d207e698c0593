''' <summary>
''' Turns the model's flattened contour shapes and its ground triangles into two binary terrain
''' files, _LWM2 with one elevation range per polygon and _LWM3 that also stores a per-point height.
''' Each shape is placed on a global grid of cells and areas, then cut along column edges and then
''' row edges, and every piece goes through SavePoly into the shared listCells, grouped by cell.
''' CompileLWM then fills Common.data in order: MakeHeaders' fixed blocks, a table of cell entries,
''' and each cell's polygons grouped by area through EncodePoly. listCells is cleared and rebuilt
''' for each file, so clipping must finish before the writer reads it.
''' </summary>
Module FS9_Compiler
    Private data_LWM2() As Byte
    Private data_LWM3() As Byte

    Private listPolys_LWM As List(Of Poly_LWM)
    ''' <summary>
    ''' Polygons grouped by grid cell: every inner list holds polygons with one rowCell/colCell
    ''' pair. The lists appear in the order SavePoly first met each cell, which is also the order
    ''' CompileLWM writes them.
    ''' </summary>
    Private listCells As New List(Of List(Of Poly_LWM))

    ''' <summary>
    ''' Angular size of one area. A cell row spans 180/512 = 0.3515625 degrees and holds 32 areas,
    ''' giving 0.010986328125; a cell column spans 360/768 = 0.46875 degrees, giving 0.0146484375.
    ''' The boundary routines use these to turn an area index back into latitude or longitude.
    ''' </summary>
    Private Const INC_LAT As Double = 0.010986328125
    Private Const INC_LON As Double = 0.0146484375

    ''' <summary>
    ''' A clipped polygon placed in one area of one cell, as kept in listCells and encoded by
    ''' EncodePoly. Clone uses MemberwiseClone, so the copy shares the same points list.
    ''' </summary>
    <Serializable>
    Public Class Poly_LWM       ' One polygon for LWM (on a over-all gridded surface spanning the earth)
        Friend rowCell As Short    ' Cell offset
        Friend colCell As Short
        Friend rowArea As Short        ' Area offset within the cell
        Friend colArea As Short
        Friend elevMin As Single        ' Min. elevation (metres) of any point in the polygon
        Friend elevMax As Single        ' Max. elevation (metres) of any point in the polygon
        Friend points As List(Of Point_LWM)     ' The polygon's points
        ''' <summary>
        ''' Set by CompileLWM once the polygon has joined an area group; the whole cell is cleared
        ''' before grouping starts.
        ''' </summary>
        Friend Used As Boolean

        Friend Function Clone() As Poly_LWM
            Return MemberwiseClone()
        End Function
    End Class
#Region "LWMClass: Point_LWM"
    ''' <summary>
    ''' Point within its area: x and y are 0–255 positions across the area's column and row.
    ''' SavePoly stores z as a 0–255 position between the polygon's elevMin and elevMax.
    ''' </summary>
    Public Class Point_LWM
        Friend x, y As Short ' rows & cols, NOT lat/lon values
        Friend z As Short    ' Elevation above datum, in metres
    End Class
#End Region
#Region "LWMClass: Node_LWM"
    ''' <summary>
    ''' Working point for clipping. It keeps the geographic position and elevation alongside the
    ''' cell, area and 0–255 offsets that LWMPosnFromLat and LWMPosnFromLon derive from them. All
    ''' fields are values, so Clone gives an independent copy.
    ''' </summary>
    <Serializable>
    Public Class Node_LWM
        Friend rowCell As Short
        Friend colCell As Short
        Friend rowArea As Short
        Friend colArea As Short
        Friend x As Short
        Friend y As Short
        Friend Lat As Double
        Friend Lon As Double
        Friend Elev_M As Single

        Friend Function Clone() As Node_LWM
            Return MemberwiseClone()
        End Function
    End Class
#End Region

    ''' <summary>
    ''' Builds and writes both files in turn and returns the result of the last write attempted,
    ''' stopping as soon as one fails. For each file it clips the chosen shapes into listCells, then
    ''' lays out in Common.data the 268 header bytes from MakeHeaders, a 20-byte identification
    ''' block, a 12-byte cell table header, one 12-byte entry per cell, then the cells' polygon data
    ''' and a 2-byte zero terminator.
    ''' </summary>
    Friend Function CompileLWM(ByVal sPath As String) As Boolean
        Dim cnt As Integer
        Dim row_cell, col_cell As Integer
        Dim index As Integer
        Dim iStart, iStart_Cell_List As Integer
        Dim iStart_Cell_Params, iStart_Poly_List As Integer
        Dim iEnd_Poly_List, iFirstPoly_Cell As Integer
        Dim iCellSizeAt As Integer
        Dim Poly_List As New List(Of Poly_LWM)
        Dim ok As Boolean = False
        Dim iLWM As Integer

        '--------------------------------------------------------------------------------
        For iLWM = 2 To 3
            '-------------------------------------------------------------------------------------------------------------------------
            'Make an empty cell list of areas with their assosiated nodes in the specified cell grid
            '-------------------------------------------------------------------------------------------------------------------------
            listPolys_LWM = New List(Of Poly_LWM)
            ' listCells is filled by SavePoly. Without this clear, the LWM3 pass would also emit
            ' the LWM2 polygons.
            listCells.Clear()

            ' LWM2 takes only flattened contours with no children. LWM3 takes every ground
            ' triangle.
            If iLWM = 2 Then
                Dim cnt_nodes As Integer = 0
                For Each item In Common.listNodes
                    If item.Type = TYPE_CONTOUR AndAlso item.Flat AndAlso
                    item.Children.Count = 0 Then
                        cnt_nodes += item.Nodes.Count
                        Call ClipPoly_QMV15(item.Nodes, item.AllElev_M)
                    End If
                Next

                ReDim data_LWM2(300 + 12 * listCells.Count + listPolys_LWM.Count * 10 + cnt_nodes * 2)
            Else
                For index = 0 To Common.listTriangles.Count - 1
                    Call ClipTri_QMV15(Common.listTriangles(index))
                Next
                ReDim data_LWM3(300 + 12 * listCells.Count + (Common.listTriangles.Count) * 20)
            End If
            ' MakeHeaders returns 268, so the cell table header starts 20 bytes later at 288, just
            ' after the identification block.
            iStart = MakeHeaders(iLWM)
            iStart_Cell_Params = iStart + 20
            cnt = iStart_Cell_Params
            ' These three writes take cnt from 288 to 300, where the cell entries begin.
            Files_Binary.CopyBytes(BitConverter.GetBytes(12), Common.data, 0, cnt, 4)   ' header size (always 12)
            Files_Binary.CopyBytes(BitConverter.GetBytes(listCells.Count), Common.data, 0, cnt, 4)
            Files_Binary.CopyBytes(BitConverter.GetBytes(12), Common.data, 0, cnt, 4)        ' size of each "cell parameter" entry
            iStart_Poly_List = cnt
            ' Cell entries are 12 bytes each. With 5 cells they fill 300–359, and polygon data
            ' starts at 360.
            iEnd_Poly_List = iStart_Poly_List + 12 * listCells.Count
            ' Fourth field of the identification block: the bytes from iStart to the end of the
            ' cell table (360 − 268 = 92 in the 5-cell example).
            Files_Binary.CopyBytes(BitConverter.GetBytes(iEnd_Poly_List - iStart), Common.data, 0, iStart + 12, 4) ' size of the polygon list
            iStart_Cell_List = iEnd_Poly_List

            For index = 0 To listCells.Count - 1
                For cnt = 0 To listCells(index).Count - 1
                    ' Reset so the area grouping below treats every polygon of this cell as
                    ' pending.
                    listCells(index)(cnt).Used = False
                Next
                iFirstPoly_Cell = iStart_Cell_List   ' The start of where this cell "list" of areas with their respective nodes
                cnt = iStart_Poly_List + 12 * index
                row_cell = listCells(index).Item(0).rowCell
                col_cell = listCells(index).Item(0).colCell
                ' Cell id packs the row and column with fixed low bits. Row 100, column 200 gives
                ' ((100·1024 + 200)·4 + 3)·1024 = 420252672; row 511 and column 767 still fit in a
                ' positive Integer.
                Files_Binary.CopyBytes(BitConverter.GetBytes(((((row_cell << 10) + col_cell) << 2) + 3) << 10), Common.data, 0, cnt, 4) ' was: code from Microsoft.FlightSimulator.Common.pdf 
                ' Second field: where this cell's polygon data starts, relative to the end of the
                ' cell table, so the first cell gets 0.
                Files_Binary.CopyBytes(BitConverter.GetBytes(iFirstPoly_Cell - iEnd_Poly_List), Common.data, 0, cnt, 4)
                ' The writes above move cnt on, so iCellSizeAt marks this entry's third field, the
                ' cell's byte size. It is filled in once the cell's polygons are written.
                iCellSizeAt = cnt
                cnt = 0
                ' Each pass writes every pending polygon of one area. cnt carries the index of the
                ' first pending polygon in another area, and 0 ends the loop. Position 0 is never
                ' that index, because it is grouped on the first pass.
                Do
                    Dim itm = listCells(index)(cnt)
                    row_cell = itm.rowArea
                    col_cell = itm.colArea
                    ' Area header: area row and area column take 5 bits each, above 6 low bits. In
                    ' VB << binds looser than +, so rowArea 3 and colArea 5 give (96 + 5) << 6 =
                    ' 6464, then 6512 with the flags.
                    Dim poly_hdr As Integer = (row_cell << 5) + col_cell << 6
                    poly_hdr += &H30    ' 110000 flags, from Microsoft.FlightSimulator.Common.pdf 
                    cnt = 0
                    Poly_List.Clear()

                    ' Scans the whole cell. Matching pending polygons join Poly_List and are
                    ' marked Used; the first pending non-match is remembered in cnt for the next
                    ' pass.
                    For index_POSN = cnt To listCells(index).Count - 1
                        If Not listCells(index)(index_POSN).Used Then
                            If listCells(index)(index_POSN).rowArea = row_cell AndAlso listCells(index)(index_POSN).colArea = col_cell Then
                                Poly_List.Add(listCells(index)(index_POSN))
                                listCells(index)(index_POSN).Used = True
                            ElseIf cnt <= 0 Then
                                cnt = index_POSN
                            End If
                        End If

                        ' A group is flushed at the end of the scan or at 260 polygons. Further
                        ' polygons of the same area then get a header of their own.
                        If (Poly_List.Count > 0) AndAlso ((index_POSN = listCells(index).Count - 1) Or (Poly_List.Count = 260)) Then
                            ' Counts 1–6 go in the header's low 3 bits. A 7 there means a count
                            ' byte follows holding count − 7, which is at most 253 because of the
                            ' 260 cap.
                            If Poly_List.Count <= 6 Then
                                Files_Binary.CopyBytes(BitConverter.GetBytes(poly_hdr + Poly_List.Count), Common.data, 0, iStart_Cell_List, 2)
                            Else
                                Files_Binary.CopyBytes(BitConverter.GetBytes(poly_hdr + 7), Common.data, 0, iStart_Cell_List, 2)
                                Files_Binary.CopyBytes(BitConverter.GetBytes(Poly_List.Count - 7), Common.data, 0, iStart_Cell_List, 1)
                            End If
                            For iPoly = 0 To Poly_List.Count - 1
                                ' EncodePoly returns the offset just past the polygon, so
                                ' iStart_Cell_List stays on the next free byte.
                                iStart_Cell_List = EncodePoly(Poly_List(iPoly), iStart_Cell_List, iLWM)
                            Next
                            Poly_List.Clear()
                        End If
                    Next
                Loop While cnt > 0
                ' Third field of the cell entry: the cell's total bytes, known only now that its
                ' polygons are written.
                Files_Binary.CopyBytes(BitConverter.GetBytes(iStart_Cell_List - iFirstPoly_Cell), Common.data, 0, iCellSizeAt, 4)
            Next
            ' Fifth field of the identification block: the bytes of polygon data for all cells,
            ' not counting the terminator.
            Files_Binary.CopyBytes(BitConverter.GetBytes(iStart_Cell_List - iEnd_Poly_List), Common.data, 0, iStart + 16, 4) ' LWM2/3 size
            Files_Binary.CopyBytes(BitConverter.GetBytes(0), Common.data, 0, iStart_Cell_List, 2)   ' terminator
            ' The terminator write moved iStart_Cell_List past it, so that offset is the file
            ' length. The name ends in _LWM2.bgl or _LWM3.bgl.
            ok = Files_Binary.WriteDataFile(sPath + "_LWM" + iLWM.ToString + ".bgl", Common.data, 0, iStart_Cell_List, False)
            If Not ok Then Exit For
            If iLWM <> 2 Then Exit For
        Next

        Return ok
    End Function

    ''' <summary>
    ''' Writes one polygon at iOffset and returns the offset after it. LWM2 layout: a header byte,
    ''' 3-byte min elevation, an optional extra count byte, then x and y bytes per point. LWM3 adds
    ''' a 3-byte max elevation after the min and a z byte per point. A 4-point LWM2 polygon takes 1
    ''' + 3 + 8 = 12 bytes.
    ''' </summary>
    Private Function EncodePoly(poly_LWM As Poly_LWM, iOffset As Integer, nLWM As Integer) As Integer
        Dim poly_hdr As Integer
        Dim iPosn As Integer
        Dim altitude_range As Single
        Dim cPosn As Integer
        Dim node_cnt As Integer = poly_LWM.points.Count

        ' Counts above 62 put 63 in the header and the rest in a later byte. SavePoly allows at
        ' most 191 points, so that byte is at most 128.
        If node_cnt <= 62 Then
            poly_hdr = node_cnt
        Else
            poly_hdr = 63
        End If
        poly_hdr += &H80    ' 1000 0000 flags, from Microsoft.FlightSimulator.Common.pdf 
        Files_Binary.CopyBytes(BitConverter.GetBytes(poly_hdr), Common.data, 0, iOffset, 1)
        ' Elevation is two bytes of whole metres plus one byte of 1/128 m. The whole metres are
        ' rounded down so the fraction is never negative: 12.75 m gives 12 and 96, -12.75 m gives
        ' -13 and 32.
        poly_hdr = Math.Floor(poly_LWM.elevMin)
        Files_Binary.CopyBytes(BitConverter.GetBytes(poly_hdr), Common.data, 0, iOffset, 2)    ' elevation above datum 
        ' After Floor the fraction lies in [0, 1), so this byte is 0–127.
        Files_Binary.CopyBytes(BitConverter.GetBytes(CInt(Fix((poly_LWM.elevMin - poly_hdr) * 128.0!))), Common.data, 0, iOffset, 1)     ' fractional part of 
        ' (min)
        If nLWM = 3 Then
            altitude_range = poly_LWM.elevMax - poly_LWM.elevMin
            poly_hdr = Math.Floor(poly_LWM.elevMax)
            Files_Binary.CopyBytes(BitConverter.GetBytes(poly_hdr), Common.data, 0, iOffset, 2)   ' elevation above datum
            Files_Binary.CopyBytes(BitConverter.GetBytes(CShort(Fix((poly_LWM.elevMax - poly_hdr) * 128.0!))), Common.data, 0, iOffset, 1)    ' fractional part of 
            ' (max)
        End If

        ' The extra count byte comes after the elevations, not straight after the header.
        If node_cnt >= 63 Then
            Files_Binary.CopyBytes(BitConverter.GetBytes(node_cnt - 63), Common.data, 0, iOffset, 1)
        End If
        For iPosn = 0 To poly_LWM.points.Count - 1
            ' BitConverter gives the Short's little-endian bytes and only the first is copied,
            ' which holds the whole value for 0–255.
            Files_Binary.CopyBytes(BitConverter.GetBytes(poly_LWM.points(iPosn).x), Common.data, 0, iOffset, 1)  ' horizontal
            Files_Binary.CopyBytes(BitConverter.GetBytes(poly_LWM.points(iPosn).y), Common.data, 0, iOffset, 1)  ' vertical
            If nLWM = 3 Then
                Files_Binary.CopyBytes(BitConverter.GetBytes(poly_LWM.points(iPosn).z), Common.data, 0, iOffset, 1)
            End If
        Next

        Return iOffset
    End Function

    ''' <summary>
    ''' Writes the fixed leading blocks of the file into Common.data and returns 268, the offset
    ''' where CompileLWM continues. Bytes 0–167 hold a 2-byte 1, the model's bounding box and
    ''' constants at 54 and 118. Bytes 168–267 are a 100-byte block. Bytes 268–279 hold the first
    ''' three fields of the 20-byte identification block, with nListType 513 for LWM2 and 768 for
    ''' LWM3.
    ''' </summary>
    Private Function MakeHeaders(nLWM As Integer) As Integer
        Dim cnt As Integer
        Dim index As Integer
        Dim fv_lat_file_max As Double = Double.MinValue
        Dim fv_lat_file_min As Double = Double.MaxValue
        Dim fv_lon_file_max As Double = Double.MinValue
        Dim fv_lon_file_min As Double = Double.MaxValue
        Dim nListType As Integer

        '-------------------------------------------------------------------------------------------------
        'First find the max, min lat, lon of the model for the header block (not really used, but).
        '-------------------------------------------------------------------------------------------------
        For Each node_list In Common.listNodes
            ' The bounds cover every node in Common.listNodes, not only the shapes that LWM2
            ' clips.
            For Each node In node_list.Nodes
                If node.Lat < fv_lat_file_min Then fv_lat_file_min = node.Lat
                If node.Lat > fv_lat_file_max Then fv_lat_file_max = node.Lat
                If node.Lon < fv_lon_file_min Then fv_lon_file_min = node.Lon
                If node.Lon > fv_lon_file_max Then fv_lon_file_max = node.Lon
            Next
        Next
        '-----------------------------
        'Write the Binary file
        '-----------------------------
        cnt = 0
        index = cnt
        ' These bounds are written through index, which advances: 2 bytes at 0, then 4 bytes each
        ' at 2, 6, 10 and 14. The corrections widen the box by one unit at the latitude ends and
        ' by 0.01 degree at the longitude ends.
        Files_Binary.CopyBytes(BitConverter.GetBytes(1), Common.data, 0, index, 2)
        'north
        Files_Binary.CopyBytes(BitConverter.GetBytes(Latitude_M_32(fv_lat_file_max, +1)), Common.data, 0, index, 4)
        'south
        Files_Binary.CopyBytes(BitConverter.GetBytes(Latitude_M_32(fv_lat_file_min, -1)), Common.data, 0, index, 4)
        'west
        Files_Binary.CopyBytes(BitConverter.GetBytes(PseudoDeg_32(fv_lon_file_max, 0.01!)), Common.data, 0, index, 4)
        'east
        Files_Binary.CopyBytes(BitConverter.GetBytes(PseudoDeg_32(fv_lon_file_min, -0.01!)), Common.data, 0, index, 4)
        ' The later fields use fixed offsets from cnt rather than index, so they don't depend on
        ' the writes above.
        Files_Binary.CopyBytes(BitConverter.GetBytes(168), Common.data, 0, cnt + 54, 4)          ' size of this section
        Files_Binary.CopyBytes(BitConverter.GetBytes(&H87654321), Common.data, 0, cnt + 118, 4)
        cnt += 168  'size of the above block
        Files_Binary.CopyBytes(BitConverter.GetBytes(100), Common.data, 0, cnt + &H0, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(514), Common.data, 0, cnt + &H4, 4)
        Files_Binary.CopyBytes(BitConverter.GetBytes(100), Common.data, 0, cnt + &H38, 4)
        cnt += 100  'size of the above block 
        '-----------------------------------
        'SECTION - IDENTIFTICATION BLOCKS
        '-----------------------------------

        index = cnt
        Files_Binary.CopyBytes(BitConverter.GetBytes(20), Common.data, 0, index, 4)
        If nLWM = 2 Then nListType = 513 Else nListType = 768
        Files_Binary.CopyBytes(BitConverter.GetBytes(nListType), Common.data, 0, index, 4)
        'NEXT IS  THE SIZE OF THIS BLOCK 20
        Files_Binary.CopyBytes(BitConverter.GetBytes(20), Common.data, 0, index, 4)
        Return cnt
    End Function


    ''' <summary>
    ''' Scales degrees by DEG2M and adds nCorr. CInt rounds to the nearest whole number, and halves
    ''' go to the even one.
    ''' </summary>
    Private Function Latitude_M_32(nPosn_Deg As Double, nCorr As Integer) As Integer
        Dim nPosn_M As Double

        nPosn_M = nPosn_Deg * DEG2M
        Return CInt(nPosn_M) + nCorr
    End Function

    ''' <summary>
    ''' Maps degrees onto the Integer range, with 180 degrees giving 2147483647. For example, 90
    ''' degrees gives 1073741823.5, which CInt rounds to 1073741824. Results outside the Integer
    ''' range make CInt throw.
    ''' </summary>
    Private Function PseudoDeg_32(nPosn_Deg As Double, nCorr As Single) As Integer
        Dim nPosn_Frac As Double

        nPosn_Frac = ((nPosn_Deg + nCorr) / 180.0#) * 2147483647.0#
        Return CInt(nPosn_Frac)
    End Function

    ''' <summary>
    ''' Splits one triangle into pieces placed in single grid areas and passes each to SavePoly.
    ''' Unlike ClipPoly_QMV15, it takes only the two neighbours of the west-most (then north-most)
    ''' node into the piece, leaves them in the source list, and always clips from the piece's first
    ''' node.
    ''' </summary>
    Private Sub ClipTri_QMV15(ByRef tri As Triangulate.Triangle)
        ' The last corner index, not a count: the For runs 0 to 2, and the Do loops need at least
        ' 3 nodes.
        Const nNODES_IN_TRIANGLE As Integer = 2

        Dim index, indexLargestNode As Integer
        Dim listNodes_QMV1 As New List(Of Node_LWM)
        Dim listNodes_QMV2 As New List(Of Node_LWM)
        Dim listNodes_LWM As New List(Of Node_LWM)
        Dim node_LWM As Node_LWM

        For index = 0 To nNODES_IN_TRIANGLE
            node_LWM = New Node_LWM
            node_LWM.Lat = tri.nodes(index).Lat
            node_LWM.Lon = tri.nodes(index).Lon
            node_LWM.Elev_M = tri.nodes(index).Elev_M
            Call LWMPosnFromLat(node_LWM)
            Call LWMPosnFromLon(node_LWM)
            listNodes_QMV1.Add(node_LWM.Clone)
        Next
        ' Each pass removes the current west-most node and builds a column piece from it.
        ' Intercepts inserted by NodesAtClipBoundary_Lon stand in for it on the column edge.
        Do While listNodes_QMV1.Count >= nNODES_IN_TRIANGLE + 1
            indexLargestNode = 0
            For index = 1 To listNodes_QMV1.Count - 1
                ' Picks the west-most corner (smallest Lon), boundary nodes included.
                If listNodes_QMV1(index).Lon < listNodes_QMV1(indexLargestNode).Lon Then indexLargestNode = index
            Next
            listNodes_QMV2 = New List(Of Node_LWM)
            listNodes_QMV2.Add(listNodes_QMV1(indexLargestNode).Clone)
            listNodes_QMV1.RemoveAt(indexLargestNode)
            If listNodes_QMV1.Count > 0 Then
                ' After RemoveAt the same index names the node that followed. Mod wraps it to 0
                ' when the removed node was last.
                indexLargestNode = indexLargestNode Mod listNodes_QMV1.Count
            End If

            If listNodes_QMV1(indexLargestNode).colArea <> listNodes_QMV2(0).colArea OrElse
            listNodes_QMV1(indexLargestNode).colCell <> listNodes_QMV2(0).colCell Then
                ' The neighbour is in another column. An intercept on the east edge of node 0's
                ' column is inserted before the neighbour in QMV1, and a copy at x 255 is appended
                ' to the piece.
                Call NodesAtClipBoundary_Lon(listNodes_QMV2, listNodes_QMV1, 0, indexLargestNode, indexLargestNode)
            Else
                listNodes_QMV2.Add(listNodes_QMV1(indexLargestNode).Clone)
            End If

            If listNodes_QMV1.Count > 0 Then
                ' Steps back to the node that preceded the removed one. Any intercept just
                ' inserted sits at the old index, so this still lands on the preceding node.
                indexLargestNode = (indexLargestNode - 1 + listNodes_QMV1.Count) Mod listNodes_QMV1.Count
            End If

            If listNodes_QMV1(indexLargestNode).colArea <> listNodes_QMV2(0).colArea OrElse
            listNodes_QMV1(indexLargestNode).colCell <> listNodes_QMV2(0).colCell Then
                ' Inserting at the following position puts the second intercept just after the
                ' preceding node, so QMV1 keeps its ring order.
                Call NodesAtClipBoundary_Lon(listNodes_QMV2, listNodes_QMV1, 0, indexLargestNode, (indexLargestNode + 1) Mod listNodes_QMV1.Count)
            Else
                listNodes_QMV2.Add(listNodes_QMV1(indexLargestNode).Clone)
            End If

            'Now clip in QMV2

            Do While listNodes_QMV2.Count >= nNODES_IN_TRIANGLE + 1
                ' The same steps repeat on the column piece. It starts at the north-most node and
                ' clips at the south edge of its row, since row indexes grow southwards.
                indexLargestNode = 0
                For index = 1 To listNodes_QMV2.Count - 1
                    If listNodes_QMV2(index).Lat > listNodes_QMV2(indexLargestNode).Lat Then indexLargestNode = index
                Next
                listNodes_LWM = New List(Of Node_LWM)
                listNodes_LWM.Add(listNodes_QMV2(indexLargestNode).Clone)
                listNodes_QMV2.RemoveAt(indexLargestNode)
                If listNodes_QMV2.Count > 0 Then
                    indexLargestNode = indexLargestNode Mod listNodes_QMV2.Count
                End If

                If listNodes_QMV2(indexLargestNode).rowArea <> listNodes_LWM(0).rowArea OrElse
                listNodes_QMV2(indexLargestNode).rowCell <> listNodes_LWM(0).rowCell Then
                    Call NodesAtClipBoundary_Lat(listNodes_LWM, listNodes_QMV2, 0, indexLargestNode, indexLargestNode)
                Else
                    listNodes_LWM.Add(listNodes_QMV2(indexLargestNode).Clone)
                End If

                If listNodes_QMV2.Count > 0 Then
                    indexLargestNode = (indexLargestNode - 1 + listNodes_QMV2.Count) Mod listNodes_QMV2.Count
                End If

                If listNodes_QMV2(indexLargestNode).rowArea <> listNodes_LWM(0).rowArea OrElse
                listNodes_QMV2(indexLargestNode).rowCell <> listNodes_LWM(0).rowCell Then
                    Call NodesAtClipBoundary_Lat(listNodes_LWM, listNodes_QMV2, 0, indexLargestNode, (indexLargestNode + 1) Mod listNodes_QMV2.Count)
                Else
                    listNodes_LWM.Add(listNodes_QMV2(indexLargestNode).Clone)
                End If
                If listNodes_LWM.Count > 0 Then
                    ' SavePoly takes the cell and area of node 0 for the whole piece.
                    Call SavePoly(listNodes_LWM)
                End If
            Loop
        Loop
    End Sub

    '------------------------------------------------------------------------------------------------------
    'Make LWM polygons from the supplied nodes of a polygon, clipped to the grid columns and then rows
    '-----------------------------------------------------------------------------------------------------
    Private Sub ClipPoly_QMV15(ByRef poly As List(Of Nodes.Node), nElev_All_M As Single)
        Dim index, indexLargestNode As Integer
        Dim listNodes_QMV1 As New List(Of Node_LWM)
        Dim listNodes_QMV2 As New List(Of Node_LWM)
        Dim listNodes_LWM As New List(Of Node_LWM)
        Dim node_LWM As Node_LWM

        'Fetch the nodes from the polygon and populate the QMV 1 list
        For index = 0 To poly.Count - 1
            node_LWM = New Node_LWM
            node_LWM.Lat = poly(index).Lat
            node_LWM.Lon = poly(index).Lon
            ' INVALID_ELEV keeps each node's own elevation. Any other value sets the whole shape
            ' to it.
            If nElev_All_M <> INVALID_ELEV Then node_LWM.Elev_M = nElev_All_M Else node_LWM.Elev_M = poly(index).Elev_M
            'Fetch the grid equivalent for the node's position
            Call LWMPosnFromLat(node_LWM)
            Call LWMPosnFromLon(node_LWM)
            listNodes_QMV1.Add(node_LWM.Clone)
        Next
        ' Each pass cuts from QMV1 the run of consecutive nodes in the west-most node's column and
        ' closes it along that column's east edge into QMV2. QMV1 is left as the remainder, with
        ' two edge intercepts in place of the run. Passes repeat until fewer than three nodes
        ' remain.
        Do While listNodes_QMV1.Count >= 3

            'QMV2: Start the column polygon at the west-most node
            indexLargestNode = 0
            For index = 1 To listNodes_QMV1.Count - 1
                If listNodes_QMV1(index).Lon < listNodes_QMV1(indexLargestNode).Lon Then
                    indexLargestNode = index
                End If
            Next

            listNodes_QMV2 = New List(Of Node_LWM)
            listNodes_QMV2.Add(listNodes_QMV1(indexLargestNode).Clone)
            listNodes_QMV1.RemoveAt(indexLargestNode)
            If listNodes_QMV1.Count > 0 Then
                indexLargestNode = indexLargestNode Mod listNodes_QMV1.Count
            End If
            'Take the following nodes that lie in the same column
            Do While listNodes_QMV1.Count > 0 AndAlso (listNodes_QMV1(indexLargestNode).colArea = listNodes_QMV2(0).colArea AndAlso
            listNodes_QMV1(indexLargestNode).colCell = listNodes_QMV2(0).colCell)
                listNodes_QMV2.Add(listNodes_QMV1(indexLargestNode).Clone)
                listNodes_QMV1.RemoveAt(indexLargestNode)
                If listNodes_QMV1.Count > 0 Then
                    indexLargestNode = indexLargestNode Mod listNodes_QMV1.Count
                End If
            Loop

            If listNodes_QMV1.Count > 0 Then
                ' Intercept between the run's last node and the first node outside the column. It
                ' is inserted into QMV1 before that node, and a copy at x 255 is appended to the
                ' end of QMV2.
                Call NodesAtClipBoundary_Lon(listNodes_QMV2, listNodes_QMV1, listNodes_QMV2.Count - 1, indexLargestNode, indexLargestNode)
                If listNodes_QMV1.Count > 0 Then
                    indexLargestNode = (indexLargestNode - 1 + listNodes_QMV1.Count) Mod listNodes_QMV1.Count
                End If
                'Take the preceding nodes that lie in the same column
                Do While listNodes_QMV1.Count > 0 AndAlso (listNodes_QMV1(indexLargestNode).colArea = listNodes_QMV2(0).colArea AndAlso
                listNodes_QMV1(indexLargestNode).colCell = listNodes_QMV2(0).colCell)
                    ' Preceding nodes go to the front, so QMV2 keeps the ring order of the source
                    ' polygon.
                    listNodes_QMV2.Insert(0, listNodes_QMV1(indexLargestNode).Clone)
                    listNodes_QMV1.RemoveAt(indexLargestNode)
                    If listNodes_QMV1.Count > 0 Then
                        indexLargestNode = (indexLargestNode - 1 + listNodes_QMV1.Count) Mod listNodes_QMV1.Count
                    End If
                Loop
                If listNodes_QMV1.Count > 0 Then
                    ' Intercept between QMV2's first node and the preceding outside node, inserted
                    ' just after that node in QMV1. Its x 255 copy is appended after the first
                    ' copy, so the piece closes along the edge from its end back to its front.
                    Call NodesAtClipBoundary_Lon(listNodes_QMV2, listNodes_QMV1, 0, indexLargestNode, (indexLargestNode + 1) Mod listNodes_QMV1.Count)
                End If
            End If

            'Now separate the column polygon into rows, starting at the north-most node
            Do While listNodes_QMV2.Count >= 3
                ' The same cut as above, on rows of the column piece: start at the north-most node
                ' and close along the south edge of its row.
                indexLargestNode = 0
                For index = 0 To listNodes_QMV2.Count - 1
                    If listNodes_QMV2(index).Lat > listNodes_QMV2(indexLargestNode).Lat Then
                        indexLargestNode = index
                    End If
                Next
                listNodes_LWM = New List(Of Node_LWM)
                listNodes_LWM.Add(listNodes_QMV2(indexLargestNode).Clone)
                listNodes_QMV2.RemoveAt(indexLargestNode)
                If listNodes_QMV2.Count > 0 Then
                    indexLargestNode = indexLargestNode Mod listNodes_QMV2.Count
                End If
                'Take the following nodes that lie in the same row
                Do While listNodes_QMV2.Count > 0 AndAlso (listNodes_QMV2(indexLargestNode).rowArea = listNodes_LWM(0).rowArea AndAlso
                listNodes_QMV2(indexLargestNode).rowCell = listNodes_LWM(0).rowCell)
                    listNodes_LWM.Add(listNodes_QMV2(indexLargestNode).Clone)
                    listNodes_QMV2.RemoveAt(indexLargestNode)
                    If listNodes_QMV2.Count > 0 Then
                        indexLargestNode = indexLargestNode Mod listNodes_QMV2.Count
                    End If
                Loop
                If listNodes_QMV2.Count > 0 Then
                    Call NodesAtClipBoundary_Lat(listNodes_LWM, listNodes_QMV2, listNodes_LWM.Count - 1, indexLargestNode, indexLargestNode)
                    If listNodes_QMV2.Count > 0 Then
                        indexLargestNode = (indexLargestNode - 1 + listNodes_QMV2.Count) Mod listNodes_QMV2.Count
                    End If
                    'Take the preceding nodes that lie in the same row
                    Do While listNodes_QMV2.Count > 0 AndAlso (listNodes_QMV2(indexLargestNode).rowArea = listNodes_LWM(0).rowArea AndAlso
                    listNodes_QMV2(indexLargestNode).rowCell = listNodes_LWM(0).rowCell)
                        listNodes_LWM.Insert(0, listNodes_QMV2(indexLargestNode).Clone)
                        listNodes_QMV2.RemoveAt(indexLargestNode)
                        If listNodes_QMV2.Count > 0 Then
                            indexLargestNode = (indexLargestNode - 1 + listNodes_QMV2.Count) Mod listNodes_QMV2.Count
                        End If
                    Loop
                    If listNodes_QMV2.Count > 0 Then
                        Call NodesAtClipBoundary_Lat(listNodes_LWM, listNodes_QMV2, 0, indexLargestNode, (indexLargestNode + 1) Mod listNodes_QMV2.Count)
                    End If
                End If
                If listNodes_LWM.Count > 0 Then
                    Call SavePoly(listNodes_LWM)
                End If
            Loop
        Loop
    End Sub

    ''' <summary>
    ''' Turns a clipped node list into a Poly_LWM and files it in listCells under its cell. If it
    ''' has more than 191 points, it shows a message and returns False. Cell and area come from node
    ''' 0, while elevMin and elevMax span all nodes.
    ''' </summary>
    Private Function SavePoly(ByRef listNodes_LWM As List(Of Node_LWM)) As Boolean
        Dim ok As Boolean = False
        Dim index As Integer
        Dim factor As Single
        Dim pointLWM As Point_LWM
        Dim polyLWM As New Poly_LWM

        polyLWM.elevMin = Single.MaxValue
        polyLWM.elevMax = Single.MinValue
        For index = 0 To listNodes_LWM.Count - 1
            If listNodes_LWM(index).Elev_M > polyLWM.elevMax Then polyLWM.elevMax = listNodes_LWM(index).Elev_M
            If listNodes_LWM(index).Elev_M < polyLWM.elevMin Then polyLWM.elevMin = listNodes_LWM(index).Elev_M
        Next
        polyLWM.rowCell = listNodes_LWM(0).rowCell
        polyLWM.colCell = listNodes_LWM(0).colCell
        polyLWM.rowArea = listNodes_LWM(0).rowArea
        polyLWM.colArea = listNodes_LWM(0).colArea
        polyLWM.points = New List(Of Point_LWM)
        For index = 0 To listNodes_LWM.Count - 1
            pointLWM = New Point_LWM
            pointLWM.x = listNodes_LWM(index).x
            pointLWM.y = listNodes_LWM(index).y
            factor = polyLWM.elevMax - polyLWM.elevMin
            If factor <> 0.0! Then
                ' z is the node's place in the elevation range, on a 0–255 scale. With a range of
                ' 100–110 m, a node at 105 m gives Fix(0.5·255) = 127. A flat piece leaves every z
                ' at 0.
                pointLWM.z = CShort(Fix((listNodes_LWM(index).Elev_M - polyLWM.elevMin) / factor * 255.0!))
            End If
            polyLWM.points.Add(pointLWM)
        Next
        'Maximum of 191 nodes
        If polyLWM.points.Count <= 191 Then
            ' Drops any point equal in x and y to the one before it; the last point is not
            ' compared with the first. The 191 check runs before this, on the count that still
            ' includes duplicates.
            For index = polyLWM.points.Count - 1 To 1 Step -1
                If polyLWM.points(index).x = polyLWM.points(index - 1).x AndAlso
                polyLWM.points(index).y = polyLWM.points(index - 1).y Then polyLWM.points.RemoveAt(index)
            Next
            ' Searches from the newest cell group. When no group matches, the For ends with index
            ' at −1 and a new group is started.
            For index = listCells.Count - 1 To 0 Step -1
                If polyLWM.rowCell = listCells(index)(0).rowCell AndAlso
                polyLWM.colCell = listCells(index)(0).colCell Then Exit For
            Next
            If index < 0 Then
                listCells.Add(New List(Of Poly_LWM))
                index = listCells.Count - 1
            End If
            listCells(index).Add(polyLWM)
            ok = True
        Else
            Dim sError As String = "LWM2/3 polys are limited to 191 points.  Even after clipping, one or more segments of one of your flattens exceeds this limit. That segment has not been included in this export"
            MsgBox(sError)
        End If

        Return ok
    End Function

    'From SimPort
    Private Sub LWMPosnFromLat(ByRef node_LWM As Node_LWM)
        Dim pos_on_retainer As Double

        ' Places a latitude on the grid: 512 cell rows from the north pole, 32 area rows per cell,
        ' and y as the 0–255 offset within the area, growing southwards. Latitude 44.9 gives
        ' 45.1·512/180 = 128.284, so rowCell 128; 0.284·32 = 9.102, so rowArea 9; 0.102·255 =
        ' 26.07, so y 26.
        pos_on_retainer = (90.0# - node_LWM.Lat) * 512 / 180.0#
        node_LWM.rowCell = CShort(Fix(pos_on_retainer))
        ' CShort rounds when y is set, so an offset close to the area's far edge can give 255,
        ' which the boundary routines treat as that edge.
        pos_on_retainer = pos_on_retainer - Fix(pos_on_retainer)
        ' pos_on_retainer now holds X.yyy, y = gradations between grid rows
        pos_on_retainer *= 32.0#
        ' value in pos now = Xyyy.z
        ' z = gradations between components

        node_LWM.rowArea = CShort(Fix(pos_on_retainer))


        ' pos_on_retainer now holds X.yyyyyy
        node_LWM.y = CShort((pos_on_retainer - node_LWM.rowArea) * 255.0#)
    End Sub

    'From SimPort, adapted.
    Private Sub LWMPosnFromLon(ByRef node_LWM As Node_LWM)
        Dim pos As Double

        ' The same scheme for longitude: 768 cell columns eastwards from 180° west, 32 area
        ' columns each, and x as the 0–255 offset. Longitude 10 gives 190·768/360 = 405.333, so
        ' colCell 405; 0.333·32 = 10.667, so colArea 10; 0.667·255 = 170, so x 170.
        pos = (node_LWM.Lon + 180.0#) * 768 / 360.0#
        node_LWM.colCell = CShort(Fix(pos))
        pos -= Fix(pos)
        pos *= 32.0#

        node_LWM.colArea = CShort(Fix(pos))
        node_LWM.x = CShort((pos - node_LWM.colArea) * 255.0#)
    End Sub

    ''' <summary>
    ''' Makes the point where the edge from listIn(iIn) to listOut(iOut) crosses the row boundary
    ''' south of listIn(iIn)'s area. It inserts that point into listOut at iOut_Insert with y 0 in
    ''' the next area row, and appends to listIn a copy at y 255 in listIn(iIn)'s own row. The pair
    ''' gives both pieces the same point on the shared edge.
    ''' </summary>
    Private Sub NodesAtClipBoundary_Lat(ByRef listIn As List(Of Node_LWM), ByRef listOut As List(Of Node_LWM), iIn As Integer, iOut As Integer, iOut_Insert As Integer)
        Dim ratio As Double
        Dim mirror_index As Integer
        Dim node_LWM As New Node_LWM

        'Make a copy of the POINT B where it hits the line AC (where C is at the edge of the ROW and column grid square of B)  
        node_LWM.rowCell = listIn(iIn).rowCell
        ' Moves to the next area row, carrying into the next cell row at 32 and wrapping at 512:
        ' rowArea 31 of cell 10 becomes area 0 of cell 11.
        node_LWM.rowArea = (listIn(iIn).rowArea + 1) Mod 32
        If node_LWM.rowArea = 0 Then node_LWM.rowCell = (node_LWM.rowCell + 1) Mod 512
        node_LWM.y = 0
        'FACT is based on 90 degrees (Lat)
        node_LWM.Lat = 90.0# - (node_LWM.rowCell * 32 + node_LWM.rowArea) * INC_LAT
        If listOut(iOut).Lat <> listIn(iIn).Lat Then
            'Ratio is therefore based on the LAT (VERTICAL TRIANGLE INTERPOLATION)
            ratio = (node_LWM.Lat - listIn(iIn).Lat) / (listOut(iOut).Lat - listIn(iIn).Lat)
            ' Longitude, and below it elevation, are interpolated by the fraction of the latitude
            ' change covered up to the boundary.
            node_LWM.Lon = listIn(iIn).Lon + (listOut(iOut).Lon - listIn(iIn).Lon) * ratio
        Else
            ' With equal latitudes the point keeps listIn(iIn)'s longitude. The ratio comes out 0
            ' when the longitudes differ, so the elevation is listIn(iIn)'s.
            node_LWM.Lon = listIn(iIn).Lon
            ratio = (node_LWM.Lon - listIn(iIn).Lon) / (listOut(iOut).Lon - listIn(iIn).Lon)
        End If
        Call LWMPosnFromLon(node_LWM)
        ' Both ends sit at x 255 in the same column area, so the intercept belongs there too. A
        ' result rounded onto the next area's x 0 is moved back to x 255 one area west, wrapping
        ' area 0 to 31 of the previous cell and cell 0 to 767.
        If node_LWM.x = 0 AndAlso listIn(iIn).colArea = listOut(iOut).colArea AndAlso
        listIn(iIn).x = 255 AndAlso listOut(iOut).x = 255 Then
            node_LWM.x = 255
            If node_LWM.colArea = 0 Then
                node_LWM.colArea = 31
                If node_LWM.colCell = 0 Then
                    node_LWM.colCell = 767    'Index from zero
                Else
                    node_LWM.colCell -= 1
                End If
            Else
                node_LWM.colArea -= 1
            End If
        End If
        node_LWM.Elev_M = CSng(listIn(iIn).Elev_M + (listOut(iOut).Elev_M - listIn(iIn).Elev_M) * ratio)
        'Add the intercept into the detination at the correct relative point
        If Not (listOut(iOut).y = 0 AndAlso listOut(iOut).rowCell = node_LWM.rowCell) Then
            ' Skipped when listOut(iOut) already has y 0 and the same rowCell, so a node lying on
            ' the boundary is not doubled.
            listOut.Insert(iOut_Insert, node_LWM.Clone)
        End If

        'Added to cover case where line intercepts again in the one cell
        If listIn(iIn).y < 255 Then
            ' The copy keeps the interpolated position but takes listIn(iIn)'s row and y 255. When
            ' that node is itself at y 255, no copy is added.
            listIn.Add(node_LWM.Clone)
            mirror_index = listIn.Count - 1
            listIn(mirror_index).rowCell = listIn(iIn).rowCell
            listIn(mirror_index).rowArea = listIn(iIn).rowArea
            listIn(mirror_index).y = 255
        End If
    End Sub

    ''' <summary>
    ''' Column counterpart of NodesAtClipBoundary_Lat. The crossing lies on the west edge of the
    ''' area column east of listIn(iIn) and goes into listOut with x 0. The copy appended to listIn
    ''' gets listIn(iIn)'s column and x 255. Latitude and elevation are interpolated by longitude.
    ''' </summary>
    Private Sub NodesAtClipBoundary_Lon(ByRef listIn As List(Of Node_LWM), ByRef listOut As List(Of Node_LWM), iIn As Integer, iOut As Integer, iOut_Insert As Integer)
        Dim ratio As Double
        Dim mirror_index As Integer
        Dim node_LWM As New Node_LWM

        node_LWM.colCell = listIn(iIn).colCell
        ' colArea 31 of cell 767 becomes area 0 of cell 0, wrapping round the earth.
        node_LWM.colArea = (listIn(iIn).colArea + 1) Mod 32
        If node_LWM.colArea = 0 Then
            node_LWM.colCell = (node_LWM.colCell + 1) Mod 768
        End If
        node_LWM.x = 0
        'FACT is based on 180 degrees (Lng)
        node_LWM.Lon = (node_LWM.colCell * 32 + node_LWM.colArea) * INC_LON - 180     ' start of the internal grid square (not the centre of the grid square)
        If listOut(iOut).Lon <> listIn(iIn).Lon Then
            'Ratio is therefore based on the LON (HORIZONTAL INTERPOLATION)
            ratio = (node_LWM.Lon - listIn(iIn).Lon) / (listOut(iOut).Lon - listIn(iIn).Lon)
            node_LWM.Lat = listIn(iIn).Lat + (listOut(iOut).Lat - listIn(iIn).Lat) * ratio
        Else
            node_LWM.Lat = listIn(iIn).Lat
            ratio = (node_LWM.Lat - listIn(iIn).Lat) / (listOut(iOut).Lat - listIn(iIn).Lat)
        End If
        Call LWMPosnFromLat(node_LWM)
        ' Both ends sit at y 255 in the same row area. A result rounded onto the next area's y 0
        ' is moved back to y 255 one area north, wrapping area 0 to 31 of the previous cell and
        ' cell 0 to 511.
        If node_LWM.y = 0 AndAlso listIn(iIn).rowArea = listOut(iOut).rowArea AndAlso
        listIn(iIn).y = 255 AndAlso listOut(iOut).y = 255 Then
            node_LWM.y = 255
            If node_LWM.rowArea = 0 Then
                node_LWM.rowArea = 31
                If node_LWM.rowCell = 0 Then
                    node_LWM.rowCell = 511    'Index from zero
                Else
                    node_LWM.rowCell -= 1
                End If
            Else
                node_LWM.rowArea -= 1
            End If
        End If
        node_LWM.Elev_M = CSng(listIn(iIn).Elev_M + (listOut(iOut).Elev_M - listIn(iIn).Elev_M) * ratio)
        'Add the intercept into the detination at the correct relative point
        If Not (listOut(iOut).x = 0 AndAlso listOut(iOut).colCell = node_LWM.colCell) Then
            ' Skipped when listOut(iOut) already has x 0 and the same colCell, so a node lying on
            ' the edge is not doubled.
            listOut.Insert(iOut_Insert, node_LWM.Clone)
        End If

        'Added to cover case where line intercepts again in the one cell
        If listIn(iIn).x < 255 Then
            ' The copy keeps the interpolated position but takes listIn(iIn)'s column and x 255.
            ' When that node is itself at x 255, no copy is added.
            listIn.Add(node_LWM.Clone)
            mirror_index = listIn.Count - 1
            listIn(mirror_index).colCell = listIn(iIn).colCell
            listIn(mirror_index).colArea = listIn(iIn).colArea
            listIn(mirror_index).x = 255
        End If
    End Sub
End Module
