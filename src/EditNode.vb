''' <summary>
''' A modal dialog for editing one node of a node list: its position, elevation and terrain, plus
''' the list's name. Open puts the list and node index in shared fields and then shows a new
''' instance, whose Form_Load reads them to fill the controls and lay out the form. Lost-focus
''' handlers check each text box and keep Save enabled only while latitude, longitude and elevation
''' all hold text. Save writes converted values into a clone of the node, updates the list's flat
''' state and hands the clone to Node_AddInsertUpdate. The last saved elevation text outlives each
''' dialog in a shared field.
''' </summary>
Public Class EditNode
    'Edit Node dialog
    Private Shared list As Nodelist2
    ''' <summary>
    ''' Shared, so the instance created in Open sees the values Open sets, and Form_Load depends on
    ''' them being set first.
    ''' </summary>
    Private Shared iNode As Integer
    Private nWidth_TerrainItems As Integer = 0
    ''' <summary>
    ''' Restored into tbElev when the user declines to change a flat contour's elevation.
    ''' </summary>
    Private sElev_Prev As String ' holds previous elevation value

    ''' <summary>
    ''' Shared, so the next dialog can prefill this text for a contour node that has no valid
    ''' elevation.
    ''' </summary>
    Private Shared sElev_LastEdit As String = "" ' holds last elevation entered during an edit

    ''' <summary>
    ''' The shared fields must be assigned before ShowDialog, because Form_Load runs inside
    ''' ShowDialog. The form is disposed once the modal call returns.
    ''' </summary>
    Friend Sub Open(list_ As Nodelist2, iNode_ As Integer)
        Dim dlgEdit As EditNode = Nothing

        dlgEdit = New EditNode

        list = list_
        iNode = iNode_
        dlgEdit.ShowDialog()
        dlgEdit.Dispose()
        dlgEdit = Nothing
    End Sub

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'configure form
        Me.Text = "Terrain Sculptor - Edit Node"
        lblElev.Text = "Elevation (" & sUnits_Elev & ")"

        'populate form with node's data
        tbListName.Text = list.Name
        tbLat.Text = FormatPos(list.Nodes(iNode).Lat, sUnits_Posn, True)
        tbLon.Text = FormatPos(list.Nodes(iNode).Lon, sUnits_Posn, False)
        ' A contour node at INVALID_ELEV shows the elevation text from the last saved edit
        ' instead of its own value.
        If list.Type = NodeType.Contour And list.Nodes(iNode).Elev_M = INVALID_ELEV Then
            tbElev.Text = sElev_LastEdit
        Else
            ' Elev_M holds metres and is divided by k2M_Elev to get display units. For example,
            ' Elev_M 100 with k2M_Elev 2 shows as 50, formatted by sFormat_Elev.
            tbElev.Text = (list.Nodes(iNode).Elev_M / k2M_Elev).ToString(sFormat_Elev)
        End If

        sElev_Prev = tbElev.Text
        ' Contour and linked-profile lists show the list's own terrain. Every other type shows the
        ' node's terrain.
        If list.Type = NodeType.Contour Or list.Type = NodeType.ProfileLinked Then
            cbTerrain.Text = GetTerrainName(list.Terrain)
        Else
            cbTerrain.Text = GetTerrainName(list.Nodes(iNode).Terrain)
        End If

        ' node type
        If list.Type = NodeType.Sculpt Then
            rbNodeType_Sculpt.Checked = True
        ElseIf list.Type = NodeType.Contour Then
            rbNodeType_Contour.Checked = True
        ElseIf list.Type = NodeType.Blend Then
            rbNodeType_Blend.Checked = True
        ElseIf list.Type = NodeType.Profile Then
            rbNodeType_Profile.Checked = True
        End If

        'update terrain type options
        Dim w As Integer = 0

        For Each sName As String In FlattenTypeList(cbTerrain.DropDownWidth)
            cbTerrain.Items.Add(sName)
            w = GetStringWidth(sName)
            ' The combo box only ever grows, so the longest name plus 15 pixels of padding fits.
            If w + 15 > cbTerrain.Width Then cbTerrain.Width = w + 15
        Next

        ' Runs after the items are added, because the layout reads cbTerrain.Width, which the loop
        ' may have widened.
        ConfigureDialog()
    End Sub

    ''' <summary>
    ''' Labels are right-aligned against xLabelStart and controls begin there. Each row starts below
    ''' the lower-left point returned for the previous row, and the client size comes from the
    ''' widest control and the button's position.
    ''' </summary>
    Private Sub ConfigureDialog()
        Dim spacing As Integer = FontHeight

        ' set left and top margins
        Dim yMargin As Integer = FontHeight \ 4

        ' node type
        ConfigureGroupBox({rbNodeType_Sculpt, rbNodeType_Contour, rbNodeType_Blend, rbNodeType_Profile},
                          1, True, gbNodeType)
        tbListName.Width = gbNodeType.Size.Width

        ' set left margin based on widest lable
        Dim xLabelStart As Integer = spacing + Math.Max(lblListName.Width,
                                                        Math.Max(lblNodeType.Width,
                                                        Math.Max(lblLat.Width,
                                                        Math.Max(lblLon.Width, lblElev.Width))))

        ' list name
        Dim x_control As Integer
        Dim leftLower As Point = ShowTextBox(tbListName, lblListName, xLabelStart,
                                             spacing, -yMargin, 0)

        ' node type
        Dim yCurrent As Integer = leftLower.Y + FontHeight \ 2
        ' The label sits left of xLabelStart by its width plus yMargin and is lowered 5/4 of a
        ' line to line up with the group box contents.
        lblNodeType.Location = New Point(xLabelStart - lblNodeType.Width - yMargin,
                                        yCurrent + FontHeight * 5 \ 4)
        gbNodeType.Location = New Point(xLabelStart, yCurrent)
        yCurrent += gbNodeType.Height + FontHeight

        ' lattitude
        leftLower = ShowTextBox(tbLat, lblLat, xLabelStart, yCurrent, -yMargin, 0)
        yCurrent = leftLower.Y

        ' longitude
        leftLower = ShowTextBox(tbLon, lblLon, xLabelStart, yCurrent + FontHeight \ 2, -yMargin, 0)
        yCurrent = leftLower.Y

        ' elevation
        leftLower = ShowTextBox(tbElev, lblElev, xLabelStart, yCurrent + FontHeight \ 2, -yMargin, 0)
        yCurrent = leftLower.Y

        ' terrain type
        leftLower = ShowComboBox(cbTerrain, lblTerrain, xLabelStart, yCurrent + FontHeight \ 2, -yMargin, 0)
        yCurrent = leftLower.Y

        ' find x-offset of right-side control
        x_control = xLabelStart + Math.Max(cbTerrain.Width,
                                           Math.Max(tbListName.Width,
                                           Math.Max(tbLat.Width,
                                           Math.Max(tbLon.Width, tbElev.Width)))) + spacing

        ' save button
        btnSave.Location = New Point((x_control - btnSave.Width) \ 2, yCurrent + FontHeight)
        ' The height ends one spacing below Save. The button is centred, so x_control 300 and a
        ' button width of 80 place it at x 110.
        Me.ClientSize = New Size(x_control, btnSave.Location.Y + btnSave.Height + spacing)
    End Sub

    Private Sub EnableControls()
        ' And evaluates all three comparisons. Any empty box disables Save.
        btnSave.Enabled = tbLat.Text <> "" And tbLon.Text <> "" And tbElev.Text <> ""
        ' Terrain is editable only for Sculpt, Contour and Blend lists, matching which types Save
        ' writes terrain for.
        lblTerrain.Enabled = list.Type = NodeType.Sculpt Or list.Type = NodeType.Contour Or list.Type = NodeType.Blend
        cbTerrain.Enabled = lblTerrain.Enabled
    End Sub

    Private Sub tb_KeyDown(sender As Object, e As KeyEventArgs) Handles tbLat.KeyDown, tbLon.KeyDown, tbElev.KeyDown
        ' Moving focus to a label raises LostFocus on the text box, which runs its validation.
        If e.KeyCode = Keys.Enter Then lblListName.Focus()
    End Sub

    Private Sub tbLat_LostFocus(sender As Object, e As EventArgs) Handles tbLat.LostFocus
        ' Focus is pulled back on invalid input, so the user cannot leave the field until it
        ' passes.
        If Not IsValidPositionInput(tbLat.Text, True) Then tbLat.Focus()
        EnableControls()
    End Sub

    Private Sub tbLon_LostFocus(sender As Object, e As EventArgs) Handles tbLon.LostFocus
        If Not IsValidPositionInput(tbLon.Text, True) Then tbLon.Focus()
        EnableControls()
    End Sub

    Private Sub tbElev_LostFocus(sender As Object, e As EventArgs) Handles tbElev.LostFocus
        If tbElev.Text <> "" Then
            If IsNumeric(tbElev.Text) Then
                ' AndAlso means the prompt appears only for flat lists. Answering No restores the
                ' last accepted text.
                If list.Flat AndAlso MsgBox("This node is part of a flat contour.  Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    tbElev.Text = sElev_Prev
                Else
                    sElev_Prev = tbElev.Text
                End If
            Else
                ' Non-numeric text keeps focus. Empty text may leave the field but leaves Save
                ' disabled.
                tbElev.Focus()
            End If
        End If
        EnableControls()
    End Sub

    Private Sub cbTerrain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbTerrain.SelectedIndexChanged
        ChangeNodeType(list, iNode, cbTerrain, cbTerrain.SelectedIndex)
        ' After ChangeNodeType the combo shows the list's terrain name rather than the selected
        ' item's text.
        cbTerrain.Text = GetTerrainName(list.Terrain)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim editedNode As Node = list.Nodes(iNode).Clone     'the list keeps its own node for Undo
        Dim fElev As Single

        ' check whether list will remain flat
        list.Flat = list.Flat And (Single.TryParse(tbElev.Text, fElev) _
            And Math.Abs(fElev * k2M_Elev - list.Nodes(iNode).Elev_M) <= 0.25)

        ' TryParse stores the display-unit value in Elev_M, and the next line converts it to
        ' metres. The list stays flat only if the new value is within 0.25 m of the stored one:
        ' 100.0 to 100.2 keeps it flat, while 100.3 does not.
        If Single.TryParse(tbElev.Text, editedNode.Elev_M) Then
            editedNode.Elev_M = editedNode.Elev_M * k2M_Elev
            editedNode.Lat = GetNumericPos(tbLat.Text, sUnits_Posn = "R")
            editedNode.Lon = GetNumericPos(tbLon.Text, sUnits_Posn = "R")
            If list.Type = NodeType.Sculpt Or list.Type = NodeType.Contour Or list.Type = NodeType.Blend Then
                editedNode.Terrain = GetFlattenTypeGuid(cbTerrain.Text)
            End If
            list.Name = tbListName.Text
            ' check whether list will remain flat
            list.Flat = list.Flat And Math.Abs(editedNode.Elev_M - list.Nodes(iNode).Elev_M) <= 0.25
            ' Once the list is no longer flat, AllElev_M is set to INVALID_ELEV.
            If Not list.Flat Then list.AllElev_M = INVALID_ELEV
            ' Only the clone is passed in. The list's existing node is left for this call to
            ' replace at iNode.
            Node_AddInsertUpdate(list, iNode, editedNode, False, False)
            RefreshDisplay()

            ' Saved only after a successful edit, for prefilling the next contour node that lacks
            ' an elevation.
            sElev_LastEdit = tbElev.Text
            Me.Close()
        Else
            ' The dialog stays open with focus on the elevation box so it can be corrected.
            MsgBox("Elevation is invalid")
            tbElev.Focus()
            Exit Sub
        End If
    End Sub
End Class
