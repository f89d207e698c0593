' STAND-IN: not the flight simulator. A plain stand-in for a running sim (FS9/FSX/P3D) behind the
' FSUIPC and SimConnect stand-ins in this folder: one user aircraft held in memory. Its position,
' heading and altitude are what the program last wrote; the ground elevation and the sim version
' come from the environment settings TS_SIM_GROUND_ELEV_M (metres, default 0) and TS_SIM_VERSION
' (FSUIPC version number, default 8 = FSX; 7 = FS9, anything else = P3D).

Namespace SimStandIn

Public Module Sim

    Public Lat As Double
    Public Lon As Double
    Public Alt_M As Double
    Public Hdg As Double
    Public Paused As Boolean
    Public GroundElev_M As Double = Setting("TS_SIM_GROUND_ELEV_M", 0)
    Public Version As Integer = CInt(Setting("TS_SIM_VERSION", 8))

    Private Function Setting(sName As String, nDefault As Double) As Double
        Dim n As Double
        If Double.TryParse(Environment.GetEnvironmentVariable(sName), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n) Then Return n
        Return nDefault
    End Function

    ''' <summary>A value of the sim by its SimConnect variable name (degrees and metres).</summary>
    Public Function GetVar(sName As String) As Double
        Select Case sName.ToLowerInvariant
            Case "plane latitude" : Return Lat
            Case "plane longitude" : Return Lon
            Case "ground altitude" : Return GroundElev_M
            Case "plane heading degrees true" : Return Hdg
            Case "indicated altitude", "plane altitude" : Return Alt_M
        End Select
        Return 0
    End Function

    Public Sub SetVar(sName As String, nValue As Double)
        Select Case sName.ToLowerInvariant
            Case "plane latitude" : Lat = nValue
            Case "plane longitude" : Lon = nValue
            Case "plane heading degrees true" : Hdg = nValue
            Case "indicated altitude", "plane altitude" : Alt_M = nValue
        End Select
    End Sub

End Module

End Namespace
