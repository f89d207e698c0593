' Startup and window plumbing for the main form: Form_Load restores the saved window bounds, wires
' the map's scroll bars and timers, fills the terrain type list, then opens a file named on the
' command line or the last file loaded, or else starts a new project. Initialize runs early in
' Form_Load because it creates the timers and scroll bars that later lines wire up and reads the
' settings the rest of the load uses. A 100 ms one-shot startup timer holds the simulator
' connection and update check until the load has finished. DefWndProc hands the simulator's window
' message to MessageForSimconnect, and closing stores the bounds and writes the settings back.
Option Explicit On
Option Strict On

Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.Win32

Partial Public Class MainPanel
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' SimConnect posts this message to the window when data is waiting; the value is WM_USER
    ''' (&amp;H400) plus 2.
    ''' </summary>
    Friend Const WM_USER_SIMCONNECT As Integer = &H402 '1026

    ''' <summary>
    ''' Messages with this number are consumed here and never reach the base handler; all others get
    ''' default processing.
    ''' </summary>
    Protected Overrides Sub DefWndProc(ByRef m As Message)
        '   Listen for operating system messages.
        If m.Msg = WM_USER_SIMCONNECT Then
            ' Handle SimConnect messages in the usual manner
            MessageForSimconnect()
            Return
        End If

        MyBase.DefWndProc(m)
    End Sub

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim strName As String = ""

        FindFSVersions()
        ' This call must come before the AddHandler and scroll bar lines below, because it creates
        ' the timers and scroll bars they use.
        Initialize()

        listAC_Captured.Type = NodeType.tNode_AC
        listProfile.Type = NodeType.tNode_P

        ' Comparing with Nothing compares with an all-zero Rectangle, so bounds are restored only
        ' when a non-empty size and position were saved.
        If rectForm <> Nothing Then
            Location = rectForm.Location
            Size = rectForm.Size
        End If

        AddHandler tmrSlew.Tick, AddressOf SlewAC
        AddHandler tmrZoom.Tick, AddressOf ZoomByTime

        nData_Top = pbData.Location.Y
        ' The bounds are inclusive pixel positions: a top of 30 and a height of 400 give a bottom
        ' of 429.
        nData_Bottom = nData_Top + pbData.Height - 1
        nData_Left = pbData.Location.X
        nData_Right = pbData.Location.X + pbData.Width - 1

        pbData.Controls.AddRange(New Control() {sb_H})
        sb_H.Dock = DockStyle.Bottom
        sb_H.LargeChange = pbData.Width
        sb_H.SmallChange = 10

        pbData.Controls.AddRange(New Control() {sb_V})
        sb_V.Dock = DockStyle.Right
        sb_V.LargeChange = pbData.Height
        sb_V.SmallChange = 10

        ' The tick handler stops and disposes this timer, so it fires only once.
        AddHandler tmrStartup.Tick, AddressOf tmrStartup_Tick
        tmrStartup.Interval = 100
        tmrStartup.Enabled = True

        MakeTitle()

        lbFileSelect.Visible = False
        Init_DataView(True)

        list_Captured = Nothing
        iNode_Captured = -1
        bDrag = False

        bSlew = False

        With cbPolyType
            For Each strName In FlattenTypeList(.DropDownWidth)
                cbPolyType.Items.Add(strName)
            Next strName
        End With

        ' An empty Guid means no default terrain was saved, so the first list entry becomes the
        ' default and its Guid is stored.
        If guidTerrain_Default = Guid.Empty Then
            cbPolyType.SelectedIndex = 0
            guidTerrain_Default = GetTerrainGuid(cbPolyType.Text)
        Else
            cbPolyType.Text = GetTerrainName(guidTerrain_Default)
        End If
        ' The box is sized to its current text plus 15 pixels of margin.
        cbPolyType.Width = GetStringWidth(cbPolyType.Text) + 15

        CursorPos()
        DisplayArea()
        Dim sPath_File As String = ""
        ' A file named on the command line takes precedence over the load-on-startup setting.
        If My.Application.CommandLineArgs.Count > 0 Then
            sPath_File = My.Application.CommandLineArgs(0)
        Else
            If bLoadOnStartup = True And sPath_LastFileLoaded <> "" Then
                sPath_File = sPath_LastFileLoaded
            End If
        End If

        If sPath_File <> "" Then

            If sPath_File.EndsWith(".sbx", StringComparison.OrdinalIgnoreCase) Then
                ' The path travels to the handler in its menu text box, as a recent-file pick does.
                tbProjects_sbx.TextBox.Text = sPath_File
            ElseIf sPath_File.EndsWith(".adx", StringComparison.OrdinalIgnoreCase) Then
                ' The path is passed as the sender argument.
                mnuIE_ImportADE_Click(sPath_File, Nothing)
            ElseIf sPath_File.EndsWith(".tsd", StringComparison.OrdinalIgnoreCase) Then
                tbProjects_tsd.TextBox.Text = sPath_File
            ElseIf sPath_File.EndsWith(".tsp", StringComparison.OrdinalIgnoreCase) Then
                ' Profile files are refused at startup because no node data has been loaded yet.
                MsgBox("Node data must be  loaded before the profile")
            Else
                MsgBox("This file type not handled by Terrain Sculptor")
            End If
        Else
            btnNew_Click(Nothing, Nothing)
        End If
        EnableControls()

    End Sub
    ''' <summary>
    ''' Creates the timers and scroll bars that Form_Load sets up, reads TS.ini and shows the side
    ''' controls as read.
    ''' </summary>
    Private Sub Initialize()
        tmrSlew = New Timer
        tmrZoom = New Timer
        tmrStartup = New Timer
        sb_H = New HScrollBar
        sb_V = New VScrollBar

        ReadIniFile()
        If nSlewDistInc_M >= SLEW_FAST_M Then
            rbSlew_Fast.Checked = True
        ElseIf nSlewDistInc_M >= SLEW_MEDIUM_M Then
            rbSlew_Medium.Checked = True
        ElseIf nSlewDistInc_M >= SLEW_SLOW_M Then
            rbSlew_Slow.Checked = True
        Else
            rbSlew_Nudge.Checked = True
        End If
        rbHdgRef_AC.Checked = bSlewMode_Hdg
        rbHdgRef_Cardinal.Checked = Not bSlewMode_Hdg
        chkNoPauseAfterSlew.Checked = Not bPauseAfterSlew
        mnuOptions_LoadOnStartup.Checked = bLoadOnStartup
    End Sub

    Private Sub Form_Closing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The bounds are captured before saving so the next Form_Load can restore them.
        rectForm = Bounds
        SaveIniFile()
    End Sub

    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs)
        ' Stopping and disposing the timer makes this body run only once, after Form_Load has
        ' returned.
        tmrStartup.Stop()
        tmrStartup.Enabled = False
        tmrStartup.Dispose()
        OpenConnectionToSim()
        If Not bNoUpdateOnStartup Then CheckForUpdate(True, bNoUpdateOnStartup, False, True, bDevelopmentUpdates)
    End Sub

    Private Sub Form_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        ' Each activation recomputes the data bounds and the layout, then returns keyboard focus
        ' to the map.
        GetDataBounds()
        ConfigureDialog(False)
        EnableControls()
        pbData.Focus()

    End Sub


    Private Sub FormResized(sender As Object, e As EventArgs) Handles Me.Resize
        ConfigureDialog(True)
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        DrawData()
    End Sub

    ''' <summary>
    ''' The map is drawn again whenever a part of it is repainted, once the buffered paint is on the
    ''' screen. While a select box is dragged, the mouse moves draw it.
    ''' </summary>
    Private Sub pbData_Paint(sender As Object, e As PaintEventArgs) Handles pbData.Paint
        If Not bSelectBox Then BeginInvoke(New MethodInvoker(AddressOf DrawData))
    End Sub

End Class
