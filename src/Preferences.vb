Public Class Preferences

    Friend Sub Open()
        Dim frmPreferences As Preferences = Nothing

        frmPreferences = New Preferences
        frmPreferences.ShowDialog()
        ' A form shown with ShowDialog is not disposed when it closes, so it is released here.
        frmPreferences.Dispose() : frmPreferences = Nothing
    End Sub


    Private Sub Form_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Terrain Sculptor - Preferences"

        'display current settings on form
        rbFormat_Posn_D.Checked = sUnits_Posn.Equals("D")
        ' Setting Checked to True raises the CheckedChanged handlers below, so opening the dialog
        ' re-applies the stored setting and refreshes the display once.
        rbFormat_Posn_DM.Checked = sUnits_Posn.Equals("DM")
        rbFormat_Posn_DMS.Checked = sUnits_Posn.Equals("DMS")
        rbFormat_Posn_R.Checked = sUnits_Posn.Equals("R")

        ' StartsWith rather than Equals because SetUnits stores "Ft." and "M." with a trailing
        ' period.
        rbUnits_Elev_M.Checked = sUnits_Elev.StartsWith("M")
        rbUnits_Elev_Ft.Checked = sUnits_Elev.StartsWith("F")

        rbUnits_Dist_M.Checked = sUnits_Dist.StartsWith("M")
        rbUnits_Dist_Ft.Checked = sUnits_Dist.StartsWith("F")

        Call ConfigureDialog()
    End Sub


    '============================================================================
    'Place group boxes on the form so they look nice
    '============================================================================
    Private Sub ConfigureDialog()
        Dim nMaxLabel As Integer
        ' Padding follows the font height so the layout scales with the font; with FontHeight 13
        ' this is 13 \ 4 = 3.
        Dim nRPad As Integer = FontHeight \ 4
        Dim nPad As Integer = FontHeight
        Dim nFormWidth As Integer ' Final width of form
        Dim nThisHt As Integer
        Const nNumSettings As Integer = 4  'Number of position format options on the form.
        Dim rbUnits_Posn_tmp(nNumSettings - 1) As RadioButton

        'First, "normalize" the size of all the group boxes
        rbUnits_Posn_tmp(0) = rbFormat_Posn_D
        rbUnits_Posn_tmp(1) = rbFormat_Posn_DMS
        rbUnits_Posn_tmp(2) = rbFormat_Posn_DM
        rbUnits_Posn_tmp(3) = rbFormat_Posn_R

        Call ConfigureGroupBox(rbUnits_Posn_tmp, 2, True, gbFormat_Posn)

        ReDim rbUnits_Posn_tmp(1)
        rbUnits_Posn_tmp(0) = rbUnits_Elev_Ft
        rbUnits_Posn_tmp(1) = rbUnits_Elev_M
        Call ConfigureGroupBox(rbUnits_Posn_tmp, 1, False, gbUnits_Elev)

        ReDim rbUnits_Posn_tmp(1)
        rbUnits_Posn_tmp(0) = rbUnits_Dist_Ft
        rbUnits_Posn_tmp(1) = rbUnits_Dist_M
        Call ConfigureGroupBox(rbUnits_Posn_tmp, 1, False, gbUnits_Dist)

        'Now, adjust the positions of the labels and group boxes
        nMaxLabel = Math.Max(lblFormat_Posn.Width, lblUnits_Elev.Width) + nPad
        ' With both labels 91 wide and FontHeight 13, nMaxLabel is 104 and the form is 104 + 3 +
        ' box width + 13 wide.
        nFormWidth = nMaxLabel + nRPad + gbFormat_Posn.Width + nPad

        nThisHt = FontHeight
        ' The title is centred on the computed width, which becomes the client width at the end.
        lblDisplayFormats.Location = New Point((nFormWidth - lblDisplayFormats.Width) \ 2, nThisHt)
        nThisHt += FontHeight * 3 \ 2

        ' Labels are right-aligned so they all end at nMaxLabel, and this one is lowered one
        ' font height beside the two-row box.
        lblFormat_Posn.Location = New Point(nMaxLabel - lblFormat_Posn.Width, nThisHt + FontHeight)
        gbFormat_Posn.Location = New Point(lblFormat_Posn.Location.X + lblFormat_Posn.Width + nRPad, nThisHt)
        nThisHt += gbFormat_Posn.Height + FontHeight

        lblUnits_Elev.Location = New Point(nMaxLabel - lblUnits_Elev.Width, nThisHt)
        ' The box is raised one font height so its row of buttons lines up with the label.
        gbUnits_Elev.Location = New Point(lblUnits_Elev.Location.X + lblUnits_Elev.Width + nRPad, nThisHt - FontHeight)
        ' The row step uses the distance box height; both unit boxes are configured with the same
        ' arguments.
        nThisHt += gbUnits_Dist.Height

        lblUnits_Dist.Location = New Point(nMaxLabel - lblUnits_Dist.Width, nThisHt)
        gbUnits_Dist.Location = New Point(lblUnits_Dist.Location.X + lblUnits_Dist.Width + nRPad, nThisHt - FontHeight)

        ' The last box starts one font height above nThisHt, so adding its height leaves a
        ' one-font-height bottom margin.
        Me.ClientSize = New Size(nFormWidth, nThisHt + gbUnits_Dist.Height)
    End Sub


    '============================================================================
    'Force the entry in textboxes to be read when the user presses Enter.
    '============================================================================
    Private Sub tb_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then Me.Focus()
    End Sub


    '************************************************************************************
    '***   SETTING CHANGES   *******************************************************
    '************************************************************************************
    Private Sub rbFormat_Posn_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbFormat_Posn_DMS.CheckedChanged, rbFormat_Posn_DM.CheckedChanged, rbFormat_Posn_D.CheckedChanged, rbFormat_Posn_R.CheckedChanged
        'change setting
        'A radio button group, so when the checkmark is moved to a new option,
        'the sender object will be the new option
        If sender Is rbFormat_Posn_D And rbFormat_Posn_D.Checked Then
            sUnits_Posn = "D"
        ElseIf sender Is rbFormat_Posn_DM And rbFormat_Posn_DM.Checked Then
            sUnits_Posn = "DM"
        ElseIf sender Is rbFormat_Posn_DMS And rbFormat_Posn_DMS.Checked Then
            sUnits_Posn = "DMS"
        Else
            sUnits_Posn = "R"
        End If

        RefreshDisplay()

        'refresh cursor position so cursor info will update, even if the cursor doesn't move
        Call MainPanel.CursorPos()
    End Sub


    '========================================================================
    Private Sub rbUnits_Elev_CheckChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbUnits_Elev_M.CheckedChanged, rbUnits_Elev_Ft.CheckedChanged
        If CType(sender, RadioButton).Checked Then   'Use Checked events to avoid getting two events for each change
            ' Only the newly checked button acts, so each change calls SetUnits once.
            Call SetUnits(True, sender Is rbUnits_Elev_Ft)
            Call RefreshDisplay()
        End If
    End Sub


    '========================================================================
    Private Sub rbUnits_Dist_CheckChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbUnits_Dist_M.CheckedChanged, rbUnits_Dist_Ft.CheckedChanged
        If CType(sender, RadioButton).Checked Then  'Use Checked events to avoid getting two events for each change
            Call SetUnits(False, sender Is rbUnits_Dist_Ft)
            ' A distance change also redraws the area, which an elevation change does not.
            Call MainPanel.DisplayArea()
            Call RefreshDisplay()
        End If
    End Sub


    '********************************************************************************
    '   SET_UNITS (Elevation or Distance, Feet or meters, different values for different distances.)
    '   This subroutine sets the variables and checks that determine the units used for
    '	Various elevations, altitudes, etc (bElev = True) or Various distances,
    '	extends, etc (bElev = False) are displayed and need to be specified.
    '	The labels on the form are also adjusted accordingly.
    '	If any other form objects require this information, it would be best to
    '	put the code to set the label text in the label property handlers and
    '	get and display labels using the variables and checks defined here.
    '********************************************************************************
    Friend Sub SetUnits(ByVal bElev As Boolean, ByVal bFt As Boolean)
        If bElev Then   'Elevation
            If bFt Then
                'Set variables
                k2M_Elev = FT2M
                sUnits_Elev = "Ft."
                ' Feet show one decimal and meters two, set together with the factor so they never
                ' disagree.
                sFormat_Elev = FORMAT_FT
            Else
                ' Meters use a factor of 1.0, so stored values pass through unchanged.
                k2M_Elev = 1.0
                sUnits_Elev = "M."
                sFormat_Elev = FORMAT_M
            End If

            'Always do this...
            MainPanel.lblGroundElev_Units.Text = Common.sUnits_Elev
        Else 'Distance
            If bFt Then
                'Set variables
                k2M_Dist = FT2M
                sUnits_Dist = "Ft."
                sFormat_Dist = FORMAT_FT
            Else
                k2M_Dist = 1.0
                sUnits_Dist = "M."
                sFormat_Dist = FORMAT_M
            End If
        End If
    End Sub
End Class
