' Projects lat/lon node lists onto the MainPanel.pbData picture box, draws them, and keeps the
' view's limits, scale and scroll bars in step. Init_DataView fits the view to the data limits,
' which GetDataBounds supplies when asked. It widens the shorter axis to the panel's shape, sets
' the pixels-per-degree scales and hands over to CalcScalingFactors, which derives the visible
' window's corners and the scroll bars. Zoom and NewDisplayCenter change the scale or the centre
' and go through the same calculation. DrawData paints straight onto the control with
' CreateGraphics, so its marks last only until the next repaint; that is why UpdateDisplay and
' RefreshDisplay repaint first.
Option Strict On
Option Explicit On

Imports System.Math

Module DisplayData

    Private Const SB_HEIGHT As Integer = 16
    Private Const SB_WIDTH As Integer = 16
    Private Const SB_PAD As Integer = 72
    Private Const SEL_PROFILE As Integer = 5
    Private Const DPY_POST As Integer = 5

    ' Display Default Values
    Private szDialogSize As Size
    Private ptDialogLocation As Point
    Private bFullSize As Boolean

    ' Displayable item checkbox values
    Private bBBOX As Boolean
    Private b1M As Boolean
    Private bCross As Boolean
    Private bOriented As Boolean
    Private bObjects As Boolean

    ' Zoom Control
    Private bOutOfMemory As Boolean
    ''' <summary>
    ''' Zoom level saved at the start of each Zoom call; LimitZoom falls back to it after an
    ''' overflow.
    ''' </summary>
    Private nZoom_Old As Single
    Private nZoom_Max As Single
    ''' <summary>
    ''' Set by LimitZoom; while True, both DrawData overloads return without drawing.
    ''' </summary>
    Private bMaximumZoom As Boolean

    ' Data Point Indicator Size/Offset
    Private Const SIZE_CROSSHAIR As Integer = 4
    ''' <summary>
    ''' Each offset is minus half the size, rounded down, so a marker is centred on its point: a
    ''' node ring of size 5 at offset -2 spans x-2 to x+2, and a blend dot of size 7 at offset -3
    ''' spans x-3 to x+3.
    ''' </summary>
    Private Const OFFSET_NODE As Integer = -2
    Private Const SIZE_NODE As Integer = 5
    Private Const OFFSET_BLEND As Integer = -3
    Private Const SIZE_BLEND As Integer = 7
    Private Const OFFSET_CONTOUR As Integer = -2
    Private Const SIZE_CONTOUR As Integer = 5

    ' Data Point and Line display style
    Private Const LINE_CONTOUR As Drawing2D.DashStyle = Drawing2D.DashStyle.DashDot
    Private Const LINE_HOLE As Drawing2D.DashStyle = Drawing2D.DashStyle.DashDot
    Private Const LINE_SCULPT As Drawing2D.DashStyle = Drawing2D.DashStyle.Solid
    Private Const LINE_BLEND As Drawing2D.DashStyle = Drawing2D.DashStyle.DashDot
    Private Const LINE_SELECTBOX As Drawing2D.DashStyle = Drawing2D.DashStyle.Dot

    ' Color definitions when drawing data points and lines
    Private COLOR_AC As Color = Color.Red
    Private COLOR_SELECTED As Color = Color.Magenta
    Private COLOR_HOLE As Color = Color.SaddleBrown
    Private COLOR_SCULPT As Color = Color.Blue
    Private COLOR_CONTOUR As Color = Color.DarkGreen
    Private COLOR_FLAT As Color = Color.DarkOrange
    Private COLOR_BLEND As Color = Color.Purple
    Private COLOR_LINE As Color = Color.SteelBlue
    Private COLOR_DEFAULT As Color = Color.Black
    Private COLOR_SELECTBOX As Color = Color.DimGray
    Private COLOR_HOVER As Color = Color.DeepSkyBlue
    Private COLOR_PROFILE As Color = Color.Teal
    Private COLOR_TRIANGLE As Color = Color.Silver
    Private COLOR_TRIANGLE_FILL As Color = Color.LightYellow

    ' Select Rectangle
    Private rectSelect As Rectangle = Nothing

    ''' <summary>
    ''' Moves the view so the given point becomes its centre. Each changed axis keeps its far limit
    ''' and mirrors it about the new value. The other axis gains the matching width so the data
    ''' keeps the panel's shape, and Init_DataView(False) then recentres on the new limits with the
    ''' zoom reset to 1.
    ''' </summary>
    Friend Sub NewDisplayCenter(ByVal nLat As Double, ByVal nLon As Double)

        Dim dist As Double
        Dim dist_orig As Double

        ' Exact equality: only an unchanged latitude skips the shift.
        If nLat = nLat_Ctr Then
            ' No Change
        Else
            ' Shift the Latitude
            dist_orig = nLat_Max - nLat_Min
            If nLat > nLat_Ctr Then
                ' Example: limits 10 to 20 (centre 15) and a new latitude of 16 give a maximum of
                ' 16 + 6 = 22, so the limits 10 to 22 centre on 16 and the span grows from 10 to
                ' 12.
                nLat_Max = nLat + (nLat - nLat_Min)
            Else
                nLat_Min = nLat + (nLat - nLat_Max)
            End If
            ' The added latitude span becomes longitude degrees, divided by the cosine since a
            ' longitude degree is shorter, scaled by width over height, and split between both
            ' sides. Adding 2 degrees at 16° on an 800 by 600 panel gives each side about 2 /
            ' 0.961 × 1.333 / 2 ≈ 1.39 degrees.
            dist = (nLat_Max - nLat_Min - dist_orig) / Cos(nLat * DTR) * (MainPanel.pbData.Size.Width / MainPanel.pbData.Size.Height) / 2
            nLon_Min -= dist
            nLon_Max += dist
        End If

        If nLon = nLon_Ctr Then
            ' No Change
        Else
            ' Shift the Longitude
            dist_orig = nLon_Max - nLon_Min
            If nLon > nLon_Ctr Then
                nLon_Max = nLon + (nLon - nLon_Min)
            Else
                nLon_Min = nLon + (nLon - nLon_Max)
            End If
            ' The reverse conversion: added longitude becomes latitude through the cosine of the
            ' new latitude and the panel's height over width.
            dist = (nLon_Max - nLon_Min - dist_orig) * Cos(nLat * DTR) * (MainPanel.pbData.Size.Height / MainPanel.pbData.Size.Width) / 2
            nLat_Min -= dist
            nLat_Max += dist
        End If

        ' The widened limits are kept; their midpoint, the new centre, is the requested point.
        Call Init_DataView(False)

        Call MainPanel.DisplayArea()

        Call MainPanel.CursorPos()

        Call RefreshDisplay()

    End Sub

    ''' <summary>
    ''' Fits the view to the current limits at zoom 1. It pads the shorter axis to the panel's
    ''' aspect and derives pixels per degree from the padded span. It then restores the unpadded
    ''' limits, so the scroll ranges use the real data extent.
    ''' </summary>
    Friend Sub Init_DataView(ByVal bDataBounds As Boolean)

        ' Initialize the Data View when loading a sceneary file

        Dim nHeight As Double
        Dim nWidth As Double
        Dim nSize As Double
        Dim nTop As Double
        Dim nBottom As Double
        Dim nLeft As Double
        Dim nRight As Double

        ' With False the current limits are used as they stand, as NewDisplayCenter does.
        If bDataBounds Then
            ' Set the View to the outer limits of the currently loaded data
            Call GetDataBounds()
        End If

        ' Save the data limits
        nTop = nLat_Max
        nBottom = nLat_Min
        nLeft = nLon_Min
        nRight = nLon_Max

        ' Determine the displayed Center of the Display
        nLat_Ctr = (nLat_Max + nLat_Min) / 2
        nLon_Ctr = (nLon_Max + nLon_Min) / 2
        nLat_Cos = Cos(nLat_Ctr * DTR)

        ' Set the Height in Degrees of the displayed Data
        nHeight = nLat_Max - nLat_Min
        nWidth = nLon_Max - nLon_Min

        ' The latitude span needed for the width to fill the panel. The floor of 1/1000 degree
        ' keeps the span above zero when all data sits on one point or meridian, which would
        ' otherwise divide by zero below.
        nSize = Math.Max(1 / 1000, nWidth * nLat_Cos * MainPanel.pbData.Size.Height / MainPanel.pbData.Size.Width)

        If nHeight < nSize Then
            nSize = (nSize - nHeight) / 2
            nLat_Max += nSize
            nLat_Min -= nSize
            nHeight += nSize + nSize
        End If

        ' Example: an 800 by 600 panel with 1 by 1 degree of data at 10.5° (cosine 0.983) needs no
        ' latitude padding, since 0.737 < 1. It does need 1 / 0.983 × 800 / 600 ≈ 1.356 degrees of
        ' longitude, so each side gains about 0.178.
        nSize = nHeight / nLat_Cos * MainPanel.pbData.Size.Width / MainPanel.pbData.Size.Height
        If nWidth < nSize Then
            nSize = (nSize - nWidth) / 2
            nLon_Max += nSize
            nLon_Min -= nSize
            nWidth = nSize + nSize
        End If

        ' Set the View
        nZoom = 1
        ' Pixels per degree, leaving a border of BDR_Y or BDR_X pixels on each side.
        nInc_Lat = (MainPanel.pbData.Height - BDR_Y - BDR_Y) / (nLat_Max - nLat_Min)
        nInc_Lon = (MainPanel.pbData.Width - BDR_X - BDR_X) / (nLon_Max - nLon_Min)
        ' A factor of 1 leaves the scales as set and only computes the window corners and scroll
        ' bars.
        Call CalcScalingFactors(1, True)

        ' Restore the data limits
        nLat_Max = nTop
        nLat_Min = nBottom
        nLon_Max = nRight
        nLon_Min = nLeft

    End Sub

    ''' <summary>
    ''' Sets the view limits to the extent of every node in the top-level lists of listNodes, plus a
    ''' small margin; child lists and listProfile are not scanned. Without nodes it centres a box on
    ''' the aircraft if it is off screen, and otherwise leaves the limits alone.
    ''' </summary>
    Friend Sub GetDataBounds()

        Dim nDelta As Double
        Dim nTop As Double = 0
        Dim nBottom As Double = 0
        Dim nRight As Double = 0
        Dim nLeft As Double = 0

        ' Set the View to the outer limits of the currently loaded data
        If listNodes.Exists(Function(l) l.Nodes.Count > 0) Then

            ' Find the data limits
            nBottom = 90
            nTop = -90
            nLeft = 180
            nRight = -180

            For Each list As Nodes.Nodelist2 In listNodes
                For Each node As Nodes.Node In list.Nodes
                    If node IsNot Nothing Then
                        ' A margin in latitude degrees. For longitude it is divided by the cosine
                        ' to cover about the same ground distance, except beyond 85°, where the
                        ' cosine nears zero and the division is skipped.
                        nDelta = 6.361886669832779E-06
                        If node.Lat < nBottom Then nBottom = node.Lat - nDelta
                        If node.Lat > nTop Then nTop = node.Lat + nDelta
                        If Abs(node.Lat) < 85 Then nDelta /= Cos(node.Lat * DTR)
                        If node.Lon < nLeft Then nLeft = node.Lon - nDelta
                        If node.Lon > nRight Then nRight = node.Lon + nDelta
                    End If
                Next
            Next

        ElseIf Not IsOnScreen(nSim_Lat, nSim_Lon) Then

            ' Create a box around the Sim Aircraft Position

            nTop = nSim_Lat + 0.01
            nBottom = nSim_Lat - 0.01
            nRight = nSim_Lon + 0.01
            nLeft = nSim_Lon - 0.01

        Else
            ' No data and the aircraft on screen: the view keeps its limits.
            Exit Sub

        End If

        nLat_Max = nTop
        nLat_Min = nBottom
        nLon_Max = nRight
        nLon_Min = nLeft

    End Sub

    ''' <summary>
    ''' Update repaints only regions already invalidated, so earlier marks elsewhere stay; DrawData
    ''' then draws over the result.
    ''' </summary>
    Friend Sub UpdateDisplay()

        MainPanel.pbData.Update()
        Call DrawData()

    End Sub

    ''' <summary>
    ''' Redraws one node's marker after repainting pending regions.
    ''' </summary>
    Friend Sub UpdateDisplay(ByVal list As Nodes.Nodelist2, ByVal node As Integer)

        MainPanel.pbData.Update()
        Call DrawData(list, node)

    End Sub

    ''' <summary>
    ''' Refresh invalidates and repaints the whole control, wiping every earlier mark before the
    ''' full redraw.
    ''' </summary>
    Friend Sub RefreshDisplay()

        MainPanel.pbData.Refresh()
        Call DrawData()

    End Sub

    ''' <summary>
    ''' Draws the whole view: the triangles, every node list and its children with their lines, the
    ''' profile, the aircraft and the select box.
    ''' </summary>
    Friend Sub DrawData()

        ' A zero scale means no view has been set up yet.
        If MainPanel.Minimized() Or nInc_X = 0 Or nInc_Y = 0 Or bMaximumZoom Then Exit Sub

        ' The select box drawn last time is wiped before the new one is drawn.
        If rectSelect <> Rectangle.Empty Then
            ' Inflating by one pixel covers the outline's right and bottom edge, which
            ' DrawRectangle draws one pixel past the width and height. Update repaints that strip
            ' at once, so the old box is gone before drawing resumes.
            MainPanel.pbData.Invalidate(Rectangle.Inflate(rectSelect, 1, 1))
            rectSelect = Rectangle.Empty
            MainPanel.pbData.Update()
        End If

        ' Each top-level list is followed by its children and the profile comes last, so later
        ' lists draw over earlier ones; the node markers use the same order.
        Dim listAll As New List(Of Nodes.Nodelist2)
        For Each list As Nodes.Nodelist2 In listNodes
            listAll.Add(list)
            listAll.AddRange(list.Children)
        Next
        listAll.Add(listProfile)

        Using g As Graphics = MainPanel.pbData.CreateGraphics
            Using pen As New Pen(COLOR_TRIANGLE), brush As New SolidBrush(COLOR_TRIANGLE_FILL)
                ' Triangles go first, filled then outlined, so every line and marker lands on top
                ' of them.
                For Each tri As Triangulate.Triangle In listTriangles
                    Dim pts() As Point = tri.nodes.Select(Function(n) NodePoint(n.Lat, n.Lon)).ToArray
                    g.FillPolygon(brush, pts)
                    g.DrawPolygon(pen, pts)
                Next
            End Using

            For Each list As Nodes.Nodelist2 In listAll
                ' A single node gives no line; its marker is still drawn in the node pass at the
                ' end.
                If list.Nodes.Count > 1 Then
                    Using pen As New Pen(ListColor(list))
                        ' Sculpt lines use COLOR_LINE instead of the list colour; the other types
                        ' keep ListColor and change only the dash style.
                        If list.Type = TYPE_SCULPT Then
                            pen.Color = COLOR_LINE
                            pen.DashStyle = LINE_SCULPT
                        ElseIf list.Type = TYPE_BLEND Then
                            pen.DashStyle = LINE_BLEND
                        ElseIf list.Type = TYPE_HOLE Then
                            pen.DashStyle = LINE_HOLE
                        ElseIf list.Type = TYPE_CONTOUR Then
                            pen.DashStyle = LINE_CONTOUR
                        End If
                        Dim pts() As Point = list.Nodes.Select(Function(n) NodePoint(n.Lat, n.Lon)).ToArray
                        ' The profile bounds the triangulation, so it is drawn closed as Triangulate reads it.
                        If list.Closed Or list.Type = TYPE_PROFILE Then g.DrawPolygon(pen, pts) Else g.DrawLines(pen, pts)
                    End Using
                End If
            Next

            ' The aircraft: a ring with a line in the direction of its heading.
            If Communications.bConnected Then
                ' Heading runs clockwise from north and screen y grows downwards, hence sine for x
                ' and minus cosine for y; at heading 90 the line runs 21 pixels right of the ring.
                Dim pt As Point = NodePoint(nSim_Lat, nSim_Lon)
                Using pen As New Pen(COLOR_AC, 2)
                    g.DrawEllipse(pen, pt.X - SIZE_BLEND, pt.Y - SIZE_BLEND, SIZE_BLEND * 2, SIZE_BLEND * 2)
                    g.DrawLine(pen, pt.X, pt.Y, pt.X + CInt(Sin(nSim_Hdg * DTR) * SIZE_BLEND * 3), pt.Y - CInt(Cos(nSim_Hdg * DTR) * SIZE_BLEND * 3))
                End Using
                ' A square of 6 × 7 + 4 = 46 pixels centred on the aircraft, reaching 2 pixels
                ' past the 21-pixel heading line in every direction.
                rectAC = New Rectangle(pt.X - SIZE_BLEND * 3 - 2, pt.Y - SIZE_BLEND * 3 - 2, SIZE_BLEND * 6 + 4, SIZE_BLEND * 6 + 4)
            End If

            If bSelectBox Then
                ' Min and Max order the corners so a drag in any direction gives a positive width
                ' and height; the rectangle is kept so the next call can erase it.
                rectSelect = Rectangle.FromLTRB(Min(nCaptured_Mouse_X, nMouse_X), Min(nCaptured_Mouse_Y, nMouse_Y), Max(nCaptured_Mouse_X, nMouse_X), Max(nCaptured_Mouse_Y, nMouse_Y))
                Using pen As New Pen(COLOR_SELECTBOX)
                    pen.DashStyle = LINE_SELECTBOX
                    g.DrawRectangle(pen, rectSelect)
                End Using
            End If
        End Using

        ' Markers are drawn after the shared Graphics is disposed; each call to the overload opens
        ' its own.
        For Each list As Nodes.Nodelist2 In listAll
            For iNode As Integer = 0 To list.Nodes.Count - 1
                DrawData(list, iNode)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Longitude grows rightwards from nLon_Orig and latitude downwards from nLat_Orig, the
    ''' window's top-left corner. With nLat_Orig 11.1, a node at 10.5 and 500 pixels per degree, y
    ''' is 300.
    ''' </summary>
    Private Function NodePoint(ByVal nLat As Double, ByVal nLon As Double) As Point
        Return New Point(CInt((nLon - nLon_Orig) * nInc_Lon), CInt((nLat_Orig - nLat) * nInc_Lat))
    End Function

    Private Function ListColor(ByVal list As Nodes.Nodelist2) As Color
        Select Case list.Type
            Case TYPE_SCULPT : Return COLOR_SCULPT
            Case TYPE_BLEND : Return COLOR_BLEND
            Case TYPE_HOLE : Return COLOR_HOLE
            Case TYPE_PROFILE : Return COLOR_PROFILE
            ' Flat contours take the orange colour; any type not listed falls back to
            ' COLOR_DEFAULT.
            Case TYPE_CONTOUR : Return If(list.Flat, COLOR_FLAT, COLOR_CONTOUR)
        End Select
        Return COLOR_DEFAULT
    End Function

    ''' <summary>
    ''' Draws one node's marker: outlined crosses for sculpt nodes, rings for open contours, filled
    ''' dots for the rest. Colour goes by selection first, then mouse-over, then list type. A
    ''' missing list or an out-of-range index draws nothing.
    ''' </summary>
    Friend Sub DrawData(ByVal nodelist As Nodes.Nodelist2, ByVal iNode As Integer)

        Dim brush As SolidBrush = Nothing
        Dim g As Graphics
        Dim x As Integer
        Dim y As Integer

        ' Draws sculpting nodes & node list, plus blending points
        Dim pen As Pen = Nothing

        If Not MainPanel.Minimized() And nInc_X <> 0 And nInc_Y <> 0 And Not bMaximumZoom And (nodelist IsNot Nothing AndAlso iNode < nodelist.Nodes.Count) Then

            g = MainPanel.pbData.CreateGraphics
            x = CInt((nodelist.Nodes(iNode).Lon - nLon_Orig) * nInc_Lon)
            y = CInt((nLat_Orig - nodelist.Nodes(iNode).Lat) * nInc_Lat)

            ' Only sculpt lists and open contours get outline markers; closed contours fall to the
            ' filled branch.
            If (nodelist.Type = TYPE_SCULPT Or
                (nodelist.Type = TYPE_CONTOUR AndAlso Not nodelist.Closed)) Then

                If nodelist.Nodes(iNode).Selected Then
                    pen = New Pen(COLOR_SELECTED)
                ElseIf iNode = iNode_MouseOver AndAlso nodelist Is list_MouseOver Then
                    pen = New Pen(COLOR_HOVER)
                ElseIf nodelist.Type = TYPE_SCULPT Then
                    pen = New Pen(COLOR_SCULPT)
                ElseIf nodelist.Flat Then
                    pen = New Pen(COLOR_FLAT)
                Else
                    pen = New Pen(COLOR_CONTOUR)
                End If
                ' A cross with arms of 4 pixels each way, 9 pixels across.
                If nodelist.Type = TYPE_SCULPT Then
                    g.DrawLine(pen, x, y - SIZE_CROSSHAIR, x, y + SIZE_CROSSHAIR)
                    g.DrawLine(pen, x - SIZE_CROSSHAIR, y, x + SIZE_CROSSHAIR, y)
                Else
                    ' The first node of an open contour gets a ring twice as thick, marking where
                    ' its line starts.
                    If iNode = 0 Then pen.Width = 2
                    g.DrawEllipse(pen, x + OFFSET_NODE, y + OFFSET_NODE, SIZE_NODE, SIZE_NODE)
                End If

            Else

                If nodelist.Nodes(iNode).Selected Then
                    brush = New SolidBrush(COLOR_SELECTED)
                ElseIf iNode = iNode_MouseOver AndAlso nodelist Is list_MouseOver Then
                    brush = New SolidBrush(COLOR_HOVER)
                ElseIf nodelist.Type = TYPE_PROFILE Then
                    brush = New SolidBrush(COLOR_PROFILE)
                ElseIf nodelist.Type = TYPE_BLEND Then
                    brush = New SolidBrush(COLOR_BLEND)
                ElseIf nodelist.Type = TYPE_HOLE Then
                    brush = New SolidBrush(COLOR_HOLE)
                ElseIf nodelist.Flat Then
                    brush = New SolidBrush(COLOR_FLAT)
                Else
                    brush = New SolidBrush(COLOR_CONTOUR)
                End If

                If brush IsNot Nothing Then
                    ' Blend dots are drawn larger than the other nodes.
                    If nodelist.Type = TYPE_BLEND Then
                        g.FillEllipse(brush, x + OFFSET_BLEND, y + OFFSET_BLEND, SIZE_BLEND, SIZE_BLEND)
                    Else
                        g.FillEllipse(brush, x + OFFSET_NODE, y + OFFSET_NODE, SIZE_NODE, SIZE_NODE)
                    End If
                End If

                ' Draw the profile line:
                If listProfile.Nodes.Count > 0 Then
                    pen = New Pen(COLOR_PROFILE)
                    For iNode = 0 To listProfile.Nodes.Count - 1
                        x = CInt((listProfile.Nodes(iNode).Lon - nLon_Orig) * nInc_Lon)
                        y = CInt((nLat_Orig - listProfile.Nodes(iNode).Lat) * nInc_Lat)
                        ' The brush used before is released before the next.
                        If brush IsNot Nothing Then brush.Dispose()
                        If listProfile.Nodes(iNode).Selected Then
                            brush = New SolidBrush(COLOR_SELECTED)
                        ElseIf iNode = iNode_MouseOver AndAlso listProfile Is list_MouseOver Then
                            brush = New SolidBrush(COLOR_HOVER)
                        Else
                            brush = New SolidBrush(COLOR_PROFILE)
                        End If
                        g.FillEllipse(brush, x + OFFSET_NODE, y + OFFSET_NODE, SIZE_NODE, SIZE_NODE)
                    Next
                End If

            End If

            ' Each call creates and releases its own Graphics, pen and brush.
            g.Dispose()
            If pen IsNot Nothing Then pen.Dispose()
            If brush IsNot Nothing Then brush.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Strict inequalities against the current window, so a point on an edge counts as off screen;
    ''' the result stays False unless every test passes.
    ''' </summary>
    Private Function IsOnScreen(ByVal nLat As Double,
                            ByVal nLon As Double) As Boolean

        ' Returns False if node is outside the current window
        If nLat < nLat_Orig AndAlso nLat > nLat_Bottom AndAlso
            nLon > nLon_Orig AndAlso nLon < nLon_Right Then IsOnScreen = True
    End Function

    ' Limit zoom to prevent windows errors
    Private Sub LimitZoom()

        ' Do not perform data zoom if maximum zoom has been exceeded
        bMaximumZoom = True

        MsgBox("Maximum zoom has been exceeded")

        ' Goes back to the last zoom value and records it as nZoom_Max. The Zoom(False, 1) that
        ' follows uses a factor of 1 / 2, halving nZoom and multiplying both scales by √0.5 ≈
        ' 0.707 while it rebuilds the window and scroll bars.
        nZoom = nZoom_Old
        nZoom_Max = nZoom_Old
        Call Zoom(False, 1) ' just to force recalculations
    End Sub

    ' Change the zoom level of the scenery data
    Friend Sub Zoom(ByVal bZoomIn As Boolean,
                            ByVal nChange As Single)

        ' Change the overall Scenery Data Zoom level
        Dim nChangeFactor As Single = 0
        Try

            ' Calc this before updating the Zoom value
            nZoom_Old = nZoom
            ' A step in is 1 + nChange and a step out is its reciprocal, so equal steps cancel:
            ' nChange 0.25 gives 1.25 in and 0.8 out. nZoom keeps their product, while the pixel
            ' scales grow by its square root, about 1.118 here.
            If bZoomIn Then
                nChangeFactor = 1 + nChange
            Else
                nChangeFactor = 1 / (1 + nChange)
            End If

            nZoom *= nChangeFactor
            CalcScalingFactors(nChangeFactor, True)

        Catch ex As OverflowException
            ' The scale was changed before the overflow, and goes back with the zoom.
            nInc_Lat /= Sqrt(nChangeFactor)
            nInc_Lon /= Sqrt(nChangeFactor)
            LimitZoom()
        End Try

    End Sub

    Private Sub ZoomPoint(ByRef x As Single,
                                 ByRef y As Single,
                                 ByVal kZoom As Double)
    End Sub

    ' Calculate the Lat/Lon limits being displayed
    Friend Sub CalcScalingFactors(ByVal kZoom As Double,
                                         ByVal bCalcScroll As Boolean)

        Dim nChange As Double
        Dim nLat_Span As Double
        Dim nLon_Span As Double
        Dim nBar As Integer
        Dim nStart_Lon As Double
        Dim nStart As Double

        ' Calculates the min and max latitudes and longitude to be displayed
        ' Also sets the scroll bar parameters
        nChange = Sqrt(kZoom)
        nInc_Lat *= nChange
        nInc_Lon *= nChange
        nLat_Cos = Cos(nLat_Ctr * DTR)
        ' Pixels per metre: a degree of latitude is 60 nautical miles, and a degree of longitude
        ' is that times the cosine of the centre latitude.
        nInc_X = nInc_Lon / (nLat_Cos * 60 * NM2M) ' m
        nInc_Y = nInc_Lat / DEG2M ' m

        ' Half the window in degrees. For example, 600 pixels at 500 pixels per degree span 0.6
        ' degrees each way, so a centre at 10.5 puts nLat_Orig at 11.1 and nLat_Bottom at 9.9.
        nLat_Span = MainPanel.pbData.Height / nInc_Lat / 2
        nLon_Span = MainPanel.pbData.Width / nInc_Lon / 2

        nLon_Orig = nLon_Ctr - nLon_Span
        nLat_Orig = nLat_Ctr + nLat_Span
        nLon_Right = nLon_Ctr + nLon_Span
        nLat_Bottom = nLat_Ctr - nLat_Span

        If bCalcScroll Then

            ' Vertical Scroll Setup
            nChange = BDR_Y / nInc_Lat ' Padding on the screen top/bottom

            ' The range reaches whichever is further, the padded data limits or the current
            ' window, so the view always lies inside it.
            nStart = Math.Max(nLat_Max + nChange, nLat_Ctr + nLat_Span)
            ' CInt throws OverflowException when this pixel length passes the Integer range at
            ' deep zoom; Zoom catches it.
            nBar = CInt((nStart - Math.Min(nLat_Min - nChange, nLat_Ctr - nLat_Span)) * nInc_Lat)
            ' Shown only when the range is longer than the view and some list is loaded.
            MainPanel.sb_V.Visible = (nBar > MainPanel.pbData.Height) And listNodes.Count > 0
            ' Maximum is set before Value. Value is the pixel offset of the view top below the
            ' range top, so it stays between 0 and Maximum. A large step is the view's height,
            ' which follows the window's size.
            MainPanel.sb_V.LargeChange = MainPanel.pbData.Height
            MainPanel.sb_V.Maximum = nBar
            MainPanel.sb_V.Value = CInt((nStart - nLat_Orig) * nInc_Lat)
            MainPanel.sb_V.Tag = MainPanel.sb_V.Value

            ' Horizontal Scroll Setup
            nChange = BDR_X / nInc_Lon ' Padding on the screen left/right
            ' The left end of the range; Value is the view's left edge measured from it in pixels.
            nStart_Lon = Math.Min(nLon_Min - nChange, nLon_Ctr - nLon_Span)
            nBar = CInt((Math.Max(nLon_Max + nChange, nLon_Ctr + nLon_Span) - nStart_Lon) * nInc_Lon)
            MainPanel.sb_H.Visible = (nBar > MainPanel.pbData.Width) And listNodes.Count > 0
            MainPanel.sb_H.LargeChange = MainPanel.pbData.Width
            MainPanel.sb_H.Maximum = nBar
            MainPanel.sb_H.Value = CInt((nLon_Orig - nStart_Lon) * nInc_Lon)
            MainPanel.sb_H.Tag = MainPanel.sb_H.Value

        End If

    End Sub

End Module
