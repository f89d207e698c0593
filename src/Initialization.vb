''' <summary>
''' Holds the user settings written to TS.ini in the program's folder, as one "Key=Value" line per
''' setting.
''' </summary>
Module Initialization

#Region " Read and Write to Ini-file "
    #Region " Declarations "
    ''' <summary>
    ''' These strings are the key names written before "=" in each line, so changing one changes the
    ''' key in saved files.
    ''' </summary>
    Const INI_PATH_SHP2VEC As String = "Path to shp2vec (Specified)"
    Const INI_FORMAT_POSN As String = "Format - Position"
    Const INI_UNITS_ELEV As String = "Units - Elevation"
    Const INI_UNITS_DIST As String = "Units - Distance"
    Const INI_SLEW_DIST_INC_M As String = "Slew Distance Increment"
    Const INI_SLEW_MODE_HDG As String = "Slew Mode is Heading"
    Const INI_PAUSE_AFTER_SLEW As String = "Pause After Slew"
    Const INI_DEFAULT_FLATTEN As String = "Default Flatten Guid"
    Const INI_NO_CHECK_FOR_UPDATE As String = "No Check For Update"
    Const INI_DEVELOPMENT_UPDATES As String = "Development Updates"
    Const INI_NO_CONFIRM As String = "Suppress Confirmation Queries"
    Const INI_SAVE_DATA_AS_TEXT As String = "Save Data in Text Format"
    Const INI_AUTO_POSN_AC As String = "Reposition AC at Startup"
    Const INI_SELECT_BORDER As String = "Select Border"
    Const INI_MOUSE_BREAKOUT As String = "Mouse Breakout"
    Const INI_SHOW_TOOLTIPS As String = "Show Tooltips"
    Const INI_SAME_ELEV As String = "Ignore Diff_Elev (M)"
    Const INI_SAME_DIST As String = "Ignore Diff_Dist (M)"
    Const INI_IMPORT_CONSOLIDATE As String = "Import - Consolidate Flattens"
    Const INI_PATH_SBX_9 As String = "Last Path for a sBuilder .sbx file"
    Const INI_PATH_SBX_X As String = "Last Path for a sBuilderX .sbx file"
    Const INI_PATH_BGL_LWM As String = "Last Path to Save Flatten (LWM)"
    Const INI_PATH_BGL_CVX As String = "Last Path to Save Flatten (CVX)"
    Const INI_PATH_ADE As String = "Path to ADE"
    Const INI_ENABLE_HOT_CURSOR As String = "Hot Cursor Enabled"
    Const INI_RECT_MAIN_PANEL As String = "Position/Size of Main Panel"
    Const INI_RECT_IMPORT As String = "Position/Size of Import Dialog"
    Const INI_RECT_ELEVDIFF As String = "Position/Size of ElevDiff Dialog"
    Const INI_PATH_PROJECT_SAVE As String = "Folder from Last Save"
    Const INI_LIST_PROJECTS_TSD As String = "Recent Projects (.tsd)"
    Const INI_LIST_PROJECTS_BGL As String = "Recent Projects (.bgl)"
    Const INI_LIST_PROJECTS_SBX As String = "Recent Projects (.sbx)"
    Const INI_LIST_PROFILES As String = "Recent Profiles (.tsp)"
    Const INI_LAST_FILE_LOADED As String = "Path to Last Project"
    Const INI_LOAD_LAST_PROJECT As String = "Load Project on Startup"
    #End Region ' Declarations

    ''' <summary>
    ''' Holds the lines of TS.ini loaded by ReadIniFile; IniVar searches only this list, so it is
    ''' meaningful only after ReadIniFile has filled it.
    ''' </summary>
    Dim listIni As New List(Of String)

    ''' <summary>
    ''' Rebuilds every line from the current settings and writes the whole file, so nothing earlier
    ''' in the file is kept.
    ''' </summary>
    Friend Sub SaveIniFile()

        ' Lines are collected here in the order added and written in that order, so key order in
        ' the file follows this method and not the order of the constants above.
        Dim list As New List(Of String)

        With list
            .Add(INI_PATH_SHP2VEC & "=" & sPath_Shp2Vec_Man)
            .Add(INI_FORMAT_POSN & "=" & sUnits_Posn)
            .Add(INI_UNITS_ELEV & "=" & sUnits_Elev)
            .Add(INI_UNITS_DIST & "=" & sUnits_Dist)
            ' Single.ToString here and Single.TryParse in ReadIniFile both use the current
            ' culture, so the number reads back as written while the culture stays the same.
            .Add(INI_SLEW_DIST_INC_M & "=" & nSlewDistInc_M.ToString)
            ' Boolean.ToString writes "True" or "False", which Boolean.TryParse reads back without
            ' regard to case.
            .Add(INI_SLEW_MODE_HDG & "=" & bSlewMode_Hdg.ToString)
            .Add(INI_PAUSE_AFTER_SLEW & "=" & bPauseAfterSlew.ToString)
            .Add(INI_NO_CHECK_FOR_UPDATE & "=" & bNoUpdateOnStartup.ToString)
            .Add(INI_DEVELOPMENT_UPDATES & "=" & bDevelopmentUpdates.ToString)
            .Add(INI_NO_CONFIRM & "=" & bSuppressQueries.ToString)
            .Add(INI_SAVE_DATA_AS_TEXT & "=" & bSaveText.ToString)
            .Add(INI_AUTO_POSN_AC & "=" & bPosnACatStartup.ToString)
            .Add(INI_SHOW_TOOLTIPS & "=" & bTooltips.ToString)
            .Add(INI_ENABLE_HOT_CURSOR & "=" & bHotCursor_Enabled.ToString)
            ' Format "B" writes the Guid in braces, as {xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx}.
            .Add(INI_DEFAULT_FLATTEN & "=" & guidTerrain_Default.ToString("B"))
            .Add(INI_LOAD_LAST_PROJECT & "=" & bLoadOnStartup.ToString)
            .Add(INI_SELECT_BORDER & "=" & nSelectBdr.ToString)
            .Add(INI_MOUSE_BREAKOUT & "=" & nMouseBreakout.ToString)
            .Add(INI_SAME_ELEV & "=" & nSameElev_M.ToString)
            .Add(INI_SAME_DIST & "=" & nSamePlace_M.ToString)
            .Add(INI_PATH_SHP2VEC & "=" & sPath_Shp2Vec_Man)
            .Add(INI_PATH_BGL_LWM & "=" & sPath_BGL_LWM)
            .Add(INI_PATH_BGL_CVX & "=" & sPath_BGL_CVX)
            .Add(INI_PATH_SBX_9 & "=" & sPath_SBX_9)
            .Add(INI_PATH_SBX_X & "=" & sPath_SBX_X)
            .Add(INI_PATH_ADE & "=" & sPath_ADE)
            .Add(INI_PATH_PROJECT_SAVE & "=" & sPath_ProjectSave)
            .Add(INI_LAST_FILE_LOADED & "=" & sPath_LastFileLoaded)
            .Add(INI_IMPORT_CONSOLIDATE & "=" & Import.bConsolidate.ToString)
            ' A window rectangle is stored as four numbers, for example "10,20,300,200".
            .Add(INI_RECT_MAIN_PANEL & "=" & StringFromRect(MainPanel.rectForm))
            .Add(INI_RECT_IMPORT & "=" & StringFromRect(Import.rectForm))
            .Add(INI_RECT_ELEVDIFF & "=" & StringFromRect(ElevDiff.rectForm))

            ' Each entry is prefixed with "|", so three entries give "|a|b|c", and Substring(1)
            ' drops the leading bar to leave "a|b|c".
            Dim Values As String = ""
            Dim i As Integer
            ' The loop starts at index 0, so the order of the recent list is kept in the saved
            ' line.
            For i = 0 To listProjects_tsd.Count - 1
                Values = Values & "|" & listProjects_tsd.Item(i)
            Next
            ' An empty recent list writes no line at all, so the key is absent rather than blank.
            If Not (Values = "") Then .Add(INI_LIST_PROJECTS_TSD & "=" & Values.Substring(1))

            ' Values must be reset before each list; otherwise the .bgl line would also carry
            ' every .tsd entry.
            Values = ""
            For i = 0 To listProjects_bgl.Count - 1
                Values = Values & "|" & listProjects_bgl.Item(i)
            Next
            If Not (Values = "") Then .Add(INI_LIST_PROJECTS_BGL & "=" & Values.Substring(1))

            Values = ""
            For i = 0 To listProjects_sbx.Count - 1
                Values = Values & "|" & listProjects_sbx.Item(i)
            Next
            If Not (Values = "") Then .Add(INI_LIST_PROJECTS_SBX & "=" & Values.Substring(1))

            Values = ""
            For i = 0 To listProjects_tsp.Count - 1
                Values = Values & "|" & listProjects_tsp.Item(i)
            Next
            If Not (Values = "") Then .Add(INI_LIST_PROFILES & "=" & Values.Substring(1))
        End With

        ' The file is placed beside the executable, the same path ReadIniFile reads from.
        WriteTextFile_List(Application.StartupPath & "\TS.ini", list, 0)

    End Sub

    ''' <summary>
    ''' Reads TS.ini back into the settings SaveIniFile writes. A missing file or key leaves the
    ''' setting as it was; the units are then applied.
    ''' </summary>
    Friend Sub ReadIniFile()

        Dim s As String = ""

        ' Clearing first stops lines from an earlier read from mixing with the new file's lines.
        listIni.Clear()
        ReadTextFile_List(Application.StartupPath & "\TS.ini", listIni)

        ' Each read is guarded by IniVar, so a key that yields no text leaves its setting at the
        ' value it already had.
        If IniVar(INI_PATH_SHP2VEC, s) Then sPath_Shp2Vec_Man = s
        If IniVar(INI_FORMAT_POSN, s) Then sUnits_Posn = s
        If IniVar(INI_UNITS_ELEV, s) Then sUnits_Elev = s
        If IniVar(INI_UNITS_DIST, s) Then sUnits_Dist = s
        ' A key that is present but does not parse still changes the setting, because TryParse
        ' sets its output to the type's default on failure: "Slew Distance Increment=abc" gives 0.
        If IniVar(INI_SLEW_DIST_INC_M, s) Then Single.TryParse(s, nSlewDistInc_M)
        If IniVar(INI_SLEW_MODE_HDG, s) Then Boolean.TryParse(s, bSlewMode_Hdg)
        If IniVar(INI_PAUSE_AFTER_SLEW, s) Then Boolean.TryParse(s, bPauseAfterSlew)
        If IniVar(INI_NO_CHECK_FOR_UPDATE, s) Then Boolean.TryParse(s, bNoUpdateOnStartup)
        If IniVar(INI_DEVELOPMENT_UPDATES, s) Then Boolean.TryParse(s, bDevelopmentUpdates)
        If IniVar(INI_NO_CONFIRM, s) Then Boolean.TryParse(s, bSuppressQueries)
        If IniVar(INI_SAVE_DATA_AS_TEXT, s) Then Boolean.TryParse(s, bSaveText)
        If IniVar(INI_AUTO_POSN_AC, s) Then Boolean.TryParse(s, bPosnACatStartup)
        If IniVar(INI_SHOW_TOOLTIPS, s) Then Boolean.TryParse(s, bTooltips)
        If IniVar(INI_ENABLE_HOT_CURSOR, s) Then Boolean.TryParse(s, bHotCursor_Enabled)
        ' Guid.TryParse accepts the braced "B" form written by SaveIniFile, so the saved Guid
        ' round-trips.
        If IniVar(INI_DEFAULT_FLATTEN, s) Then Guid.TryParse(s, guidTerrain_Default)
        If IniVar(INI_LOAD_LAST_PROJECT, s) Then Boolean.TryParse(s, bLoadOnStartup)
        If IniVar(INI_SELECT_BORDER, s) Then Integer.TryParse(s, nSelectBdr)
        If IniVar(INI_MOUSE_BREAKOUT, s) Then Integer.TryParse(s, nMouseBreakout)
        If IniVar(INI_SAME_ELEV, s) Then Single.TryParse(s, nSameElev_M)
        If IniVar(INI_SAME_DIST, s) Then Single.TryParse(s, nSamePlace_M)
        If IniVar(INI_PATH_BGL_LWM, s) Then sPath_BGL_LWM = s
        If IniVar(INI_PATH_BGL_CVX, s) Then sPath_BGL_CVX = s
        If IniVar(INI_PATH_SBX_9, s) Then sPath_SBX_9 = s
        If IniVar(INI_PATH_SBX_X, s) Then sPath_SBX_X = s
        If IniVar(INI_PATH_ADE, s) Then sPath_ADE = s
        If IniVar(INI_PATH_PROJECT_SAVE, s) Then sPath_ProjectSave = s
        If IniVar(INI_LAST_FILE_LOADED, s) Then sPath_LastFileLoaded = s
        If IniVar(INI_IMPORT_CONSOLIDATE, s) Then Boolean.TryParse(s, Import.bConsolidate)
        ' A malformed rectangle value replaces the form's rectangle with the all-zero one from
        ' RectFromString, not the earlier value.
        If IniVar(INI_RECT_MAIN_PANEL, s) Then MainPanel.rectForm = RectFromString(s)
        If IniVar(INI_RECT_IMPORT, s) Then Import.rectForm = RectFromString(s)
        If IniVar(INI_RECT_ELEVDIFF, s) Then ElevDiff.rectForm = RectFromString(s)
        ' The saved text "a|b|c" splits back into three entries, and ToList makes a new list that
        ' replaces the old one entirely rather than adding to it.
        If IniVar(INI_LIST_PROJECTS_TSD, s) Then listProjects_tsd = s.Split("|"c).ToList
        If IniVar(INI_LIST_PROJECTS_BGL, s) Then listProjects_bgl = s.Split("|"c).ToList
        If IniVar(INI_LIST_PROJECTS_SBX, s) Then listProjects_sbx = s.Split("|"c).ToList
        If IniVar(INI_LIST_PROFILES, s) Then listProjects_tsp = s.Split("|"c).ToList

        ' Units are applied even when TS.ini was missing, using whatever unit strings were already
        ' set; the first argument picks elevation (True) or distance (False), and the second is
        ' True when the unit text begins with a capital "F".
        Preferences.SetUnits(True, sUnits_Elev.StartsWith("F"))
        Preferences.SetUnits(False, sUnits_Dist.StartsWith("F"))

    End Sub

    ''' <summary>
    ''' Looks up sKey in listIni and returns the text through sValue; any empty result counts as
    ''' absent, so a key written with a blank value is treated like a missing one.
    ''' </summary>
    Private Function IniVar(ByVal sKey As String, ByRef sValue As String) As Boolean
        sValue = GetIniVar(sKey, listIni)
        Return sValue <> ""
    End Function

    ''' <summary>
    ''' This is the inverse of StringFromRect. Any text without exactly four comma-separated fields
    ''' returns an all-zero Rectangle.
    ''' </summary>
    Private Function RectFromString(ByVal sRect As String) As Rectangle

        ' Converts a comma-delimited string to a Rectangle.
        Dim sValues() As String = Split(sRect, ",")
        ' A new Rectangle starts with X, Y, Width and Height all 0, which is what is returned when
        ' the field count is wrong.
        Dim rect As New Rectangle

        ' Split returns one element for text with no comma, so "10;20;300;200" has one field and
        ' yields the all-zero rectangle.
        If sValues.Count = 4 Then
            ' A field that fails to parse becomes 0 while the other fields keep their values, so
            ' "10,x,300,200" gives X=10, Y=0, Width=300, Height=200.
            Int32.TryParse(sValues(0), rect.X)
            Int32.TryParse(sValues(1), rect.Y)
            Int32.TryParse(sValues(2), rect.Width)
            Int32.TryParse(sValues(3), rect.Height)
        End If

        Return rect

    End Function

    ''' <summary>
    ''' Writes X, Y, Width and Height in that order, the same order RectFromString reads them; a
    ''' negative coordinate such as -8 is written as "-8" and parses back unchanged.
    ''' </summary>
    Private Function StringFromRect(ByVal rect As Rectangle) As String

        Return _
           rect.X.ToString & "," _
         & rect.Y.ToString & "," _
         & rect.Width.ToString & "," _
         & rect.Height.ToString

    End Function

#End Region ' Read and Write to Ini-file

End Module
