Imports FSUIPC
Imports System.Runtime.InteropServices

Module Communications_SimConnect

#Region "Variables/constants"

    Public Enum DataRequests As UInteger
        Request_1 = 1
    End Enum

    Enum StructDefinitions As UInteger
        structGetPosn = 1
        structSetPosn
    End Enum

    Enum Event_ID
        PAUSE_OFF = 1
        PAUSE_ON
        REFRESH_SCENERY
    End Enum

    Enum Group_ID
        GROUP_1 = 1
    End Enum

    Const GET_LAT As Integer = 0
    Const GET_LON As Integer = 1
    Const GET_ELEV As Integer = 2
    Const GET_HDG As Integer = 3
    Const GET_ALT As Integer = 4

    Const SET_LAT As Integer = 0
    Const SET_LON As Integer = 1
    Const SET_HDG As Integer = 3
    Const SET_ALT As Integer = 4

#Region "Win32 API declarations"
    Private Declare Auto Function FindWindow Lib "user32.dll" (lpClassName As String, lpWindowName As String) As IntPtr
#End Region

    ''' <summary>
    '''   Definitions for SimConnect
    ''' </summary>
    ''' 
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure structGetPosn
        ''' <summary>
        ''' The field order must match the order the values are added to structGetPosn in
        ''' InitSimConnectDataRequest, because SimConnect fills the struct in definition order with
        ''' no padding.
        ''' </summary>
        Public Latitude As Double     '8 bytes
        Public Longitude As Double    '16 bytes
        Public GroundElevation As Double     '24 bytes
        Public Heading As Double       '32 bytes
        Public Altitude As Double      '40 bytes
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
     Public Structure structSetPosn
        ''' <summary>
        ''' The field order must match the order the values are added to structSetPosn in
        ''' InitSimConnectDataRequest.
        ''' </summary>
        Public Latitude As Double     '8 bytes
        Public Longitude As Double    '16 bytes
        Public Heading As Double       '24 bytes
        Public Altitude As Double      '32 bytes
    End Structure

#End Region

    Private fsx_simconnect As Microsoft.FlightSimulator.SimConnect.SimConnect = Nothing

#Region "Open/Close Connection"
    ''' <summary>
    '''   Open the connection with the sim via SimConnect
    ''' </summary>
    ''' 
    Friend Function OpenConnection() As Boolean

        If fsx_simconnect Is Nothing Then
            Try

                'Open a connection to the sim
                fsx_simconnect = New Microsoft.FlightSimulator.SimConnect.SimConnect("Terrain Sculptor", MainPanel.Handle, 1026, Nothing, 0)
                bSimConnect = True
                bConnected = True

                'Initialise the connection
                InitSimConnectDataRequest()


            Catch ex As Exception
                ' Timer-driven retries while the panel is not focused fail without a message.
                If MainPanel.Focused Then MsgBox("Unable to connect with FS" & vbCrLf & vbCrLf & ex.Message)
            End Try
        End If
        ' Also true when a connection already existed. A failed attempt leaves the field Nothing.
        Return (Not fsx_simconnect Is Nothing)
    End Function

    ''' <summary>
    '''   Used to force processing of all messages in the queue from the sim
    ''' </summary>
    ''' 
    Friend Sub MessageForSimconnect()
        If (fsx_simconnect Is Nothing) = False Then
            Try
                ' The OnRecv handlers run only from inside this call, so queued sim data waits
                ' until it is made. Exceptions are swallowed so a failed read does not end the
                ' session.
                fsx_simconnect.ReceiveMessage()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    '''   Initialise the connection by defining the structures
    ''' </summary>
    ''' 
    Private Sub InitSimConnectDataRequest()

        AddHandler fsx_simconnect.OnRecvOpen, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvOpenEventHandler(AddressOf fsx_simconnect_OnRecvOpen)
        AddHandler fsx_simconnect.OnRecvQuit, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvQuitEventHandler(AddressOf fsx_simconnect_OnRecvQuit)
        AddHandler fsx_simconnect.OnRecvException, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvExceptionEventHandler(AddressOf fsx_simconnect_OnRecvException)

        'Configure the "GetPosn" data request
        fsx_simconnect.AddToDataDefinition(StructDefinitions.structGetPosn, "Plane Latitude", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0F, GET_LAT)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.structGetPosn, "Plane Longitude", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0F, GET_LON)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.structGetPosn, "Ground Altitude", "meters", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0F, GET_ELEV)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.structGetPosn, "Plane Heading Degrees True", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0F, GET_HDG)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.structGetPosn, "Indicated Altitude", "meters", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0F, GET_ALT)
        ' The definition must be registered before tmrComms_Tick_SimConnect requests it.
        fsx_simconnect.RegisterDataDefineStruct(Of structGetPosn)(StructDefinitions.structGetPosn)

        AddHandler fsx_simconnect.OnRecvSimobjectDataBytype, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvSimobjectDataBytypeEventHandler(AddressOf fsx_simconnect_OnRecvSimobjectDataBytype)

        'Define "SetPosn" data request - only set for those items are change (otherwise values may constantly rotate)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.structSetPosn, "Plane Latitude", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SET_LAT)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.structSetPosn, "Plane Longitude", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SET_LON)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.structSetPosn, "Plane Heading Degrees True", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SET_HDG)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.structSetPosn, "Indicated Altitude", "meters", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SET_ALT)

        fsx_simconnect.RegisterDataDefineStruct(Of structSetPosn)(StructDefinitions.structSetPosn)

        fsx_simconnect.MapClientEventToSimEvent(Event_ID.PAUSE_OFF, "pause_off")
        fsx_simconnect.MapClientEventToSimEvent(Event_ID.PAUSE_ON, "pause_on")
        fsx_simconnect.MapClientEventToSimEvent(Event_ID.REFRESH_SCENERY, "refresh_scenery")

    End Sub

    ''' <summary>
    '''   Callback to notify on opening the simConnect connection
    ''' </summary>
    ''' 
    Private Sub fsx_simconnect_OnRecvOpen(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_OPEN)
        ' Setting bConnected before SetUpTimer makes it poll every 100 ms and set bJustConnected.
        bConnected = True
        bSimConnect = True

        'Start the update-connection timer
        SetUpTimer()
    End Sub

    ''' <summary>
    '''   Callback to notify on receiving an exception in communications
    ''' </summary>
    ''' 
    Private Sub fsx_simconnect_OnRecvException(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_EXCEPTION)
        MsgBox("SimConnect exception """ & data.dwException.ToString & """received")
    End Sub

    ''' <summary>
    '''   Callback with the user aircraft's position, in reply to tmrComms_Tick_SimConnect's request
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvSimobjectDataBytype(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)
        Dim posn As structGetPosn = DirectCast(data.dwData(0), structGetPosn)
        Communications.SimPositionUpdate(posn.Latitude, posn.Longitude, posn.GroundElevation, posn.Heading, posn.Altitude)
    End Sub

    ''' <summary>
    '''   Callback to notify that FSX has closed
    ''' </summary>
    ''' 
    Private Sub fsx_simconnect_OnRecvQuit(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV)
        ' CloseConnection clears bConnected, so the next timer tick tries to reconnect.
        CloseConnection("")
    End Sub
#End Region


#Region "SimConnect messaging: Set/Get"
    ''' <summary>
    '''   Timer to cycle updating data at a regular interval
    ''' </summary>
    ''' 
    Friend Sub tmrComms_Tick_SimConnect()

        ' This only asks for data. The reply arrives later through OnRecvSimobjectDataBytype when
        ' messages are received. Radius 0 with the USER type returns the user aircraft only. Any
        ' failure closes the connection.
        Try
            'Process data request
            fsx_simconnect.RequestDataOnSimObjectType(DataRequests.Request_1, StructDefinitions.structGetPosn, 0, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_SIMOBJECT_TYPE.USER)
        Catch ex As Exception
            CloseConnection("FS not responding")
            Exit Sub
        End Try

    End Sub


    Friend Sub MoveUserAC_SimConnect(ByVal nLat As Double, ByVal nLon As Double, ByVal nHdg As Double, ByVal nAlt_M As Double)
        Dim data As New structSetPosn

        ' Set the data
        If (fsx_simconnect Is Nothing) = False Then
            ' The aircraft is unpaused before the position is set. Object id 0 is the user
            ' aircraft.
            fsx_simconnect.TransmitClientEvent(0, Event_ID.PAUSE_OFF, 0, Group_ID.GROUP_1, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)

            data.Latitude = nLat
            data.Longitude = nLon
            data.Heading = nHdg
            data.Altitude = nAlt_M
            fsx_simconnect.SetDataOnSimObject(StructDefinitions.structSetPosn, 0, 0, data)
        End If
    End Sub


    Friend Sub PauseUserAC_SimConnect(ByVal nPause As Integer)
        If (fsx_simconnect Is Nothing) = False Then
            Dim eventPause As Event_ID
            ' 0 unpauses and a positive value pauses. A negative value pauses only when
            ' bPauseAfterSlew is set; otherwise nothing is sent.
            If nPause = 0 Then
                eventPause = Event_ID.PAUSE_OFF
            ElseIf nPause > 0 Or bPauseAfterSlew Then
                eventPause = Event_ID.PAUSE_ON
            Else
                Exit Sub
            End If
            fsx_simconnect.TransmitClientEvent(0, eventPause, 0, Group_ID.GROUP_1, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        End If
    End Sub


    Friend Sub RefreshScenery()
        If bConnected Then
            fsx_simconnect.TransmitClientEvent(0, Event_ID.REFRESH_SCENERY, 0, Group_ID.GROUP_1, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        End If
    End Sub


    Friend Sub CloseConnection_SimConnect()
        If (fsx_simconnect Is Nothing) = False Then
            fsx_simconnect.Dispose()
            ' Clearing the field lets OpenConnection create a new connection later.
            fsx_simconnect = Nothing
            bSimConnect = False
        End If
    End Sub

#End Region

End Module

Module Communications

#Region "Variables/constants"


    Private sVersion As String
    Private nPosn_Lat As Double
    Private nPosn_Lon As Double

    'to measure changes
    Private nLat_Prev As Double
    Private nLon_Prev As Double
    Private nDist_Prev As Double
    Private nElev_Prev As Double
    Private nHdg_Prev As Double
    Private nAlt_Prev As Double

#Region "Win32 API declarations"

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Public Function LoadLibrary(ByVal lpFileName As String) As IntPtr
    End Function
    <DllImportAttribute("kernel32.dll", SetLastError:=True)> _
    Public Function FreeLibrary(ByVal hModule As IntPtr) As IntPtr
    End Function

    'Enumerates all top-level windows, passing each window handle to the callback.
    Private Declare Function EnumWindows Lib "user32.dll" (ByVal lpEnumFunction As EnumWindowsProc, _
                   ByVal lParam As Integer) As Boolean

    Private Delegate Function EnumWindowsProc(ByVal hWnd As Integer, _
       ByVal lParam As Integer) As Boolean

    'Retrieves the title of the specified window's title bar.
    Private Declare Function GetWindowText Lib "user32.dll" Alias "GetWindowTextA" (ByVal hWnd As Integer, ByVal lpString As String, _
        ByVal nMaxChars As Integer) As Integer

    'Retrieves the title length of the specified window's title bar.
    Private Declare Function GetWindowTextLength Lib "user32.dll" Alias "GetWindowTextLengthA" (ByVal hWnd As Integer) As Integer

#End Region

#Region "FSUIPC item constants and variables"

    ''' <summary>
    ''' Example: a raw value of 10001750 * 65536 * 65536 gives 90 degrees.
    ''' </summary>
    Private Const K_FSUIPC_LAT2DEG As Double = 2.0951091487837895E-15 'Latitude in degrees = value * 90 / (10001750 * 65536 * 65536)
    ''' <summary>
    ''' Example: a raw value of 2^63 gives 180 degrees.
    ''' </summary>
    Private Const K_FSUIPC_LON2DEG As Double = 360.0 / (65536.0 * 65536.0 * 65536.0 * 65536.0) 'Longitude according to formula longitude(degrees) = 360 * value / (65536*65536*65536*65536)
    ''' <summary>
    ''' Example: a raw value of 256 gives 1 metre.
    ''' </summary>
    Private Const K_FSUIPC_ELEV2M As Double = 1 / 256.0 'Elevation above sea level in meters = value * 0.00390625
    ''' <summary>
    ''' Example: a raw value of 2^30 gives 90 degrees.
    ''' </summary>
    Private Const K_FSUIPC_HDG2DEG As Double = 360.0 / (65536.0 * 65536.0) 'Heading according to formula degrees = 360 * value / (65536*65536)
    ''' <summary>
    ''' Example: a raw value of 2^32 gives 1 metre, so the low 32 bits hold the fraction.
    ''' </summary>
    Private Const K_FSUIPC_ALT2M As Double = 1.0 / (65536.0 * 65536.0) 'Altitude in meters = Altitude / (65536*65536)


#End Region

    Private tmrComms As Timer = Nothing

    '==== status variables
    Friend bConnected As Boolean = False
    Friend bSimConnect As Boolean = False
    Private bWaitingForStable As Boolean = False
    Private bMeasureElev As Boolean = False
    Private bPauseAfterMove As Boolean = False
    Friend bPauseAfterSlew As Boolean = False
    Private nRetries As Integer = 0
    Private bJustConnected As Boolean = False


#Region "FSUIPC OFFSET declarations"
    ''' <summary>
    ''' The generic type sets how many bytes are read or written at each offset, so changing a type
    ''' changes the data exchanged.
    ''' </summary>
    Private fsuipcPause As FSUIPC.Offset(Of Short) = New FSUIPC.Offset(Of Short)(&H262)
    Private fsuipcIsPaused As FSUIPC.Offset(Of Short) = New FSUIPC.Offset(Of Short)(&H264)
    Private fsuipcLatitude As FSUIPC.Offset(Of Long) = New FSUIPC.Offset(Of Long)(&H560)
    Private fsuipcLongitude As FSUIPC.Offset(Of Long) = New FSUIPC.Offset(Of Long)(&H568)
    Private fsuipcElevation As FSUIPC.Offset(Of Integer) = New FSUIPC.Offset(Of Integer)(&H20)
    Private fsuipcHeading As FSUIPC.Offset(Of Integer) = New FSUIPC.Offset(Of Integer)(&H580)
    Private fsuipcAltitude As FSUIPC.Offset(Of Long) = New FSUIPC.Offset(Of Long)(&H570)
    Private fsuipcNoSlew As FSUIPC.Offset(Of Byte) = New FSUIPC.Offset(Of Byte)(&H310B)
    Private fsuipcFSVersion As FSUIPC.Offset(Of Short) = New FSUIPC.Offset(Of Short)(&H3308)

    Private fsuipcFSControl As FSUIPC.Offset(Of Integer) = New FSUIPC.Offset(Of Integer)(&H3110)      'used to reload scenery - press CTRL-R on main screen

#End Region

#End Region

#Region "Open/Close Connection"
    ''' <summary>
    '''   Open the connection with the sim via either SimConnect or FSUIPC
    ''' </summary>
    ''' 
    Friend Sub OpenConnectionToSim()
        Dim pDLL_SimConnect As IntPtr = New IntPtr(0)

        ' Cleared so that no elevation wait carries over into a new connection.
        bMeasureElev = False    'not until calculations can be performed

        sTitle_Communications = "FlightSim not running"
        Try

            'Try the sim via FSUIPC first
            FSUIPCConnection.Open()
            bConnected = True

            'determine version
            FSUIPCConnection.Process()

            ' The Process call above fills fsuipcFSVersion.
            If fsuipcFSVersion.Value = 7 Then
                sVersion = "FS9"
            ElseIf fsuipcFSVersion.Value = 8 Then
                sVersion = "FSX"
            Else
                sVersion = "P3D"
            End If
            sTitle_Communications = "Connected to " & sVersion & " via FSUIPC."

        Catch ex As FSUIPC.FSUIPCException

            'Try FSX & P3D

            'Determine FS version
            sVersion = ""
            ' EnumWindowsProc_FS stops at the first window whose title names a known sim. sVersion
            ' stays empty when none is found.
            EnumWindows(AddressOf EnumWindowsProc_FS, 0)

            'see whether we have FS9, FSX or P3D running
            If sVersion.Equals("FS9") Then
                If MainPanel.Focused And Not ex.FSUIPCErrorCode = FSUIPCError.FSUIPC_ERR_NOFS Then  'if focussed, then only display a msgbox error when the sim is running (otherwise it annoyes when user enters the panel from another window, e.g. FSC) 
                    MsgBox("FSUIPC is required to work with FS9.  It is either not available or unable to communicate with FS9")
                    ' When this message is shown, SetUpTimer below is skipped.
                    Exit Sub
                End If

            ElseIf Not sVersion = "" Then
                'Test for DLL file
                pDLL_SimConnect = LoadLibrary("Microsoft.FlightSimulator.Simconnect.dll")
                ' This only checks that the SimConnect assembly file can be found. The handle is
                ' released at once and only its zero test is used.
                FreeLibrary(pDLL_SimConnect)
                If Not pDLL_SimConnect = New IntPtr(0) Then
                    If OpenConnection() Then
                        bConnected = True
                        sTitle_Communications = "Connected to " & sVersion & " via SimConnect."
                    End If
                End If
            End If
        End Try

        'Attempting to (re)connect or start connection
        SetUpTimer()

    End Sub


    Private Function EnumWindowsProc_FS(ByVal hWnd As Integer, ByVal lParam As Integer) As Boolean
        Dim sWindowText As String = ""

        ' One extra character leaves room for the terminating null that GetWindowText writes.
        sWindowText = sWindowText.PadRight(GetWindowTextLength(hWnd) + 1)
        If GetWindowText(hWnd, sWindowText, sWindowText.Length) Then
            GetWindowText(hWnd, sWindowText, 254)
            If sWindowText.StartsWith("Microsoft Flight Simulator 2004", StringComparison.OrdinalIgnoreCase) Then
                sVersion = "FS9"
            ElseIf sWindowText.StartsWith("Microsoft Flight Simulator X", StringComparison.OrdinalIgnoreCase) Then
                sVersion = "FSX"
            ElseIf sWindowText.StartsWith("Lockheed Martin" & Chr(174).ToString & " Prepar3D", StringComparison.OrdinalIgnoreCase) Then
                sVersion = "P3D"
            End If

        End If

        'finished if we have a version, else continue with enumeration
        Return sVersion = ""

    End Function

    Friend Sub SetUpTimer()
        'Attempting to (re)connect or start connection

        If tmrComms Is Nothing Then
            ' The timer and its handler are created once. Later calls only change the interval and
            ' restart it.
            tmrComms = New Timer
            AddHandler tmrComms.Tick, AddressOf tmrComms_Tick
        End If
        ' Polls every 100 ms while connected and tries to reconnect every second otherwise.
        ' bJustConnected makes the next settled update call MainPanel.PositionUpdated once.
        If bConnected Then
            tmrComms.Interval = 100
            bJustConnected = True
        Else
            tmrComms.Interval = 1000
        End If
        tmrComms.Enabled = True
        tmrComms.Start()
        MainPanel.EnableControls()

    End Sub


    ''' <summary>
    '''   Touch down the user's AC at the desired spot at the desired heading.  Turn paused on (by default) to ensure its stays there when created (except for when slewing the AC)
    ''' </summary>
    ''' <param name="nLat"></param>
    ''' <param name="nLon"></param>
    ''' <param name="nHdg"></param>
    ''' <param name="bPause"></param>
    ''' <remarks></remarks>
    Friend Sub SetUserACPosn(ByVal nLat As Double, ByVal nLon As Double, ByVal nHdg As Double, ByVal nAlt As Double, ByVal bElev As Boolean, ByVal bPause As Boolean)
        'Ensures that the plane only moves to a "stable" position
        If bConnected Then

            ' The target is stored so that SimPositionUpdate measures the distance to it on each
            ' tick.
            nPosn_Lat = nLat
            nPosn_Lon = nLon

            If bSimConnect Then
                MoveUserAC_SimConnect(nLat, nLon, nHdg, nAlt)
            Else
                MoveUserAC_FSUIPC(nLat, nLon, nHdg, nAlt)
            End If

            bMeasureElev = bElev
            bPauseAfterMove = bPause
            ' Only a move that measures elevation or pauses waits to settle. Otherwise the next
            ' tick reports the position directly.
            bWaitingForStable = (bElev Or bPause)
            nRetries = 0
            ' MaxValue makes the first reading never count as moving away, so no retry is sent on
            ' the first tick.
            nDist_Prev = Double.MaxValue
            ' MinValue makes the first elevation difference huge, so with bElev set at least two
            ' ticks are needed before the position can count as settled.
            nElev_Prev = Double.MinValue

        End If

    End Sub


    Friend Sub SimPositionUpdate(ByVal nLat As Double, ByVal nLon As Double, ByVal nElev As Double, ByVal nHdg As Double, ByVal nAlt_M As Double)
        Dim nDist As Double
        Dim bStabilised As Boolean

        ' While waiting, the aircraft counts as settled when it is within 0.01 of the target and,
        ' if elevation is measured, the ground elevation moved less than 0.01 since the last tick.
        ' If it is moving away after 10 or more retries, it is also treated as settled, so the
        ' wait ends.
        If bWaitingForStable Then
            'Ensure that "moves" in lat/lon and elev (if relevant) have stopped before marking as "moved"
            Geography.CalcDistAndHeading(nLat, nLon, nPosn_Lat, nPosn_Lon, nDist, 0, True)
            If nDist < 0.01 And (bMeasureElev = False Or Math.Abs(nElev - nElev_Prev) < 0.01) Then
                bStabilised = True
            Else
                If nDist > nDist_Prev And nRetries >= 10 Then
                    'moving away from the target and retried too many times
                    bStabilised = True
                Else
                    'retry an allowable number of times
                    bStabilised = False
                End If
            End If

            If Not bStabilised Then
                ' A distance that does not shrink re-sends the move to the target and counts as a
                ' retry. A shrinking distance just waits for the next tick.
                If nDist >= nDist_Prev Then
                    'try moving the sim again    ' resarch suggests that the eg. non mesh transition problem occurs at the plane is slightly away from the target location (by just a little)
                    '                              retry nRetries times
                    nRetries += 1
                    If bSimConnect Then
                        MoveUserAC_SimConnect(nPosn_Lat, nPosn_Lon, nHdg, nAlt_M)
                    Else
                        MoveUserAC_FSUIPC(nPosn_Lat, nPosn_Lon, nHdg, nAlt_M)
                    End If

                End If
                nDist_Prev = nDist
                nElev_Prev = nElev
            End If

        Else
            'We are not waiting for a reply, so OK to move the plane
            bStabilised = True
            nPosn_Lat = nLat
            nPosn_Lon = nLon
        End If

        'An "OK" reply has been received (assumed)
        If bStabilised Then
            bWaitingForStable = False

            If bPauseAfterMove Then
                If bSimConnect Then
                    ' -1 pauses only when bPauseAfterSlew is set; otherwise nothing is sent.
                    PauseUserAC_SimConnect(-1)
                Else
                    PauseUserAC_FSUIPC(-1)
                End If
                bPauseAfterMove = False
            End If

            ' After a wait, the target position is reported rather than the measured one. Without
            ' a wait, nPosn_Lat and nPosn_Lon were just set to the measured position.
            MainPanel.SimPositionUpdate(nPosn_Lat, nPosn_Lon, nElev, nHdg, nAlt_M)

            If bJustConnected Then
                MainPanel.PositionUpdated()
                bJustConnected = False
            End If


        ElseIf nRetries > 10 Then
            ' Reached after more than 10 retries while the distance is not growing, because a
            ' growing distance at that point already counts as settled. The wait then ends.
            MsgBox("Terrain Sculptor is unable to complete this profile.  Please try again")
            bWaitingForStable = False
        End If

    End Sub

    Private Sub tmrComms_Tick(ByVal sender As Object, ByVal e As EventArgs)

        ' When disconnected, each tick runs the whole connection sequence again, FSUIPC first.
        If bConnected Then
            'only look for an updated position if already connected
            If bSimConnect Then
                tmrComms_Tick_SimConnect()
            ElseIf bConnected Then
                tmrComms_Tick_FSUIPC()
            End If

        Else
            'Else attempt a connection
            OpenConnectionToSim()
        End If

        MainPanel.MakeTitle()
    End Sub

    Friend Sub PauseUserAC(ByVal nPause As Integer)
        If bSimConnect Then
            PauseUserAC_SimConnect(nPause)
        Else
            PauseUserAC_FSUIPC(nPause)
        End If
        ' Lets the window process pending messages, including the sim's, before returning.
        Application.DoEvents()
    End Sub


    Friend Sub RefreshScenery()
        'reload only the current FSX/P3D scenery - like hitting CTRL+R on the main screen
        If bConnected Then
            'SimConnect
            If bSimConnect Then
                Communications_SimConnect.RefreshScenery()

                'FSUIPC
            Else
                ' The write reaches FSUIPC only on the next FSUIPCConnection.Process, which the
                ' FSUIPC timer tick performs.
                fsuipcFSControl.Value = 66586
                'Send ctrl-R user command, 66586
            End If
        End If
    End Sub

    Friend Sub CloseConnection(ByVal sMsg As String)
        ' bConnected is cleared first, so the timer switches to reconnection attempts.
        bConnected = False
        If bSimConnect Then
            CloseConnection_SimConnect()
        Else
            CloseConnection_FSUIPC()
        End If
        bSimConnect = False
        MainPanel.LostConnection()

    End Sub
#End Region

#Region "FSUIPC Messaging - Set/Get"
    ''' <summary>
    '''   Timer to cycle updating data at a regular interval
    ''' </summary>
    ''' 
    Private Sub tmrComms_Tick_FSUIPC()
        Dim nLat As Double
        Dim nLon As Double
        Dim nElev As Double
        Dim nHdg As Double
        Dim nAlt_M As Double

        'Get position updates
        Try
            ' One Process call reads all declared offsets together, so the values below come from
            ' the same exchange.
            FSUIPCConnection.Process()  'Optimization - see FSUIPC documentation

            nLat = fsuipcLatitude.Value * K_FSUIPC_LAT2DEG
            nLon = fsuipcLongitude.Value * K_FSUIPC_LON2DEG
            nElev = fsuipcElevation.Value * K_FSUIPC_ELEV2M
            nHdg = fsuipcHeading.Value * K_FSUIPC_HDG2DEG
            nAlt_M = fsuipcAltitude.Value * K_FSUIPC_ALT2M

            'Perform actions on the plane location
            SimPositionUpdate(nLat, nLon, nElev, nHdg, nAlt_M)
        Catch ex As FSUIPCException
            ' A send-message failure closes the connection without message text.
            If ex.FSUIPCErrorCode = FSUIPCError.FSUIPC_ERR_SENDMSG Then
                CloseConnection("")
            Else
                CloseConnection("FSUIPC processing problem.  Connection to FlightSim closed" & vbNewLine & ex.Message)
            End If
            Exit Sub

        Catch ex As Exception
            CloseConnection("FSUIPC processing problem." & vbNewLine & ex.Message)
            Exit Sub
        End Try
    End Sub


    Private Sub MoveUserAC_FSUIPC(ByVal nLat As Double, ByVal nLon As Double, ByVal nHdg As Double, ByVal nAlt_M As Double)
        If bConnected Then
            ' work around for the FSX "re-position" bug.
            ' This sets the (re)position event & then runs
            ' the sim for a very short time before attempting
            ' to reset Lat/Long
            fsuipcPause.Value = 0

            FSUIPCConnection.Process() 'Optimization - see FSUIPC documentation

            fsuipcLatitude.Value = nLat / K_FSUIPC_LAT2DEG
            fsuipcLongitude.Value = nLon / K_FSUIPC_LON2DEG
            ' A heading of exactly 180 is not written, which leaves the sim's heading unchanged.
            If Not nHdg = 180 Then
                fsuipcHeading.Value = nHdg / K_FSUIPC_HDG2DEG
            End If
            fsuipcAltitude.Value = nAlt_M / K_FSUIPC_ALT2M


            ' The position writes are sent here, after the earlier Process has already sent the
            ' unpause.
            FSUIPCConnection.Process()  'Optimization - see FSUIPC documentation
        End If

    End Sub


    Friend Sub PauseUserAC_FSUIPC(ByVal nPause As Integer)
        If bConnected Then
            ' Same rule as PauseUserAC_SimConnect: 0 unpauses, positive pauses, negative pauses
            ' only with bPauseAfterSlew.
            If nPause = 0 Then
                fsuipcPause.Value = 0
            ElseIf nPause > 0 Or bPauseAfterSlew Then
                fsuipcPause.Value = 1
            Else
                Exit Sub
            End If

            FSUIPCConnection.Process()  'Optimization - see FSUIPC documentation
        End If

    End Sub

    Friend Sub CloseConnection_FSUIPC()
        FSUIPCConnection.Close()
    End Sub
#End Region

End Module
