' Builds a triangle mesh over the node lists. Triangulate_Profile or Triangulate_AutoBlend gathers
' the lists behind an outline list, and ProcessNodes turns them into candidate lines in the shared
' listLines_Flatten. It makes outline edges, triangulates each closed non-flat contour on its own,
' joins nodes across lists through MakeLines, and lets EliminateCrosses keep the shorter of any
' two crossing lines. MakeTriangles then uses up the lines and adds triangles to the shared
' listTriangles. Every phase checks the shared bAbort flag, and an abort clears the lines and
' triangles built so far.
Option Explicit On
Option Strict On

Imports Terrain_Sculptor.Nodes

Module Triangulate

    ''' <summary>
    ''' A candidate edge from node iNode_From of listFrom to node iNode_To of listTo. Lists are
    ''' compared by reference, and nodes by index within their list.
    ''' </summary>
    Friend Class Line
        Friend listFrom As Nodelist2
        Friend iNode_From As Integer
        Friend listTo As Nodelist2
        Friend iNode_To As Integer
        ''' <summary>
        ''' Squared length in metres, as computed in MakeLine. Sorting and the zero test only need
        ''' its order, so no root is taken. For example, offsets of 3 m and 4 m give 25.
        ''' </summary>
        Friend Dist As Single
        ''' <summary>
        ''' MakeTriangles, through LineUsed, sets this when a line first borders a triangle and
        ''' removes the line on its second use. An interior line therefore borders at most two
        ''' triangles.
        ''' </summary>
        Friend Used As Boolean = False
        ''' <summary>
        ''' Outline edges skip the crossing tests in MakeLine and EliminateCrosses. LineUsed removes
        ''' them on their first use, so each borders one triangle.
        ''' </summary>
        Friend Enclosure As Boolean

        Friend Sub New(listFrom_ As Nodelist2, iNode_From_ As Integer, _
                       listTo_ As Nodelist2, iNode_To_ As Integer, _
                       Dist_ As Single, bEnclosure As Boolean)
            listFrom = listFrom_
            iNode_From = iNode_From_
            listTo = listTo_
            iNode_To = iNode_To_
            Dist = Dist_
            Enclosure = bEnclosure
        End Sub
    End Class

    ''' <summary>
    ''' Orders lines by ascending squared length so that EliminateCrosses tests the shorter lines
    ''' first and keeps them. List.Sort is not stable, so lines of equal length can end up in any
    ''' order.
    ''' </summary>
    Public Class Compare_Dist
        Implements IComparer(Of Line)

        Public Function Compare(x As Line, y As Line) As Integer Implements IComparer(Of Line).Compare
            Return (x.Dist.CompareTo(y.Dist))
        End Function
    End Class

    ''' <summary>
    ''' Holds three corner nodes and the terrain Guid given to the triangle by MakeTriangles.
    ''' </summary>
    <Serializable()> _
    Friend Class Triangle
        Friend nodes As List(Of Node)
        Friend Terrain As Guid

        Friend Sub New(node_0 As Node, node_1 As Node, node_2 As Node)
            nodes = New List(Of Node)
            nodes.Add(node_0)
            nodes.Add(node_1)
            nodes.Add(node_2)
        End Sub

        ''' <summary>
        ''' MemberwiseClone is shallow, so the copy shares the same nodes list object as the
        ''' original.
        ''' </summary>
        Friend Function Clone() As Triangle
            Return CType(MemberwiseClone(), Triangle)
        End Function
    End Class

    ''' <summary>
    ''' Shared line pool: ProcessNodes fills it, MakeTriangles empties it as lines are used up, and
    ''' it is cleared on abort.
    ''' </summary>
    Friend listLines_Flatten As New List(Of Line)

    ''' <summary>
    ''' Warns when a sculpt node lies outside listProfile, then triangulates with listProfile as the
    ''' outline. Returns True only when all phases finish with no abort and no exception; if the
    ''' user declines the warning it returns False.
    ''' </summary>
    Friend Function Triangulate_Profile() As Boolean

        Dim iList As Integer, iNode As Integer
        Dim bProcessSuccess As Boolean = False
        Dim bNodesOutsideProfile As Boolean = False

        Dim listNodeList As New List(Of Nodelist2)

        ' The triangle list and the abort flag are shared with earlier runs and with every phase,
        ' so both are reset before any work is done.
        listTriangles.Clear()
        bAbort = False

        Try

            'test if all Sculpt nodes within bounds of profile
            For iList = 0 To listNodes.Count - 1
                ' Only sculpt nodes are checked, and the search stops at the first one outside, so
                ' only that node is selected.
                If listNodes(iList).Type = TYPE_SCULPT Then
                    For iNode = 0 To listNodes(iList).Nodes.Count - 1
                        If Not PtInPoly(listNodes(iList).Nodes(iNode), listProfile.Nodes) Then
                            bNodesOutsideProfile = True
                            Nodes.Node_SelectSingle(listNodes(iList), iNode, True, True)
                            Exit For
                        End If
                    Next iNode
                    If bNodesOutsideProfile Then Exit For
                End If
            Next iList

            ' Declining leaves the Try before the progress bar opens or bTriangulating is set, so
            ' the result stays False.
            If bNodesOutsideProfile Then
                If MsgBox("One or mode Sculpt nodes lies outside the bounds of the blend area or very close to a Blend node. This may cause certain areas not to be triangulated.  Continue", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                    Exit Try
                End If
            End If

            'Init progress bar
            ProgressBar.NewProgressBar_1(0, "", "")
            bTriangulating = True

            ' The profile is placed at index 0, so its outline edges are the first lines added to
            ' listLines_Flatten.
            listNodeList.Add(listProfile)

            'triangulate 
            For iList = 0 To listNodes.Count - 1
                ' Blend lists are left out, but their children are still added.
                If listNodes(iList).Type <> TYPE_BLEND Then listNodeList.Add(listNodes(iList))
                If listNodes(iList).Children.Count > 0 Then
                    listNodeList.AddRange(listNodes(iList).Children)
                End If
            Next iList

            ' The Boolean result is not used; the abort state is read from bAbort below.
            ProcessNodes(listNodeList)

            ' With bPB True this drives the progress bar. It uses up and empties listLines_Flatten
            ' as triangles are formed.
            If bAbort = False Then MakeTriangles(listTriangles, listLines_Flatten, True)

            bProcessSuccess = Not bAbort
            ' After an abort, no partial lines are left for a later run.
            If bAbort Then listLines_Flatten.Clear()

            ProgressBar.CloseProgressBar_1()

        Catch ex As Exception
            ' Any exception counts as failure; bTriangulating is still reset below.
            bProcessSuccess = False
        End Try

        bTriangulating = False

        Triangulate_Profile = bProcessSuccess


    End Function

    ''' <summary>
    ''' Triangulates all non-blend lists inside a rectangle that bounds their nodes, with no
    ''' user-drawn profile. Blend lists are removed from listNodes for good. Unlike
    ''' Triangulate_Profile, child lists are not added.
    ''' </summary>
    Friend Function Triangulate_AutoBlend() As Boolean

        Dim bProcessSuccess As Boolean = False
        Dim listNodeList As New List(Of Nodelist2)
        Dim Nodelist As New Nodelist2
        Dim maxlat As Double, minlat As Double    'Profile extremeties
        Dim minLong As Double
        Dim maxlong As Double

        listTriangles.Clear()
        bAbort = False

        Try

            'Init progress bar
            ProgressBar.NewProgressBar_1(0, "", "")
            bTriangulating = True

            ' Walked backwards so RemoveAt does not shift lists not yet visited. Blend lists are
            ' removed from listNodes itself, and listNodeList ends in reverse order.
            For iList As Integer = listNodes.Count - 1 To 0 Step -1
                If listNodes(iList).Type <> TYPE_BLEND Then
                    listNodeList.Add(listNodes(iList))
                Else
                    listNodes.RemoveAt(iList)
                End If
            Next iList

            ' The extremes start at the opposite limits so that the first node sets them. If no
            ' list has any nodes, they keep these limit values and the rectangle is built from
            ' them.
            maxlat = Double.MinValue
            minlat = Double.MaxValue
            maxlong = Double.MinValue
            minLong = Double.MaxValue
            For Each thisList As Nodelist2 In listNodeList
                For Each thisNode As Node In thisList.Nodes
                    If thisNode.Lat > maxlat Then maxlat = thisNode.Lat
                    If thisNode.Lat < minlat Then minlat = thisNode.Lat
                    If thisNode.Lon > maxlong Then maxlong = thisNode.Lon
                    If thisNode.Lon < minLong Then minLong = thisNode.Lon
                Next thisNode
            Next thisList

            'Make a rectangular polygon equal to the bounds of the profile
            Nodelist.Type = TYPE_PROFILE
            Nodelist.Closed = True

            ' Eight outline nodes at elevation 0 run from the corner at (maxlat, minLong), down
            ' the minLong side, along minlat, up maxlong and back along maxlat, with a node at
            ' each corner and each side midpoint. For lat 10..20 and lon 30..50 they are (20,30)
            ' (15,30) (10,30) (10,40) (10,50) (15,50) (20,50) (20,40).
            Nodelist.Nodes.Add(New Node(maxlat, minLong, 0))

            Nodelist.Nodes.Add(New Node((maxlat + minlat) / 2, minLong, 0))

            Nodelist.Nodes.Add(New Node(minlat, minLong, 0))
            Nodelist.Nodes.Add(New Node(minlat, (maxlong + minLong) / 2, 0))

            Nodelist.Nodes.Add(New Node(minlat, maxlong, 0))

            Nodelist.Nodes.Add(New Node((maxlat + minlat) / 2, maxlong, 0))

            Nodelist.Nodes.Add(New Node(maxlat, maxlong, 0))
            Nodelist.Nodes.Add(New Node(maxlat, (maxlong + minLong) / 2, 0))

            ' At index 0 and typed TYPE_PROFILE, the rectangle gets wrapped enclosure edges in
            ' ProcessNodes, and MakeLines never joins it to itself.
            listNodeList.Insert(0, Nodelist)

            ProcessNodes(listNodeList)

            If bAbort = False Then MakeTriangles(listTriangles, listLines_Flatten, True)

            bProcessSuccess = Not bAbort
            If bAbort Then listLines_Flatten.Clear()

            ProgressBar.CloseProgressBar_1()

        Catch ex As Exception
            bProcessSuccess = False
        End Try

        bTriangulating = False

        Triangulate_AutoBlend = bProcessSuccess


    End Function

    ''' <summary>
    ''' Runs in three passes. It copies holes and closed flat contours into listPolys with their
    ''' list elevation, adds each list's outline edges to listLines_Flatten (triangulating each
    ''' closed non-flat contour at once), and then joins the lists and removes crossings. Returns
    ''' False if bAbort was set.
    ''' </summary>
    Private Function ProcessNodes(nodelists As List(Of Nodelist2)) As Boolean

        Dim iList As Integer, listThis As Nodelist2
        Dim iNode As Integer, iNode2 As Integer
        Dim NewLine As Line = Nothing
        Dim listLinePoly As New List(Of Line)

        'Fixed polygons
        'fixed poly - flat or 1 elev
        listPolys.Clear()
        For iList = 0 To nodelists.Count - 1
            ' Each match is cloned, and every node of the clone gets the list's AllElev_M; the
            ' lists in nodelists are not changed here.
            If nodelists(iList).Type = TYPE_HOLE Or (nodelists(iList).Type = TYPE_CONTOUR And nodelists(iList).Closed And nodelists(iList).Flat) Then
                listPolys.Add(nodelists(iList).Clone)
                For iNode = 0 To listPolys(listPolys.Count - 1).Nodes.Count - 1
                    listPolys(listPolys.Count - 1).Nodes(iNode).Elev_M = nodelists(iList).AllElev_M
                Next iNode
            End If
        Next iList

        'Connect the nodes

        'initialise progress bar
        listLines_Flatten.Clear()
        ' The node total is used as the progress maximum for the connecting phase.
        Dim totalnodes As Integer = 0
        For Each thislist As Nodelist2 In nodelists
            totalnodes += thislist.Nodes.Count
        Next
        ProgressBar.UpdateProgressBar_1(totalnodes, 0, "Connecting nodes")

        'Main loop
        For iList = 0 To nodelists.Count - 1

            listThis = nodelists(iList)

            If ((listThis.Type = TYPE_CONTOUR) And listThis.Flat And listThis.Closed) OrElse _
            (listThis.Type = TYPE_PROFILE) OrElse _
            (listThis.Type = TYPE_HOLE) Then
                'makes line between every point to the next - ignore any dangling points
                For iNode = 0 To listThis.Nodes.Count - 1
                    listLines_Flatten.Add(MakeLine(listThis, iNode, listThis, (iNode + 1) Mod listThis.Nodes.Count, Nothing, -1, True))
                Next iNode
            ElseIf (listThis.Type = TYPE_CONTOUR) And listThis.Closed And Not listThis.Flat Then

                'Make lines between every nn to 1
                listLinePoly.Clear()
                ' The outline edges go into both pools: listLinePoly for this contour's own
                ' triangulation and listLines_Flatten for the main pass.
                For iNode = 0 To listThis.Nodes.Count - 1
                    listLinePoly.Add(MakeLine(listThis, iNode, listThis, (iNode + 1) Mod listThis.Nodes.Count, Nothing, -1, True))  'enclosure
                Next iNode
                listLines_Flatten.AddRange(listLinePoly)

                ' Tries every chord between non-adjacent nodes and keeps those that cross no line
                ' in listLines_Flatten and pass LineContained for this list.
                For iNode = 0 To listThis.Nodes.Count - 1
                    For iNode2 = iNode + 1 To listThis.Nodes.Count - 1
                        ' The first test skips neighbours, which are already edges. The second
                        ' skips the pair of node 0 and the last node, which is the closing edge.
                        ' With 5 nodes the chords tried are 0-2, 0-3, 1-3, 1-4 and 2-4.
                        If iNode2 > iNode + 1 Then
                            If iNode > 0 OrElse iNode2 < listThis.Nodes.Count - 1 Then  'eliminates bowtie link nodes
                                ' Crossing is tested against all of listLines_Flatten, including
                                ' lines from earlier lists, but not against the other chords in
                                ' listLinePoly; those are settled by EliminateCrosses next.
                                NewLine = MakeLine(listThis, iNode, listThis, iNode2, listLines_Flatten, listLines_Flatten.Count - 1, False)
                                If Not NewLine Is Nothing Then
                                    If LineContained(NewLine, listLines_Flatten, listThis) Then listLinePoly.Add(NewLine)
                                End If
                            End If
                        End If
                    Next iNode2
                Next iNode
                ' No progress ticks here. Shorter chords win over longer ones that cross them, and
                ' outline edges are never dropped.
                EliminateCrosses(listLinePoly, False)
                ' Triangles of a closed, non-flat contour list go into listTriangles here, before
                ' the main pass. MakeTriangles empties listLinePoly.
                MakeTriangles(listTriangles, listLinePoly, False)

            ElseIf listThis.Type = TYPE_CONTOUR Then

                ' Open contour lists get no closing edge. Their edges are not enclosure lines, so
                ' they are cross-checked and can border two triangles.
                For iNode = 0 To listThis.Nodes.Count - 2 'don't do last nn to first
                    ' With N nodes this gives N-1 edges; because iNode+1 never reaches Count, Mod
                    ' never wraps. Lists of 0 or 1 node give no edges.
                    listLines_Flatten.Add(MakeLine(listThis, iNode, listThis, (iNode + 1) Mod listThis.Nodes.Count, Nothing, -1, False))
                Next iNode
                listLines_Flatten.AddRange(listLinePoly)

            End If
        Next iList

        'now make normal lines connecting the polys - try from every nn to every other
        If Not bAbort Then MakeLines(nodelists, listLines_Flatten)

        'eliminate crosses
        If Not bAbort Then
            ' The progress maximum is reset to the line count, since EliminateCrosses ticks once
            ' per line it visits.
            ProgressBar.UpdateProgressBar_1(listLines_Flatten.Count, 0, "Eliminating overlaps")
            EliminateCrosses(listLines_Flatten, True)
        End If

        Return Not bAbort
    End Function

    ''' <summary>
    ''' Makes candidate lines from every node to every node of the same or a later list. MakeLine
    ''' tests each one only against the lines in listLines on entry, and the new lines are gathered
    ''' apart and appended at the end. Crossings among the new lines are therefore left for
    ''' EliminateCrosses.
    ''' </summary>
    Friend Sub MakeLines(ByRef listNodeLists As List(Of Nodelist2), ByRef listLines As List(Of Line))

        Dim iList_From As Integer, iList_To As Integer
        Dim iNode_From As Integer, iNode_To As Integer, ilines As Integer
        Dim thisLine As Line
        Dim listfrom As Nodelist2, listto As Nodelist2
        Dim linelist As New List(Of Line)

        For iList_From = 0 To listNodeLists.Count - 1   'try from every nodelist
            listfrom = listNodeLists(iList_From)

            ' Starting at iList_From visits each pair of lists once. A list is joined to itself
            ' only when it is not a hole, profile or contour, whose outline edges are already made.
            For iList_To = iList_From To listNodeLists.Count - 1    'to every other nodelist
                listto = listNodeLists(iList_To)

                If iList_From <> iList_To OrElse (listfrom.Type <> TYPE_CONTOUR AndAlso _
                                                  listfrom.Type <> TYPE_PROFILE AndAlso _
                                                  listfrom.Type <> TYPE_HOLE) Then

                    For iNode_From = 0 To listfrom.Nodes.Count - 1  'try from every nn to every other nn - where to = from + 1
                        ' Records the pool size before this from-node, so that a coincidence found
                        ' below can discard just the lines made from this node.
                        ilines = linelist.Count
                        If iList_From = iList_To Then
                            ' Within one list, starting at the next node makes each pair once and
                            ' never joins a node to itself.
                            iNode_To = iNode_From + 1
                        Else
                            iNode_To = 0
                        End If
                        For iNode_To = iNode_To To listto.Nodes.Count - 1
                            thisLine = MakeLine(listfrom, iNode_From, listto, iNode_To, listLines, listLines.Count - 1, False)
                            If Not thisLine Is Nothing Then
                                ' A zero-length line from a profile or contour node means it sits
                                ' on a node of listto. The lines made from this from-node so far
                                ' are discarded, and setting iNode_To to Count ends the inner
                                ' loop; lines from earlier from-nodes are kept.
                                If thisLine.Dist = 0 AndAlso (listfrom.Type = TYPE_PROFILE OrElse listfrom.Type = TYPE_CONTOUR) Then
                                    'check for coincident poly lines and remove
                                    Do While ilines < linelist.Count
                                        linelist.RemoveAt(ilines)
                                    Loop
                                    iNode_To = listto.Nodes.Count
                                Else
                                    ' Lines from non-sculpt lists, and lines between two sculpt
                                    ' lists, are always kept. A line from a sculpt list to any
                                    ' other list is kept only when LineContained against
                                    ' listProfile returns True.
                                    If listfrom.Type <> TYPE_SCULPT OrElse listto.Type = TYPE_SCULPT OrElse LineContained(thisLine, listLines, listProfile) Then
                                        linelist.Add(thisLine)
                                    End If
                                End If
                            End If
                            If bAbort Then Exit For
                        Next iNode_To
                        If bAbort Then Exit For
                    Next iNode_From
                    If bAbort Then Exit For
                End If
                ' Progress ticks once for each list pair visited, including pairs that are
                ' skipped.
                ProgressBar.IncProgressBar_1(1)
            Next iList_To
            If bAbort Then Exit For

        Next iList_From
        ' Appending only here is why the crossing tests above saw just the lines that existed on
        ' entry.
        listLines.AddRange(linelist)

    End Sub

    ''' <summary>
    ''' Returns a new Line with its squared length in metres, or Nothing if a non-enclosure line
    ''' crosses any of listLines(0..iCross_Top). Enclosure lines are never tested, so callers pass
    ''' Nothing and -1 for them. An iCross_Top of -1 also means no test.
    ''' </summary>
    Friend Function MakeLine(ByRef listFrom As Nodelist2, iNode_From As Integer, ByRef listTo As Nodelist2, _
                              iNode_To As Integer, ByRef listLines As List(Of Line), iCross_Top As Integer, bEnclosure As Boolean) As Line

        Dim lat, lon As Double

        MakeLine = Nothing

        'Make line
        lat = (listFrom.Nodes(iNode_From).Lat - listTo.Nodes(iNode_To).Lat) * DEG2M
        ' The longitude difference is also scaled by nLat_Cos. If the scaled offsets come out as 3
        ' and 4, Dist is 9 + 16 = 25.
        lon = (listFrom.Nodes(iNode_From).Lon - listTo.Nodes(iNode_To).Lon) * DEG2M * nLat_Cos
        MakeLine = New Line(listFrom, iNode_From, listTo, iNode_To, CSng((lat * lat) + (lon * lon)), bEnclosure)

        'Check for and reject if lines cross
        If Not bEnclosure Then
            If LinesCross(MakeLine, listLines, iCross_Top) Then MakeLine = Nothing
        End If

    End Function

    ''' <summary>
    ''' After sorting by length, each non-enclosure line is tested only against the lines before it,
    ''' which are shorter or equal and already kept. A line that crosses one of them is removed, and
    ''' the index is held so the line that moves into its place is tested next. For example,
    ''' crossing lines of Dist 4 and 9 sort to 0 and 1, and the 9 is removed. Index 0 is never
    ''' tested.
    ''' </summary>
    Friend Sub EliminateCrosses(lines As List(Of Line), bPB As Boolean)
        Dim i1 As Integer
        lines.Sort(New Compare_Dist)
        i1 = 1
        Do While i1 < lines.Count
            If Not lines(i1).Enclosure Then
                ' After a removal, i1 is stepped back so the shared increment below lands on the
                ' same slot again.
                If LinesCross(lines(i1), lines, i1 - 1) Then
                    lines.RemoveAt(i1)
                    i1 -= 1
                End If
            End If
            If bAbort Then Exit Do
            If bPB Then ProgressBar.IncProgressBar_1(1)
            i1 += 1
        Loop
    End Sub

    ''' <summary>
    ''' Returns False when an existing line from the same node index of listRef, together with that
    ''' node's neighbour, shows by the product tests that line leaves the polygon. Otherwise,
    ''' including for an empty pool, it returns True. The test only applies when both lines start in
    ''' listRef.
    ''' </summary>
    Friend Function LineContained(line As Line, ByRef listlines As List(Of Line), listRef As Nodelist2) As Boolean

        Dim i As Integer
        Dim thisline As Line

        For i = 0 To listlines.Count - 1
            thisline = listlines(i)
            ' Only the index is compared here; the reference checks on the next line make sure
            ' both indexes belong to listRef.
            If line.iNode_From = thisline.iNode_From Then
                If line.listFrom Is listRef AndAlso thisline.listFrom Is listRef Then
                    ' The sign of DotProduct_LL chooses which neighbour of the shared node is
                    ' tested: the next node if it is non-negative, the previous node if it is
                    ' negative.
                    If DotProduct_LL(line.listFrom.Nodes(line.iNode_From), _
                                     line.listTo.Nodes(line.iNode_To), _
                                     thisline.listTo.Nodes(thisline.iNode_To)) >= 0 Then
                        If CrossProduct_LL(line.listFrom.Nodes(line.iNode_From), _
                                           line.listTo.Nodes(line.iNode_To), _
                                           thisline.listFrom.Nodes((thisline.iNode_From + 1) Mod (thisline.listFrom.Nodes.Count))) > 0 Then
                            Return False
                        End If
                    Else
                        ' Adding Count before Mod wraps the index backwards: with 5 nodes, the
                        ' node before index 0 is index 4.
                        If CrossProduct_LL(line.listFrom.Nodes(line.iNode_From), _
                                           line.listTo.Nodes(line.iNode_To), _
                                           thisline.listFrom.Nodes((thisline.iNode_From + thisline.listFrom.Nodes.Count - 1) Mod (thisline.listFrom.Nodes.Count))) < 0 Then
                            Return False
                        End If
                    End If
                End If
            End If
        Next i

        Return True

    End Function

    ''' <summary>
    ''' Segment test on CrossProduct_LL signs: line crosses only if its two ends lie on opposite
    ''' sides of listline and listline's two ends lie on opposite sides of line. Any zero sign, such
    ''' as a shared endpoint or collinear points, counts as no crossing, so lines that meet at a
    ''' node never cross. For example, (0,0)-(2,2) crosses (0,2)-(2,0). An iBelow of -1 returns
    ''' False.
    ''' </summary>
    Private Function LinesCross(line As Line, ByRef listLines As List(Of Line), iBelow As Integer) As Boolean

        Dim cp_current As Integer = 0, cp As Integer, i As Integer, listline As Line
        Dim s As Double

        'Determine if given line crosses any line from 0 to iBelow

        For i = 0 To iBelow
            listline = listLines(i)
            s = CrossProduct_LL( _
                listline.listFrom.Nodes(listline.iNode_From), _
                listline.listTo.Nodes(listline.iNode_To), _
                line.listFrom.Nodes(line.iNode_From))
            cp = Math.Sign(s)
            If cp <> 0 Then 'if they don't line up
                cp_current = Math.Sign(CrossProduct_LL( _
                    listline.listFrom.Nodes(listline.iNode_From), _
                    listline.listTo.Nodes(listline.iNode_To), _
                    line.listTo.Nodes(line.iNode_To)))
                ' The sign taken first was non-zero, so a zero here ends the test for this
                ' listline with no crossing.
                If cp_current <> 0 AndAlso cp <> cp_current Then 'the ends of the line lie on opposite sides
                    cp = Math.Sign(CrossProduct_LL( _
                        line.listFrom.Nodes(line.iNode_From), _
                        line.listTo.Nodes(line.iNode_To), _
                        listline.listTo.Nodes(listline.iNode_To)))
                    If cp <> 0 Then
                        cp_current = Math.Sign(CrossProduct_LL(line.listFrom.Nodes(line.iNode_From), _
                                           line.listTo.Nodes(line.iNode_To), _
                                           listline.listFrom.Nodes(listline.iNode_From)))
                        If cp_current <> 0 And cp <> cp_current Then

                            Return True
                        End If
                    End If
                End If
            End If
        Next i

        ' No line up to iBelow was crossed.
        Return False

    End Function

    Friend Sub MakeTriangles(ByRef listTriangles As List(Of Triangle), ByRef listlines As List(Of Line), bPB As Boolean)

        Dim iline1 As Integer
        Dim iline2 As Integer
        Dim listFrom As Nodelist2, listTo As Nodelist2
        Dim listterrain As New List(Of String)
        Dim listLeft As Nodelist2
        Dim OppElev As Single
        Dim tri As Triangle
        Dim nlines0 As Integer

        nlines0 = listlines.Count
        If bPB Then ProgressBar.UpdateProgressBar_1(nlines0, 0, "Triangulating")
        'It makes more sense to try to do all the lines starting from each node rather than each line

        Do While (listlines.Count > 0)

            ' Zero-length base lines skip the search, but LineUsed below still handles them, so
            ' they are removed after at most two passes.
            If listlines(0).Dist > 0 Then

                Dim nodeLeft As Node
                ' The axis node itself is kept for Equals matching. Clones carry the elevation
                ' overrides, so a flat contour's AllElev_M never changes the stored nodes.
                Dim nodeAxis As Node = listlines(0).listFrom.Nodes(listlines(0).iNode_From)
                Dim nodeRight As Node = nodeAxis.Clone

                If listlines(0).listFrom.Type = TYPE_CONTOUR Then
                    If listlines(0).listFrom.Flat Then
                        nodeRight.Elev_M = listlines(0).listFrom.AllElev_M
                    End If
                End If

                ' nodePrevious stays unmodified for matching, while nodePrevious2 may take the
                ' flat-contour elevation and becomes the triangle corner.
                Dim nodePrevious As Node = listlines(0).listTo.Nodes(listlines(0).iNode_To).Clone
                Dim nodePrevious2 As Node = nodePrevious.Clone
                If listlines(0).listTo.Type = TYPE_CONTOUR Then
                    If listlines(0).listTo.Flat Then
                        nodePrevious2.Elev_M = listlines(0).listTo.AllElev_M
                    End If
                End If

                ' The terrain comes from the base's from end first, then its to end. If both are
                ' empty, the adjacent line and finally guidTerrain_Current are tried further on.
                Dim thisTerrain As Guid = GetLineTerrain(listlines(0), False)
                If thisTerrain = Guid.Empty Then thisTerrain = GetLineTerrain(listlines(0), True)

                iline1 = 1
                Do While iline1 < listlines.Count   'for every line but the first

                    If listlines(iline1).Dist > 0 Then 'ignore zero length lines

                        'this node is not given a terrain unless terrain is not assigned and boundary has been determined

                        listFrom = listlines(iline1).listFrom
                        Dim nodePrevious_L As Node = listFrom.Nodes(listlines(iline1).iNode_From)
                        listTo = listlines(iline1).listTo
                        Dim nodePrevious_R As Node = listTo.Nodes(listlines(iline1).iNode_To)

                        ' A line can meet the axis at either end; the other end becomes the third
                        ' corner.
                        If nodePrevious_R.Equals(nodeAxis) Then
                            nodeLeft = nodePrevious_L
                            listLeft = listFrom
                        ElseIf nodePrevious_L.Equals(nodeAxis) Then
                            nodeLeft = nodePrevious_R
                            listLeft = listTo
                        Else
                            nodeLeft = Nothing
                            listLeft = Nothing
                        End If

                        If Not nodeLeft Is Nothing Then

                            If thisTerrain = Guid.Empty Then 'no terrain assigned yet, try left
                                thisTerrain = GetLineTerrain(listlines(iline1), False)
                                If thisTerrain = Guid.Empty Then thisTerrain = GetLineTerrain(listlines(iline1), True)
                            End If

                            'does a cross-link exist?  Look from each successive prev node to this node
                            iline2 = 1
                            ' Looks for the closing line between the base's far node and nodeLeft,
                            ' in either direction.
                            Do While iline2 < listlines.Count

                                If listlines(iline2).Dist > 0 Then 'ignore zero length lines

                                    listFrom = listlines(iline2).listFrom
                                    nodePrevious_L = listFrom.Nodes(listlines(iline2).iNode_From)
                                    listTo = listlines(iline2).listTo
                                    nodePrevious_R = listTo.Nodes(listlines(iline2).iNode_To)

                                    ' When the closing line matches, the bowtie condition below
                                    ' still rejects the triangle if the base runs within one list
                                    ' that is also nodeLeft's list and is closed, flat and of
                                    ' TYPE_NONE.
                                    If (nodePrevious_L.Equals(nodePrevious) AndAlso nodePrevious_R.Equals(nodeLeft)) OrElse _
                                       (nodePrevious_R.Equals(nodePrevious) AndAlso nodePrevious_L.Equals(nodeLeft)) Then

                                        'eliminate bowtie link
                                        If Not (listlines(0).listFrom Is listlines(0).listTo AndAlso _
                                                listlines(0).listFrom Is listLeft AndAlso _
                                                listLeft.Type = TYPE_NONE AndAlso _
                                                listLeft.Closed AndAlso _
                                                listLeft.Flat) Then

                                            'Valid cross-link found
                                            OppElev = nodeLeft.Elev_M
                                            ' The Is tests show which end of the closing line
                                            ' nodeLeft came from, so that end's list decides
                                            ' whether the flat-contour AllElev_M replaces the
                                            ' node's own elevation.
                                            If nodeLeft Is nodePrevious_R AndAlso listTo.Type = TYPE_CONTOUR AndAlso listTo.Flat Then
                                                OppElev = listTo.AllElev_M
                                            ElseIf nodeLeft Is nodePrevious_L AndAlso listFrom.Type = TYPE_CONTOUR AndAlso listFrom.Flat Then
                                                OppElev = listFrom.AllElev_M
                                            End If

                                            ' Cloning before the elevation is set keeps the stored
                                            ' node unchanged.
                                            nodeLeft = nodeLeft.Clone

                                            nodeLeft.Elev_M = OppElev

                                            'Make triangle
                                            tri = New Triangle(nodeRight, nodePrevious2, nodeLeft)

                                            'trwap order to make sure triangle is wound anticlockwise
                                            If Not PolyWindingIsCCW_LL(tri.nodes) Then
                                                ' Swapping corners 1 and 2 turns (right, previous,
                                                ' left) into (right, left, previous), which reverses
                                                ' the winding.
                                                tri.nodes(2) = nodePrevious2
                                                tri.nodes(1) = nodeLeft
                                            End If

                                            'Only accept if triangle is empty - no nodes inside 
                                            If Not PtInTriangle(tri) Then
                                                ' A new triangle is rejected only if it has the same
                                                ' three corners, in the same order, as the last
                                                ' triangle added; earlier triangles are not checked.
                                                If listTriangles.Count = 0 OrElse Not ( _
                                                    tri.nodes(0).Equals(listTriangles(listTriangles.Count - 1).nodes(0)) AndAlso _
                                                    tri.nodes(1).Equals(listTriangles(listTriangles.Count - 1).nodes(1)) AndAlso _
                                                    tri.nodes(2).Equals(listTriangles(listTriangles.Count - 1).nodes(2))) Then

                                                    ' The fallback order is the adjacent line's from
                                                    ' end, then its to end, then guidTerrain_Current, so
                                                    ' a stored triangle always gets some terrain.
                                                    If thisTerrain = Guid.Empty Then
                                                        thisTerrain = GetLineTerrain(listlines(iline1), False)
                                                        If thisTerrain = Guid.Empty Then thisTerrain = GetLineTerrain(listlines(iline1), True)
                                                        If thisTerrain = Guid.Empty Then thisTerrain = guidTerrain_Current
                                                    End If
                                                    tri.Terrain = thisTerrain
                                                    listTriangles.Add(tri.Clone)

                                                    'remove used connected lines from list
                                                    LineUsed(Math.Max(iline1, iline2), listlines)
                                                    LineUsed(Math.Min(iline1, iline2), listlines)

                                                    'Restart
                                                    iline1 = listlines.Count
                                                    iline2 = listlines.Count
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                If bAbort Then Exit Do
                                iline2 += 1
                            Loop

                        End If
                    End If
                    If bAbort Then Exit Do
                    iline1 += 1

                Loop
            End If

            ' After an abort, clearing every pool makes the outer loop end at once, with nothing
            ' half-built left behind.
            If bAbort Then
                listlines.Clear()
                listLines_Flatten.Clear()
                listTriangles.Clear()
            Else
                ' Enclosure bases, and bases already used once, are removed here. Other bases are
                ' marked and stay at index 0 for one more pass.
                LineUsed(0, listlines)
            End If

            ' The progress position is set to the number of lines removed so far.
            If bPB Then ProgressBar.UpdateProgressBar_1(-1, nlines0 - listlines.Count, "")

        Loop

    End Sub

    ''' <summary>
    ''' Returns the terrain at one end of line, chosen by bTo. The result may be Guid.Empty, and
    ''' callers then try other sources.
    ''' </summary>
    Private Function GetLineTerrain(line As Line, bTo As Boolean) As Guid

        If bTo Then
            ' Contours and holes carry one terrain for the whole list. Other types carry it per node.
            If line.listTo.Type = TYPE_CONTOUR Or line.listTo.Type = TYPE_HOLE Then
                Return (line.listTo.Terrain)
            Else
                Return (line.listTo.Nodes(line.iNode_To).Terrain)
            End If
        Else
            If line.listFrom.Type = TYPE_CONTOUR Or line.listFrom.Type = TYPE_HOLE Then
                Return (line.listFrom.Terrain)
            Else
                Return (line.listFrom.Nodes(line.iNode_From).Terrain)
            End If
        End If

    End Function

    Private Sub LineUsed(iline As Integer, ByRef listlines As List(Of Line))

        ' Enclosure lines go after one use. Other lines are marked on their first use and removed
        ' on their second.
        If listlines(iline).Enclosure OrElse listlines(iline).Used Then
            listlines.RemoveAt(iline)
        Else
            listlines(iline).Used = True
        End If

    End Sub

    Private Function PtInTriangle(tri As Triangle) As Boolean

        ' A bounding box of the three corners screens nodes before the slower PtInPoly test.
        Dim nLat_Max As Double = Double.MinValue, nLat_Min As Double = Double.MaxValue, nLon_Max As Double = Double.MinValue, nLon_Min As Double = Double.MaxValue
        Dim vtx As Node
        Dim i As Integer

        'Find bounds of triangle
        For i = 0 To 2
            vtx = tri.nodes(i)
            If vtx.Lat < nLat_Min Then nLat_Min = vtx.Lat
            If vtx.Lat > nLat_Max Then nLat_Max = vtx.Lat
            If vtx.Lon < nLon_Min Then nLon_Min = vtx.Lon
            If vtx.Lon > nLon_Max Then nLon_Max = vtx.Lon
        Next i

        For Each thisList As Nodelist2 In listNodes
            ' Only nodes of sculpt lists are tested. Nodes of other lists may lie inside an
            ' accepted triangle.
            If thisList.Type = TYPE_SCULPT Then
                For Each thisNode As Node In thisList.Nodes
                    ' Strict tests skip a node exactly on the box edge.
                    If thisNode.Lat < nLat_Max AndAlso thisNode.Lat > nLat_Min AndAlso thisNode.Lon < nLon_Max AndAlso thisNode.Lon > nLon_Min Then
                        ' A node equal to a corner is not counted, so the triangle's own sculpt
                        ' corners don't reject it.
                        If Not thisNode.Equals(tri.nodes(0)) AndAlso Not thisNode.Equals(tri.nodes(1)) AndAlso Not thisNode.Equals(tri.nodes(2)) Then
                            If PtInPoly(thisNode, tri.nodes) Then Return True
                        End If
                    End If
                Next thisNode
            End If
        Next thisList
        ' No sculpt node in listNodes lies inside the triangle.
        Return False

    End Function

End Module
