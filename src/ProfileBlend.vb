''' <summary>
''' Profile state is Shared, so it lives across position updates and is not tied to one dialog
''' instance.
''' </summary>
Public Class ProfileBlend
    'Used to create a continuous elevation profile that blends nodes of multiple lists
    Private Const PROFILE_SPACING_M As Single = 15.24005 '50 feet
    Private Const DEFAULT_STRIP_CHANGE As Integer = 5
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   DECS FOR ELEVATION PROFILES                                                       '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Shared bMakeProfile As Boolean = False                'carrying on making profile for at least 1 list
    ''' <summary>
    ''' -1 makes the search in InitProfile start at list 0.
    ''' </summary>
    Private Shared iList_Blend As Integer = -1                'cycles through all blend lists in making profile
    Private Shared iNode_Blend As Integer = -1                'cycles through each node in a blend list
    Private Shared nBaseline_Start_Lat As Double = 0              'starting Lat of this baseline
    Private Shared nBaseline_Start_Lon As Double = 0              'starting Lng of this baseline
    Private Shared nBaseline_End_Lat As Double = 0              'ending Lat of this baseline
    Private Shared nBaseline_End_Lon As Double = 0              'ending Lng of this baseline
    Private Shared nBaseline_Len_M As Double = 0              'len of this baseline
    Private Shared nBaseline_Hdg As Double = 0              'hdg of this baseline
    ''' <summary>
    ''' The distance along the current baseline at which the aircraft is placed next.
    ''' </summary>
    Private Shared nProfile_Len_M As Double = 0              'used to determine where to put AC along baseline
    Private Shared nSpacing_M As Single = PROFILE_SPACING_M ''spacing between nodes
    Private Shared nStripChange As Integer = DEFAULT_STRIP_CHANGE 'amount slope of strip that will triger a change
    Private Shared nStrip_Len_M As Double                                'length of this strip of terrain
    Private Shared nStrip_Grade As Double                               'approximate slope across this strip
    Private Shared bLastNodeSaved As Boolean = False            'flag used to inidcate last node was saved to list
    ''' <summary>
    ''' The previous sample. Its elevation is the base for the next slope, and it is the node saved
    ''' when a strip ends.
    ''' </summary>
    Private Shared nodeLast As New Nodes.Node           'used to track last node used for smoothing
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   END DECS PROFILES                                                                 '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Friend Sub Open()
        Dim frmProfileBlend As ProfileBlend = Nothing


        frmProfileBlend = New ProfileBlend
        frmProfileBlend.ShowDialog()
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        frmProfileBlend.Dispose()
        frmProfileBlend = Nothing
    End Sub

    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Terrain Sculptor - Profile Blend(s)"
        lblSpacing.Text = "Sample Spacing (" & Common.sUnits_Dist & ")"
        ' Shown in the user's units and rounded. With a feet factor of 0.3048, 15.24005 m shows as
        ' 50.
        tbSpacing.Text = CInt(nSpacing_M / Common.k2M_Dist).ToString
        tbStrip.Text = (nStripChange).ToString
        ConfigureDialog()
    End Sub
    Private Sub Form_Closing(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosing

    End Sub

    Private Sub ConfigureDialog()
        Dim nHt As Integer = Me.FontHeight
        Dim nGap As Integer = Me.FontHeight \ 4
        Dim nWd As Integer
        Dim nPos_X As Integer
        Dim nPos_Y As Integer

        nPos_X = Math.Max(lblStrip.Width, lblSpacing.Width) + nHt + nGap
        nWd = nPos_X + tbSpacing.Width + nHt
        nPos_Y = ShowTextBox(tbSpacing, lblSpacing, nPos_X, Me.FontHeight, -nGap, 0).Y
        nPos_Y = ShowTextBox(tbStrip, lblStrip, nPos_X, nPos_Y + Me.FontHeight, -nGap, 0).Y
        btnGo.Location = New Point((nWd - btnGo.Width) \ 2, nPos_Y + Me.FontHeight)
        Me.ClientSize = New Size(nWd, btnGo.Location.Y + btnGo.Height + Me.FontHeight)
    End Sub

    Private Sub tb_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles tbSpacing.KeyDown, tbStrip.KeyDown
        If e.KeyCode = Keys.Enter Then
            lblStrip.Focus()
        End If
    End Sub

    Private Sub tbSpacing_LostFocus(sender As Object, e As System.EventArgs) Handles tbSpacing.LostFocus
        Dim nSample As Int32

        If tbSpacing.Text <> "" Then
            If Int32.TryParse(tbSpacing.Text, nSample) AndAlso nSample > 0 Then
                ' The entry is in the user's distance units and is stored in metres.
                nSpacing_M = nSample * Common.k2M_Dist
            Else
                MsgBox("Must be a positive integer")
                tbSpacing.Focus()
            End If
        Else
            tbSpacing.Text = CInt(nSpacing_M / Common.k2M_Dist).ToString
        End If
    End Sub

    Private Sub tbStrip_LostFocus(sender As Object, e As System.EventArgs) Handles tbStrip.LostFocus
        If tbStrip.Text <> "" Then
            ' On failure TryParse sets nStripChange to 0, so the threshold stays 0 until a valid
            ' number is entered.
            If Not Int32.TryParse(tbStrip.Text, nStripChange) Then
                MsgBox("Must be a positive integer")
                tbStrip.Focus()
            End If
        Else
            tbStrip.Text = nStripChange.ToString
        End If
    End Sub

    Private Sub btnGo_Click(sender As System.Object, e As System.EventArgs) Handles btnGo.Click
        '***************************************************************************************
        'Create NODELIST and NODES for profiling
        '***************************************************************************************
        iList_Blend = -1                      'flag to indicate not done
        ' Each run replaces any previous profile.
        Common.listProfile = New Nodes.Nodelist2 'using other list format
        Common.listProfile.Type = Nodes.NODELIST_TYPE.TERRAIN_PROFILE
        Common.listProfile.Name = "Blend Profile"

        InitProfile()
    End Sub

    ''' <summary>
    ''' Finds the next TERRAIN_NET list after iList_Blend, opens its progress bar and puts the
    ''' aircraft on its first node. When no list is left, it saves the profile. It is called again
    ''' each time a list finishes.
    ''' </summary>
    Private Sub InitProfile()
        Dim i As Integer                           'used as a counter

        ' A new bar is not created while one is still open or pending, so the previous list's bar
        ' must be closed first.
        If My.Forms.ProgressBar.IsProgressBarOpen_1 Then
            My.Forms.ProgressBar.CloseProgressBar_1()
        End If

        RefreshDisplay()
        'Now iterate through NODES to make PROFILE
        If Not Common.bAbort Then
            'look for next NODELIST with terrain to blend
            For i = iList_Blend + 1 To listNodes.Count - 1
                If listNodes(i).Type = Nodes.NODELIST_TYPE.TERRAIN_NET Then
                    iList_Blend = i
                    iNode_Blend = 0         'first node in list
                    'create progress bar for profile
                    My.Forms.ProgressBar.NewProgressBar_1(listNodes(iList_Blend).Nodes.Count, "Creating terrain elevation profile for Blend List " & (i + 1).ToString, "")
                    bMakeProfile = True                 'carry on creating profile for this list
                    ' No baseline length can exceed Double.MaxValue, so the first Profile_GoTo for
                    ' this list goes to the branch that sets up the first baseline from node 0.
                    nProfile_Len_M = Double.MaxValue  'will force initialization at start
                    bLastNodeSaved = False                  'indicate lastnode NOT saved to list
                    SetUserACPosn(listNodes(iList_Blend).Nodes(0).Lat, listNodes(iList_Blend).Nodes(0).Lon, nSim_Hdg, nSim_Alt_M, True, False)
                    Exit For
                End If
            Next

            ' After a For loop with no Exit For, i is listNodes.Count, or the start value if that
            ' was already past the end. Either way no list remains.
            If i >= listNodes.Count Then
                'save the profile since nothing more to blend
                Nodes.SaveProfile()
            End If
        Else
            ' The abort is cleared here so that the next run starts without it.
            bAbort = False
        End If
    End Sub

    Friend Sub UpdatePosn()
        'check for posn change only if profiling
        '***************************************************************************************
        'if making elevation profile, then process it
        '***************************************************************************************
        If bMakeProfile Then
            Profile_GoTo()
        End If
    End Sub

    Friend Sub Profile_GoTo()
        Dim nodeSim As New Nodes.Node    'current posn of simulator AC
        Dim i As Integer

        If Not bAbort Then
            nodeSim.Elev_M = nSim_GroundElev_M
            'setting latitude and longitude for node
            nodeSim.Lat = nSim_Lat
            nodeSim.Lon = nSim_Lon
            ' After the closing baseline, iNode_Blend equals Count, so the terrain is taken from
            ' node 0.
            If iNode_Blend < listNodes(iList_Blend).Nodes.Count Then
                nodeSim.Terrain = listNodes(iList_Blend).Nodes(iNode_Blend).Terrain
            Else
                nodeSim.Terrain = listNodes(iList_Blend).Nodes(0).Terrain
            End If

            'now a PROFILE point is available from SIMULATOR or LastNode prev
            'node if AC has passed it
            'if we are making a profile (beyond start end end), create a node for every PROFILE_SPACING_M
            If nProfile_Len_M < nBaseline_Len_M Then
                ' Slope is the rise over one sample spacing, as a fraction: a 0.762 m rise over
                ' 15.24 m gives 0.05, which is 5%.
                Dim nSlope As Double = (nSim_GroundElev_M - nodeLast.Elev_M) / nSpacing_M
                ' There are three cases. The first sample after a saved node starts a new strip. A
                ' slope that differs from the strip grade by more than nStripChange percentage
                ' points saves a node. Otherwise the sample is averaged into the strip grade.
                If bLastNodeSaved Then
                    'just saved a node, so start new strip
                    nStrip_Len_M = nSpacing_M
                    nStrip_Grade = nSlope
                    bLastNodeSaved = False
                ElseIf Math.Abs(nSlope - nStrip_Grade) * 100 > nStripChange Then
                    'change in strip so save node
                    bLastNodeSaved = True
                    ' The node saved is the previous sample, which is the last point still on the
                    ' old strip. With a strip grade of 0.02 and a slope of 0.08, (0.06 * 100) = 6
                    ' is more than the default 5, so a node is saved.
                    listProfile.Nodes.Add(nodeLast)
                Else
                    'in some strip, so recalc slope across strip: the mean of its samples
                    nStrip_Len_M += nSpacing_M
                    nStrip_Grade += (nSlope - nStrip_Grade) / (nStrip_Len_M / nSpacing_M)
                End If
                nodeLast = nodeSim
                ' Within 1.5 spacings of the baseline end, the next target jumps to the end point
                ' instead of stepping. With a 100 m baseline and 15.24 m spacing, 91.44 is more
                ' than 77.14, so the next target is 100 and the last step is 8.56 m.
                If nProfile_Len_M > nBaseline_Len_M - nSpacing_M * 1.5 Then
                    nProfile_Len_M = nBaseline_Len_M
                    ' The bar advances once per baseline finished. Its maximum is the list's node
                    ' count.
                    My.Forms.ProgressBar.IncProgressBar_1(1)
                Else
                    nProfile_Len_M += nSpacing_M
                End If
                MoveAC()
            ElseIf (iNode_Blend < listNodes(iList_Blend).Nodes.Count) Then
                ' The aircraft has not yet moved more than 0.00001 degrees (about 1.1 m of
                ' latitude) from the last sample. A stale report is therefore not taken as arrival
                ' at the baseline end, and the next update is awaited.
                If (nProfile_Len_M = nBaseline_Len_M) AndAlso (Math.Abs(nodeSim.Lat - nodeLast.Lat) <= 0.00001) AndAlso (Math.Abs(nodeSim.Lon - nodeLast.Lon) <= 0.00001) Then
                    ' In transition at end of baseline, getting readings joining baselines or if vecs were
                    ' changed so that end of 1st baseline does not matched start of 2nd baseline.
                    ' JUST WAIT!!!
                Else
                    'AC has past end of terrain line, so set up this node and the next terrian line
                    While (iNode_Blend < listNodes(iList_Blend).Nodes.Count)
                        'connected directly to a NODE and thus MUST be PROFILE, so save Elev
                        listProfile.Nodes.Add(nodeSim)
                        ' The baseline end point is always added, whatever the strip grades are,
                        ' and the next strip's first slope is taken from it.
                        bLastNodeSaved = True
                        nodeLast = nodeSim
                        'now get ready for next baseline for BLEND
                        'save old end node as new start node
                        nBaseline_Start_Lat = listNodes(iList_Blend).Nodes(iNode_Blend).Lat
                        nBaseline_Start_Lon = listNodes(iList_Blend).Nodes(iNode_Blend).Lon
                        'getting next baseline
                        iNode_Blend += 1             'inc to next node of this vector baseline
                        'may need blend that does loop, so will use %
                        i = iNode_Blend Mod listNodes(iList_Blend).Nodes.Count
                        'note that we are doing a blend profile of all vecs in this list and thus order can or may matter
                        'going to end of last baseline that was met
                        nBaseline_End_Lat = listNodes(iList_Blend).Nodes(i).Lat
                        ' When iNode_Blend equals Count, i wraps to 0, so the final baseline runs
                        ' from the last node back to the first.
                        nBaseline_End_Lon = listNodes(iList_Blend).Nodes(i).Lon
                        'get length and hdg for this vector or baseline
                        CalcDistAndHeading(nBaseline_Start_Lat, nBaseline_Start_Lon, nBaseline_End_Lat, nBaseline_End_Lon, nBaseline_Len_M, nBaseline_Hdg, False)
                        ' The first sample is one spacing in, or at the end point if the baseline
                        ' is shorter than one spacing.
                        nProfile_Len_M = Math.Min(nSpacing_M, nBaseline_Len_M)
                        'Profile actual start of the vector through this first pass
                        MoveAC()
                        ' Exit While means the body runs at most once per call, so only one
                        ' baseline is set up per position update.
                        Exit While
                    End While

                    bMakeProfile = (iNode_Blend <= listNodes(iList_Blend).Nodes.Count)
                End If
            Else
                bMakeProfile = False
                RefreshDisplay()
            End If
        Else
            ' On abort, the partial profile is discarded through the main panel's clear-profile
            ' handler, and iList_Blend is set past any list index.
            iList_Blend = Int32.MaxValue
            bMakeProfile = False
            bProfileChanged = False
            My.Forms.MainPanel.mnuNodes_ClearProfile_Click(Nothing, Nothing)
        End If

        ' A finished or aborted list pauses the simulator and hands over to InitProfile, which
        ' starts the next list or saves the profile.
        If Not bMakeProfile Then
            'pause SIM since profile of this list is finished
            Communications.PauseUserAC(-1)
            InitProfile()
        End If
    End Sub

    ''' <summary>
    ''' Places the aircraft by linear interpolation in latitude and longitude. At 30.48 m along a
    ''' 100 m baseline, it goes 0.3048 of the way from start to end. Altitude is capped at 10 m
    ''' above the last ground reading.
    ''' </summary>
    Private Sub MoveAC()
        Dim nFraction As Double

        ' A baseline of no length has its start and end at one place.
        If nBaseline_Len_M > 0 Then nFraction = nProfile_Len_M / nBaseline_Len_M

        SetUserACPosn(nBaseline_Start_Lat + (nBaseline_End_Lat - nBaseline_Start_Lat) * nFraction, nBaseline_Start_Lon + (nBaseline_End_Lon - nBaseline_Start_Lon) * nFraction, nBaseline_Hdg, Math.Min(nSim_Alt_M, nSim_GroundElev_M + 10), True, False)

    End Sub


End Class
