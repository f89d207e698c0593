Module Common
    'general medium-sized item definitions
    Friend Const APP_VERSION As String = "1.2.09"
    Friend Const APP_NAME As String = "Terrain Sculptor"
    Friend Const APP_ABRV As String = "TS"
    Friend Const CONFIRM_MSG_DURATION As Integer = 2000

    Friend Const INVALID_ELEV As Integer = -2500
    Friend Const DTR As Double = Math.PI / 180    'degrees to radians
    Friend Const INVALID_POSN As Integer = 500
    ''' <summary>
    ''' Equals Integer.MinValue + 1.
    ''' </summary>
    Friend Const ADD_NODE As Integer = -2147483647

    Friend Const MOUSE_BREAKOUT As Integer = 3
    Friend Const SELECTSIZE_MIN As Integer = 5

    Friend Const FORMAT_HDG As String = "0.0#"
    Friend Const FORMAT_M As String = "0.00"
    Friend Const FORMAT_FT As String = "0.0"

    Friend Const TYPE_NONE As Integer = -1
    Friend Const TYPE_AC_CAPTURED As Integer = 0
    Friend Const TYPE_SCULPT As Integer = 1
    Friend Const TYPE_BLEND As Integer = 2
    Friend Const TYPE_HOLE As Integer = 3
    Friend Const TYPE_PROFILE As Integer = 4
    Friend Const TYPE_CONTOUR As Integer = 5

    ''' <summary>
    ''' These reuse the values 0 and 5 from the TYPE_ set above, so the number alone does not tell
    ''' which set it belongs to.
    ''' </summary>
    Friend Const TYPE_FLATTEN As Integer = 0
    Friend Const TYPE_STRIP As Integer = 5
    Friend Const TYPE_CONTOUR_V1 As Integer = 6

    ''' <summary>
    ''' Each slew speed is a tenth of the one above it, e.g. 30 m, 3 m, 0.3 m, 0.03 m.
    ''' </summary>
    Friend Const SLEW_FAST_M As Single = 30.0F
    Friend Const SLEW_MEDIUM_M As Single = 3.0F
    Friend Const SLEW_SLOW_M As Single = 0.3F
    Friend Const SLEW_NUDGE_M As Single = 0.03F

    'general small items and objects (scope is this entire module)
    Friend bAbort As Boolean = False

    Friend nData_Left As Integer
    Friend nData_Right As Integer
    Friend nData_Top As Integer
    Friend nData_Bottom As Integer
    Friend nInc_Lat As Double
    Friend nInc_Lon As Double
    Friend nMouse_X As Integer
    Friend nMouse_Y As Integer
    Friend nCaptured_Mouse_X As Integer
    Friend nCaptured_Mouse_Y As Integer

    Friend nLat_Min As Double
    Friend nLat_Max As Double
    Friend nLon_Min As Double
    Friend nLon_Max As Double
    Friend nLat_Cos As Double
    Friend nLat_Ctr As Double
    Friend nLon_Ctr As Double
    Friend nLat_Orig As Double
    Friend nLon_Orig As Double

    Friend nLat_Bottom As Double
    Friend nLon_Right As Double

    Friend rectCursorPos As Drawing.Rectangle
    Friend rectAC As Drawing.Rectangle

    'application settings, set in ini file
    Friend sPath_Shp2Vec_Man As String = ""
    Friend sPath_Shp2Vec_Use As String = ""

    Friend sPath_ProjectSave As String = ""
    Friend sPath_SBX_9 As String = ""
    Friend sPath_SBX_X As String = ""
    Friend sPath_BGL_LWM As String = ""
    Friend sPath_BGL_CVX As String = ""     'not currently used
    Friend sPath_ADE As String = ""
    Friend sPath_LastFileLoaded As String = ""  'project, FSX/P3D BGL or SBX file, or Image file

    Friend bProject As Boolean = False
    Friend bProfileLoaded As Boolean = False
    Friend bImport As Boolean = False
    Friend sFileName_Current As String = ""

    ''' <summary>
    ''' The ini may override these defaults.
    ''' </summary>
    Friend nSelectBdr As Integer = SELECTSIZE_MIN            'only on right clic mouse down, changed in ini
    Friend nMouseBreakout As Integer = MOUSE_BREAKOUT        'should cause a "select" to occur,, changed in ini                                      'both set to default values
    Friend bNoUpdateOnStartup As Boolean = False
    Friend bDevelopmentUpdates As Boolean = False
    Friend bSuppressQueries As Boolean = False
    Friend bSaveText As Boolean = False         'may only be needed temporarily - when creating LWMs
    Friend bPosnACatStartup As Boolean = False  'if FS/P3D connected at start, reposition AC over terrain
    Friend bLoadOnStartup As Boolean = False    'temporarily load last file loaded on startup

    'simconnect active position settings, and corresponding display variables
    Friend nSim_Lat As Double = 0.0
    Friend nSim_Lon As Double = 0.0
    ''' <summary>
    ''' Starts at INVALID_ELEV until the sim reports a ground elevation.
    ''' </summary>
    Friend nSim_GroundElev_M As Single = INVALID_ELEV
    Friend nSim_Hdg As Single = 0.0
    Friend nSim_Alt_M As Single = 0.0
    Friend bSlew As Boolean = False

    Friend bSelectBox As Boolean = False

    Friend bTooltips As Boolean = True
    Friend nInc_X, nInc_Y As Double
    Friend nZoom As Single = 1.0 '1.4, max 2.0
    Friend nPrev_Lat As Double = 0.0    'for drawing slew "pointer", for a moving AC
    Friend nPrev_Lon As Double = 0.0
    Friend nPrev_Hdg As Single = 0.0

    Friend nRow_SelDist As Single = 0.0     'Distance along node row, value on "select"
    Friend k2M_Dist As Double = 1.0         'D=M, conversion factors.
    Friend k2M_Elev As Double = 1.0
    Friend sFormat_Dist As String = "0.0"   'may ultimately be different, depending on current units setting in "Dist" box
    Friend sFormat_Elev As String = "0.00"
    Friend sUnits_Posn As String = "D"      'Posn, Elev and Dist are all worldwide
    Friend sUnits_Elev As String = "Ft"
    Friend sUnits_Dist As String = "Ft"

    Friend nSlewDistInc_M As Single = 1.0   'in meters, the increment for the AC's slew cursor. TAB-changed.
    Friend bSlewMode_Hdg As Boolean = False
    Friend bTriangulating As Boolean = False    'new function "side effect"
    Friend bBackupFiles As Boolean = False  'not used

    Friend bNodesChanged As Boolean = False 'something changed in nodes in this file
    Friend bStartup As Boolean = True       'program initializing (no "undo" buffer, or Captured .acs file exists at start)
    Friend bRebuilding As Boolean = False   'rebuild in progress
    Friend bRebuilt As Boolean = False      'elevations changed, rebuild finished: don't show a message
    Friend bSim_Posn_Changed As Boolean = False  'moving to a new geo posn
    Friend bProfileChanged As Boolean = False
    Friend bACMoved As Boolean = False

    'primary nodes data list, listProfiles, Captured .acs data
    Friend listNodes As New List(Of Nodes.Nodelist2)         '"File" really. Open node definitions. 
    Friend listProfile As New Nodes.Nodelist2                'open profile
    Friend listAC_Captured As New Nodes.Nodelist2            'captured (current) .acs file

    'holder for sorted lat/lon values, global for performance
    Friend data() As Byte = {}                           'var holder for sorting

    'undo/redo
    Friend listUndo As New List(Of Nodes.Undo)
    Friend listRedo As New List(Of Nodes.Undo)

    'triangles, polys and polyline lists
    Friend listTriangles As New List(Of Triangulate.Triangle)   'triangle data
    Friend listPolys As New List(Of Nodes.Nodelist2)            'newer
    Friend listNodes_ElevDiff As New List(Of Nodes.Node)

    'list of files found in project directory and node-only file import (.bgl)
    Friend listProjects_tsd As New List(Of String)
    Friend listProjects_bgl As New List(Of String)
    Friend listProjects_sbx As New List(Of String)
    Friend listProjects_tsp As New List(Of String)

    'current node pointers, selected list, node - with corresponding settings in class Nodes
    Friend iLastSelected As Integer = -1                           'used ONLY for Undo/Redo
    'mouse over, captured, selected
    Friend list_MouseOver As Nodes.Nodelist2 = Nothing
    Friend iNode_MouseOver As Integer = -1
    Friend list_Captured As Nodes.Nodelist2 = Nothing
    Friend iNode_Captured As Integer = -1
    Friend list_Selected As Nodes.Nodelist2 = Nothing
    Friend iNode_Selected As Integer = -1

    'ini-based config items (defaults updating here)
    Friend bHotCursor_Enabled As Boolean = False
    Friend bHotCursor_On As Boolean = False

    ''' <summary>
    ''' The ini may override these defaults.
    ''' </summary>
    Friend nSamePlace_M As Single = SAME_PLACE
    Friend nSameElev_M As Single = SAME_ELEV

    'defaults for brush settings (if none in ini, already set at startup
    Friend guidTerrain_Default As Guid = Guid.Empty
    Friend guidTerrain_Current As Guid = Guid.Empty  'for current "brush"

    'other vars and info
    Friend sTitle_File As String = ""
    Friend sTitle_Communications As String = ""

    'triangulation flags and sub
    Friend bTriangulated As Boolean = False

    Friend Const BDR_X As Integer = 40
    Friend Const BDR_Y As Integer = 40

    Friend Const SAME_ELEV As Single = 0.25F
    Friend Const SAME_PLACE As Integer = 15

    Friend Const BGL_HEADER_LEN As Integer = 168
    Friend Const BGL_HEADER_OFFSET_TDF As Integer = 54
    Friend Const TDF_HEADER_LEN As Integer = 100
    Friend Const TDF_HEADER_OFFSET_LWM As Integer = 56
    Friend Const TDF_HEADER_OFFSET_VTP As Integer = 60
    Friend Const LWM_HEADER_LEN As Integer = 20
    Friend Const LWM_HEADER_VERSION_LWM2 As Integer = 513
    Friend Const LWM_HEADER_VERSION_LWM3 As Integer = 768
    Friend Const LWM_INDEX_HEADER_LEN As Integer = 12
    Friend Const LWM_INDEX_LEN As Integer = 12

#Region "Terrain and calculations"

    ''' <summary>
    ''' Searches from the last list backwards, so when shapes overlap the later list wins. If
    ''' nothing encloses the node, the For loop runs out and leaves iHold at -1, which is the "not
    ''' enclosed" result.
    ''' </summary>
    Friend Function NodeEnclosedBy(ByVal node As Nodes.Node) As Integer
        'is the current node inside a control or hole, if so return that list index
        Dim iHold As Integer
        For iHold = listNodes.Count - 1 To 0 Step -1         'looking many lists - for inside a hole bounding . . that's why we change lists
            ' Only closed contours and holes take part; every other list type is skipped by the
            ' Continue For.
            If listNodes(iHold).Type = TYPE_CONTOUR AndAlso listNodes(iHold).Closed Then
            Else
                If listNodes(iHold).Type <> TYPE_HOLE Then Continue For
            End If
            If PtInPoly(node, listNodes(iHold).Nodes) Then
                Exit For
            End If
        Next
        Return iHold
    End Function

    ''' <summary>
    ''' Winding-number test with Lat as y and Lon as x. An empty list never enters the loop and
    ''' gives False. Each edge counts only if it spans the point's Lat half-open (start at or below,
    ''' end above, or the reverse), so a vertex shared by two edges is not counted twice. A point
    ''' exactly on an edge gives a zero cross product and adds nothing.
    ''' </summary>
    Friend Function PtInPoly(ByVal node As Nodes.Node, ByVal nodes As List(Of Nodes.Node)) As Boolean
        Dim i2 As Integer
        Dim nWinding As Integer = 0
        For i1 = 0 To nodes.Count - 1
            i2 = (i1 + 1) Mod nodes.Count
            If nodes(i1).Lat <= node.Lat Then        'point's Lat upwards
                If nodes(i2).Lat > node.Lat Then         'point's Lat going down
                    If CrossProduct_LL(nodes(i1), nodes(i2), node) > 0 Then
                        nWinding += 1
                    End If
                End If
            Else
                If nodes(i2).Lat <= node.Lat Then       'point's Lat upwards
                    If CrossProduct_LL(nodes(i1), nodes(i2), node) < 0 Then
                        nWinding -= 1
                    End If
                End If
            End If
        Next
        ' Any non-zero winding means inside, so self-overlapping shapes count as inside wherever
        ' they wind.
        Return nWinding <> 0
    End Function
    ''' <summary>
    ''' Positive when n3 lies left of the directed line n1-&gt;n2 (Lon as x, Lat as y), negative
    ''' when right, zero when on it. E.g. n1 (0,0), n2 (0,1), n3 (-1,0.5) gives 0*0.5 - (-1*1) = 1.
    ''' </summary>
    Friend Function CrossProduct_LL(ByRef n1 As Nodes.Node, ByRef n2 As Nodes.Node, ByRef n3 As Nodes.Node) As Double
        Return ((n2.Lon - n1.Lon) * (n3.Lat - n1.Lat)) - ((n3.Lon - n1.Lon) * (n2.Lat - n1.Lat))
    End Function
    ''' <summary>
    ''' Dot product of the vectors n1-&gt;n2 and n1-&gt;n3. It is positive when the angle at n1 is
    ''' under 90 degrees and zero when they are perpendicular.
    ''' </summary>
    Friend Function DotProduct_LL(ByRef n1 As Nodes.Node, ByRef n2 As Nodes.Node, ByRef n3 As Nodes.Node) As Double
        Return ((n2.Lon - n1.Lon) * (n3.Lon - n1.Lon)) + ((n3.Lat - n1.Lat) * (n2.Lat - n1.Lat))
    End Function
    ''' <summary>
    ''' Assumes at least three nodes. Returns True only when nodes 1 and 2 were swapped. A
    ''' degenerate triangle reads as not CCW and is always swapped.
    ''' </summary>
    Friend Function EnsureTriWindingIsCCW_LL(ByRef tri As Triangulate.Triangle) As Boolean
        'has the node windings inside the triangles so that they run COUNTER-Clockwise
        'triangles must be in CCW order or the terrain area will not display

        If Not PolyWindingIsCCW_LL(tri.nodes) Then 'the order is clockwise!
            Dim nHold As Nodes.Node = tri.nodes(1)
            tri.nodes(1) = tri.nodes(2)
            tri.nodes(2) = nHold
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Shoelace sum of (lat2+lat1)*(lon2-lon1), which is minus twice the signed area. E.g.
    ''' (lon,lat) (0,0),(1,0),(1,1),(0,1) sums to -2, so it is CCW. A zero-area or empty list
    ''' returns False, the same as clockwise.
    ''' </summary>
    Friend Function PolyWindingIsCCW_LL(ByRef nodes As List(Of Nodes.Node)) As Boolean
        'is order of the (triangle or polygon) nodes COUNTER clock-wise?
        'returns "no" if it's clockwise - all our polys etc save COUNTER-CW order
        Dim i1 As Integer, i2 As Integer, dRunningTotal As Double = 0

        'positive is clock-wise, negative is counter clock-wise
        For i1 = 0 To nodes.Count - 1
            i2 = (i1 + 1) Mod nodes.Count
            dRunningTotal += (nodes(i2).Lat + nodes(i1).Lat) * (nodes(i2).Lon - nodes(i1).Lon)
        Next
        Return dRunningTotal < 0
    End Function
    ''' <summary>
    ''' Reverses the order in place. The loop runs to (Count-1)\2, so for 5 nodes a = 0,1,2, and the
    ''' middle node is swapped with itself. For 4 nodes a = 0,1.
    ''' </summary>
    Friend Sub RewindPoly(ByRef nodes As List(Of Nodes.Node))
        Dim a As Integer
        If nodes.Count > 0 Then
            For a = 0 To (nodes.Count - 1) \ 2
                '   exchange the first and last nodes
                Dim nHold As Nodes.Node = nodes(a)
                ' Both swapped slots receive the result of Clone rather than the object that was
                ' in the list.
                nodes(a) = nodes(nodes.Count - 1 - a).Clone
                nodes(nodes.Count - 1 - a) = nHold.Clone
            Next
        End If
    End Sub

#End Region
#Region "Node and List Types"

    ''' <summary>
    ''' Returns Guid.Empty when Terrain.txt is missing or empty, the name is not found, or the Guid
    ''' text is invalid. In that last case the user is also shown a message. Terrain.txt is read
    ''' again on every call.
    ''' </summary>
    Friend Function GetFlattenTypeGuid(ByVal sType As String) As Guid
        'given a node's type, e.g. Dirt, return it's Guid
        GetFlattenTypeGuid = Nothing
        Dim listTypes As New List(Of String)
        ' Reverses the "AB" short form made by the type lists. This prefix check is
        ' case-sensitive, but the name lookup below ignores case.
        If sType.StartsWith("AB") Then sType = "Airport_Backgrounds" & sType.Substring(2)
        If Files_Text.ReadTextFile_List(Application.StartupPath & "\Terrain.txt", listTypes) > 0 Then
            For a As Integer = 0 To listTypes.Count - 1
                If listTypes(a).StartsWith("[Texture.", StringComparison.OrdinalIgnoreCase) AndAlso Files_Text.GetCfgItem(listTypes, a, "Name").Equals(sType, StringComparison.OrdinalIgnoreCase) Then
                    Try
                        GetFlattenTypeGuid = New Guid(Files_Text.GetCfgItem(listTypes, a, "Guid"))
                    Catch ex As Exception
                        MsgBox("Invalid Guid in terrain.txt for """ & sType & """.")
                    End Try
                    Exit For
                End If
            Next
        End If
    End Function

    Friend Function GetStringWidth(ByVal s As String) As Integer
        'Returns the required width of the string given the font
        Using g As Drawing.Graphics = MainPanel.CreateGraphics
            ' Adds 5 px of padding. CType rounds to the nearest integer, e.g. 42.6 + 5 = 47.6
            ' gives 48.
            Return CType(g.MeasureString(s, MainPanel.Font).Width + 5.0F, Integer)
        End Using
    End Function

    Friend Function FlattenTypeList(ByRef nWidth As Integer) As List(Of String)
        'create a list of types from Terrain.txt for Flatten nodes
        Dim listAllTypes As New List(Of String), listTypes As New List(Of String)
        Dim sType As String

        'return a required width for the type comboboxes

        Using g As Drawing.Graphics = MainPanel.CreateGraphics
            If Files_Text.ReadTextFile_List(Application.StartupPath & "\Terrain.txt", listAllTypes) > 0 Then
                For a As Integer = 0 To listAllTypes.Count - 1
                    If listAllTypes(a).StartsWith("[Texture.", StringComparison.OrdinalIgnoreCase) Then     'ignore everything but textures
                        sType = Files_Text.GetCfgItem(listAllTypes, a, "Name")
                        ' IndexOf > 0 means "_Flatten" must appear after the first character. A
                        ' name that starts with it is left out.
                        If sType.IndexOf("_Flatten", StringComparison.OrdinalIgnoreCase) > 0 Then       'replace Airport_Backgrounds with "AB"
                            If sType.StartsWith("Airport_Backgrounds", StringComparison.OrdinalIgnoreCase) Then sType = "AB" & sType.Substring("Airport_Backgrounds".Length)
                            listTypes.Add(sType)
                            ' nWidth only ever grows, so the value the caller passes in acts as a
                            ' minimum width. The 5 px is padding.
                            nWidth = Math.Max(CType(g.MeasureString(sType, MainPanel.Font).Width + 5.0F, Integer), nWidth)
                        End If
                    End If
                Next
            End If
        End Using
        Return listTypes
    End Function

    Friend Function ExcludeTypeList(ByRef nWidth As Integer) As List(Of String)
        'create a list of types from Terrain.txt for Flatten nodes (exclude added to Guid)
        Dim listAllTypes As New List(Of String), listTypes As New List(Of String)
        Dim sType As String

        'return a required width for the type comboboxes
        Using g As Drawing.Graphics = MainPanel.CreateGraphics
            If Files_Text.ReadTextFile_List(Application.StartupPath & "\Terrain.txt", listAllTypes) > 0 Then
                For a As Integer = 0 To listAllTypes.Count - 1
                    If listAllTypes(a).StartsWith("[Texture.", StringComparison.OrdinalIgnoreCase) Then     'ignore everything but textures
                        sType = Files_Text.GetCfgItem(listAllTypes, a, "Name")
                        ' Keeps names containing "Exclude_" anywhere after the first character.
                        ' The "AB" shortening is the same as in FlattenTypeList, so GetTerrainGuid
                        ' can reverse it.
                        If sType.IndexOf("Exclude_", StringComparison.OrdinalIgnoreCase) > 0 Then       'replace Airport_Backgrounds with "AB"
                            If sType.StartsWith("Airport_Backgrounds", StringComparison.OrdinalIgnoreCase) Then sType = "AB" & sType.Substring("Airport_Backgrounds".Length)
                            listTypes.Add(sType)
                            nWidth = Math.Max(CType(g.MeasureString(sType, MainPanel.Font).Width + 5.0F, Integer), nWidth)
                        End If
                    End If
                Next
            End If
        End Using
        Return listTypes
    End Function

    Friend Function GetTerrainName(ByVal guid As Guid) As String
        'given a node's type - a Guid - return the ascii name
        Dim listTypes As New List(Of String), sGuid_Lower As String = guid.ToString("B"), sName As String = ""

        ' An empty Guid gives "n/a". An unreadable file or an unmatched Guid gives "".
        If guid.Equals(Guid.Empty) Then
            sName = "n/a"
        ElseIf Files_Text.ReadTextFile_List(Application.StartupPath & "\Terrain.txt", listTypes) > 0 Then
            For a As Integer = 0 To listTypes.Count - 1
                If listTypes(a).StartsWith("[Texture.", StringComparison.OrdinalIgnoreCase) AndAlso Files_Text.GetCfgItem(listTypes, a, "Guid").Equals(sGuid_Lower, StringComparison.OrdinalIgnoreCase) Then
                    sName = Files_Text.GetCfgItem(listTypes, a, "Name")
                    Exit For
                End If
            Next
            If sName.StartsWith("Airport_Backgrounds", StringComparison.OrdinalIgnoreCase) Then sName = "AB" & sName.Substring("Airport_Backgrounds".Length)
        End If
        Return sName
    End Function

    ''' <summary>
    ''' An empty name gives Guid.Empty. Unlike GetFlattenTypeGuid, an unparsable Guid here throws to
    ''' the caller.
    ''' </summary>
    Friend Function GetTerrainGuid(ByVal sName As String) As Guid
        Dim listTypes As New List(Of String)
        GetTerrainGuid = Guid.Empty      'default
        If Not sName = "" And Files_Text.ReadTextFile_List(Application.StartupPath & "\Terrain.txt", listTypes) > 0 Then
            If sName.StartsWith("AB") Then sName = "Airport_Backgrounds" & sName.Substring(2)
            For a As Integer = 0 To listTypes.Count - 1
                If listTypes(a).StartsWith("[Texture.", StringComparison.OrdinalIgnoreCase) AndAlso Files_Text.GetCfgItem(listTypes, a, "Name").Equals(sName, StringComparison.OrdinalIgnoreCase) Then
                    GetTerrainGuid = New Guid(Files_Text.GetCfgItem(listTypes, a, "guid"))
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns False when the chosen type equals the node's current Terrain, or when the list type
    ''' is not handled. Otherwise it returns True, even when the user answers No.
    ''' </summary>
    Friend Function ChangeNodeType(ByRef list As Nodes.Nodelist2, ByVal iNode As Integer, ByRef cb As ComboBox, ByVal iSelectedIndex As Integer) As Boolean
        'change the index and update all other selected or captured nodes, depending on list type (sculpt etc)
        ChangeNodeType = False  'default
        Dim guidType As Guid = GetFlattenTypeGuid(cb.Items(iSelectedIndex).ToString)
        If guidType.Equals(list.Nodes(iNode).Terrain) Then Exit Function           'no change, so nothing to change
        Dim sWhat As String = ""
        ' The order matters: a flat closed contour is a flatten and a closed non-flat one is a
        ' strip, and both must be tested before the general contour case.
        If list.Type = TYPE_CONTOUR And list.Flat And list.Closed Then
            sWhat = "this flatten" 'flatten only,
        ElseIf list.Type = TYPE_HOLE Then
            sWhat = "this hole"
        ElseIf list.Type = TYPE_SCULPT Then
            sWhat = "this/these sculpt nodes"
        ElseIf list.Type = TYPE_CONTOUR And list.Closed And Not list.Flat Then
            sWhat = "this/these strip nodes"
        ElseIf list.Type = TYPE_CONTOUR Then
            sWhat = "this/these contour nodes"
        ElseIf list.Type = TYPE_BLEND Then
            sWhat = "this/these blend nodes"
        End If
        If sWhat = "" Then Exit Function        'not one of several types we can handle

        ' Contours of any kind and holes change the list Terrain and every node in it. Sculpt and
        ' blend lists change only the Selected nodes.
        Dim sListLevel As String = "", bListLevel As Boolean = list.Type = TYPE_CONTOUR Or list.Type = TYPE_HOLE
        If bListLevel Then sListLevel = "All nodes in " & sWhat & " will be changed if you proceed. "
        If MsgBox(sListLevel & "Are you sure you want to change the type of " & sWhat & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            If bListLevel Then list.Terrain = guidType        'all nodes changed if it's a hole or flatten polygon. . . otherwise consecutive sculpt nodes, harder to define extent of line when backing and filling
            For a = 0 To list.Nodes.Count - 1
                If bListLevel Or list.Nodes(a).Selected Then list.Nodes(a).Terrain = guidType
            Next
        Else
            ' On No, the combobox is set back to the name of the node's current Terrain.
            cb.Text = GetTerrainName(list.Nodes(iNode).Terrain)          'return to previous
        End If
        ChangeNodeType = True
    End Function

#End Region

End Module
