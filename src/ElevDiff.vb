''' <summary>
''' Dialog listing the nodes in listNodes_ElevDiff. rectForm keeps the last position and size, and
''' an all-zero rectangle means none has been saved.
''' </summary>
Public Class ElevDiff
    ''' <summary>
    ''' Each call to Open replaces this with a new instance, so it refers only to the most recent
    ''' dialog.
    ''' </summary>
    Private Shared frmElevDiff As ElevDiff
    Friend Shared rectForm As Rectangle

    Public Sub New()

        InitializeComponent()
        AddHandler Me.FormClosing, AddressOf Form_Closing

    End Sub

    Friend Sub Open()

        ' Create an instance of the form and display it.

        frmElevDiff = New ElevDiff
        frmElevDiff.Show()

    End Sub

    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sItemText As String
        Dim nLen As Integer = 0

        Me.Text = "Significant Elevation differences"

        'Iterate through list of nodes and add to list and set length of list box just long enough to accommodate the longest entry
        Using gra As Graphics = MainPanel.CreateGraphics
            ' The list box rows must stay in the same order as listNodes_ElevDiff, because
            ' SelectedIndex is used directly as an index into that list.
            For Each nodeSel As Node In listNodes_ElevDiff
                sItemText = Geography.FormatPos(nodeSel.Lat, sUnits_Posn, True) & vbTab & Geography.FormatPos(nodeSel.Lon, sUnits_Posn, False)
                nLen = Math.Max(CInt(gra.MeasureString(sItemText, MainPanel.Font).Width), nLen)
                Me.lbElevDiff.Items.Add(sItemText)
            Next
        End Using
        ' The width is the widest measured entry plus 50 pixels of padding.
        lbElevDiff.Width = nLen + 50

        'Set the window position to the previous setting or in the centre of the screen
        If rectForm <> New Rectangle(0, 0, 0, 0) Then
            Me.Location = rectForm.Location
            Me.Size = rectForm.Size
        Else
            ' With no saved rectangle, the current size is only widened enough to fit the
            ' controls.
            ConfigureDialog()
        End If

    End Sub

    Private Sub Form_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        ConfigureDialog()

    End Sub

    ''' <summary>
    ''' The minimum width is the wider control plus one FontHeight per side, e.g. 240 + 13 + 13 =
    ''' 266. Setting ClientSize here raises Resize again, but the second pass finds the width
    ''' already big enough and stops.
    ''' </summary>
    Private Sub ConfigureDialog()

        'Resize the dialog to fit within the window, but never smaller than what's needed for the labels
        Me.ClientSize = New Size(Math.Max(Me.ClientSize.Width, Math.Max(Me.lblElevDiff.Width, Me.lbElevDiff.Width) + Me.FontHeight + Me.FontHeight), Me.ClientSize.Height)

        'Centre the labels horizontally
        Me.lblElevDiff.Location = New Point((Me.ClientSize.Width - Me.lblElevDiff.Width) \ 2, Me.FontHeight)
        Me.lbElevDiff.Location = New Point((Me.ClientSize.Width - Me.lbElevDiff.Width) \ 2, Me.FontHeight * 3)

    End Sub

    Private Sub lbElevDiff_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbElevDiff.SelectedIndexChanged
        Dim nodeSel As Node
        Dim iList As Integer
        Dim iNode As Integer

        ' SelectedIndex is -1 when the selection is cleared.
        If lbElevDiff.SelectedIndex >= 0 Then
            nodeSel = listNodes_ElevDiff(lbElevDiff.SelectedIndex)

            'Iterate through all nodes searching for the first occurence and select that node
            For iList = 0 To listNodes.Count - 1
                For iNode = 0 To listNodes(iList).Nodes.Count - 1
                    If listNodes(iList).Nodes(iNode).Lat = nodeSel.Lat AndAlso listNodes(iList).Nodes(iNode).Lon = nodeSel.Lon AndAlso listNodes(iList).Nodes(iNode).Elev_M = nodeSel.Elev_M Then
                        Node_SelectSingle(listNodes(iList), iNode, True, True)
                        RefreshDisplay()
                        Exit Sub
                    End If
                Next
            Next

        End If

    End Sub

    Private Sub Form_Closing(sender As Object, e As FormClosingEventArgs)
        ' The bounds are kept for the next opening and written to TS.ini.
        rectForm = Bounds
    End Sub
End Class
