' Turns a chosen sbx, adx or bgl file into node lists and adds them to the project's shared node
' data. Open may first clear the existing data, then records the extension and shows a new
' instance of this dialog modally. btnImport_Click picks a parser by the file's ending. Each
' parser fills importItem records with text coordinates, and CollectPoints turns them into
' Nodelist2 entries in listImport and runs ConsolidateNodes over them. btnImport_Click then
' appends listImport to the project. The Shared fields keep the path, extension, consolidate
' choice and window bounds from one dialog opening to the next.
#Region "Imports statements"
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms.Control
#End Region

''' <summary>
''' Each opening of the dialog is a separate instance, so the per-instance lists (valid GUIDs, sbx
''' lines, parsed items, listImport) start empty every time; only the Shared fields carry over.
''' </summary>
Public Class Import

#Region "Variable declarations"
    'Vars for internal values
    Friend Shared bConsolidate As Boolean
    ''' <summary>
    ''' Shared so the last chosen path is offered again. An empty value disables btnImport through
    ''' EnableControls.
    ''' </summary>
    Friend Shared sPath_Import As String
    ''' <summary>
    ''' Set by Open before the dialog is built. tbPath_LostFocus uses it as the file filter and in
    ''' the picker's prompt.
    ''' </summary>
    Friend Shared sExt_Import As String
    ''' <summary>
    ''' Holds the bounds saved by Form_Closing. While it is still an empty Rectangle, Form_Load lays
    ''' the dialog out with ConfigureDialog instead of restoring a size.
    ''' </summary>
    Friend Shared rectForm As Rectangle

    ''' <summary>
    ''' Filled in Form_Load from the Guid keys of Terrain.txt's [Texture.*] sections. ImportSBX_FSX
    ''' marks any item whose terrain GUID is in this list as FLX. The match is exact and
    ''' case-sensitive.
    ''' </summary>
    Private listValidGuids As New List(Of String)
    ''' <summary>
    ''' Output of CollectPoints for the current import. btnImport_Click copies terrain onto its
    ''' nodes and appends it to the project.
    ''' </summary>
    Friend listImport As New List(Of Nodelist2)

    'SBX stuff
    Private Const INC_LAT As Double = 0.010986328125
    ''' <summary>
    ''' Step sizes for decoding binary flatten data. DecodeArea adds a 5-bit field times a step to
    ''' the cell base, so a longitude field of 4 adds 4 * 0.0146484375 = 0.05859375. DecodePoly then
    ''' adds a byte divided by 256 of one step for each point.
    ''' </summary>
    Private Const INC_LON As Double = 0.0146484375
    Private Const SBX_TYPE As Integer = 0
    Private Const SBX_GUID As Integer = 1
    Private Const SBX_SUBTYPE As Integer = 2
    Private Const SBX_MODIFIER As Integer = 3
    Private Const SBX_LAYER As Integer = 4
    Private Const SBX_NAME As Integer = 5
    Private Const SBX_NUMPOINTS As Integer = 6
    Private Const SBX_TOPFIELDS As Integer = 7
    ''' <summary>
    ''' Lines of the sbx file being read. ImportSBX strips the [Main] section first, so both helpers
    ''' find a section header at index 0.
    ''' </summary>
    Private fileSBX As New List(Of String)
    ''' <summary>
    ''' Items built by ImportSBX_FS9 or ImportSBX_FSX and passed to CollectPoints. MakeNameUnique
    ''' also checks new names against it.
    ''' </summary>
    Private listSBX As New List(Of importItem)
#End Region

    ''' <summary>
    ''' Form_Closing is attached here by AddHandler, so every instance stores its bounds in rectForm
    ''' as it closes.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Me.FormClosing, AddressOf Form_Closing
    End Sub

#Region "Nested classes"
    ''' <summary>
    ''' One polygon or line read from a source file, with every field kept as text. CollectPoints
    ''' only uses items whose Type is "FLX", or "LWM" with Subtype "Flatten". Clone is a
    ''' MemberwiseClone, so a clone shares its Points list with the original.
    ''' </summary>
    <Serializable()> _
    Friend Class importItem
        Implements ICloneable, IDisposable
        ''' <summary>
        ''' The parsers set "LWM", "VTP", "EXC" or "FLX", or the upper-cased value from an sbx file.
        ''' An item whose Type stays "" is never added to listSBX.
        ''' </summary>
        Friend Type As String
        Friend Subtype As String
        Friend Modifier As String
        Friend Layer As String
        ''' <summary>
        ''' GUID in text form. CollectPoints converts it with New Guid, where a badly formed value
        ''' throws. An empty value means guidTerrain_Default is used.
        ''' </summary>
        Friend Terrain As String
        ''' <summary>
        ''' Read as an integer by CollectPoints; text that does not parse counts as 0. A negative
        ''' value makes the item a candidate to join the list at index -value of that call's
        ''' nodeLists. A positive value on an item that is not level makes it a sculpt list.
        ''' </summary>
        Friend Children As String
        Friend Name As String
        Friend Points As List(Of importPoint)

        Sub New()
            Type = ""
            Subtype = ""
            Modifier = ""
            Terrain = ""
            Layer = ""
            Children = ""
            Name = ""
            Points = New List(Of importPoint)
        End Sub

        Friend Function Clone() As Object Implements ICloneable.Clone
            Return Me.MemberwiseClone
        End Function

        ''' <summary>
        ''' Clearing Points also empties the list of any clone made by Clone, because the two share
        ''' the same List.
        ''' </summary>
        Friend Overloads Sub Dispose() Implements IDisposable.Dispose
            Points.Clear()
            GC.SuppressFinalize(Me)
        End Sub

    End Class

    ''' <summary>
    ''' All values are text, parsed by CollectPoints with a dot for the decimals, whatever the
    ''' culture. width is never read there.
    ''' </summary>
    <Serializable()> _
    Friend Class importPoint
        Implements ICloneable, IDisposable
        Friend Lat As String
        Friend Lon As String
        Friend Alt_M As String
        Friend width As String

        Friend Sub New()
            Lat = ""
            Lon = ""
            Alt_M = ""
            width = ""
        End Sub

        Friend Function Clone() As Object Implements ICloneable.Clone
            Return Me.MemberwiseClone
        End Function

        Friend Overloads Sub Dispose() Implements IDisposable.Dispose
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    Friend Class GeoPoint
        Friend Lat As Double
        Friend Lon As Double
        Friend Elev_M As Single
    End Class
#End Region

#Region "Import"
    '
    Friend Function Open(ByVal sExt As String) As Boolean
        ' If nodes already exist and the user declines to append, CheckForChanges must return True
        ' before the project is reset through the New button handler; otherwise nothing is shown
        ' and False is returned. True is returned even when the user closes the dialog without
        ' importing.
        Dim frmThis As Import = Nothing

        If listNodes.Count > 0 Then
            If MsgBox("Append to existing data?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                If Nodes.CheckForChanges("Import file", 0) Then
                    bNodesChanged = False
                    bProfileChanged = False
                    MainPanel.btnNew_Click(Nothing, Nothing)
                Else
                    Return False
                End If
            End If
        End If

        ' Must be set before the new instance is created, because Form_Load and the file picker
        ' read it.
        sExt_Import = sExt
        frmThis = New Import
        frmThis.ShowDialog()
        ' ShowDialog returns only after the dialog closes, so disposing here follows the import or
        ' the cancel.
        frmThis.Dispose()
        frmThis = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Labels get the current unit names. The stored tolerances are held in metres and shown
    ''' divided by the k2M factors. For example, with a factor of 2, a stored 3 m would show as 1.5.
    ''' tbSame_LostFocus multiplies by the same factors to convert back.
    ''' </summary>
    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim listLines As New List(Of String)
        Dim sGuid As String = ""

        'initialize the form
        Me.Text = "Terrain Sculptor - Import file"
        lblSameElev.Text = "Elevation difference to ignore (" & sUnits_Elev & ")"
        lblSamePlace.Text = "Lateral distance to ignore (" & sUnits_Dist & ")"
        ' A saved path that starts with "." is not put in tbPath. tbPath stays blank, but
        ' sPath_Import keeps its value, so EnableControls can still enable btnImport.
        If sPath_Import <> "" And Not sPath_Import.StartsWith(".") Then tbPath.Text = sPath_Import
        tbSameElev.Text = (nSameElev_M / k2M_Elev).ToString(sFormat_Elev)
        tbSamePlace.Text = (nSamePlace_M / k2M_Dist).ToString(sFormat_Dist)
        chkConsolidate.Checked = bConsolidate

        'Read Terrain.txt to build the list of valid terrain types
        If ReadTextFile_List(Application.StartupPath & "\Terrain.txt", listLines) > 0 Then
            ' Only section headers that begin "[Texture." (any case) are read. GetCfgItem fetches
            ' that section's Guid key. Empty results are skipped, and duplicates are added again.
            For iLine As Integer = 0 To listLines.Count - 1
                If listLines(iLine).StartsWith("[Texture.", StringComparison.OrdinalIgnoreCase) Then
                    sGuid = GetCfgItem(listLines, iLine, "Guid")
                    If sGuid <> "" Then listValidGuids.Add(sGuid)
                End If
            Next
        End If

        ' Once the dialog has been closed at least once, the saved size and position are reused.
        ' Resizing then raises Form_Resize, which runs ConfigureDialog anyway.
        If rectForm <> New Rectangle Then
            Me.Location = rectForm.Location
            Me.Size = rectForm.Size
        Else
            ConfigureDialog()
        End If
        ' Run last so btnImport reflects the path loaded above.
        EnableControls()

    End Sub

    Private Sub Form_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ConfigureDialog()
    End Sub

    ''' <summary>
    ''' Lays the controls out from the font height, keeping the current client width and computing
    ''' the height. The final ClientSize assignment resets the height every time, so only a change
    ''' of width lasts after a resize.
    ''' </summary>
    Private Sub ConfigureDialog()
        Dim nSep As Integer
        Dim nBreak As Integer
        Dim nWidthAvailable As Integer
        Dim nColWidth As Integer
        Dim nLeftTB As Integer
        Dim nTop As Integer
        Dim nBtnTop As Integer
        Dim nHeight As Integer

        nSep = Me.FontHeight
        nBreak = Me.FontHeight \ 4
        nWidthAvailable = Me.ClientSize.Width
        ' The path box takes the whole width except the button and three font-height gaps.
        tbPath.Width = nWidthAvailable - (btnSelect.Width + nSep * 3)
        ' The Y of the point ShowTextBox returns becomes the running top for the next row, here
        ' and in the two calls below.
        nTop = ShowTextBox(tbPath, _
                           lblPath, _
                           nSep, _
                           CInt(nSep * 2.5), _
                           0, _
                           -nBreak).Y
        ' Right-aligned one gap from the edge and centred on the path box. A button 23 high beside
        ' a box 20 high sits 1 pixel above the box's top.
        btnSelect.Location = New Point(nWidthAvailable - nSep - btnSelect.Width, _
                                       tbPath.Location.Y - ((btnSelect.Height - tbPath.Height) \ 2))
        '
        tbSameElev.Width = Me.FontHeight * 3
        tbSamePlace.Width = tbSameElev.Width
        ' Half of the width left after the wider label, the small gap and the box, so each
        ' label-and-box pair is centred. For width 400, label 150, gap 3 and box 39, the result is
        ' (400 - 192) \ 2 = 104.
        nColWidth = (nWidthAvailable - (Math.Max(lblSameElev.Width, _
                                                lblSamePlace.Width) _
                                                + nBreak _
                                                + tbSameElev.Width)) \ 2
        nTop = ShowTextBox(tbSameElev, _
                           lblSameElev, _
                           nColWidth, _
                           nTop + nSep + (nSep \ 2), _
                           nBreak, _
                           0).Y
        nTop = ShowTextBox(tbSamePlace, _
                           lblSamePlace, _
                           nColWidth, _
                           nTop + (nSep \ 2), _
                           nBreak, _
                           0).Y
        ' Centred under the second tolerance row, one gap below it.
        chkConsolidate.Location = New Point((nWidthAvailable - chkConsolidate.Width) \ 2, _
                                            nTop + nSep)
        '
        nTop = nTop + (nSep * 4)
        btnImport.Location = New Point((nWidthAvailable - btnImport.Width) \ 2, _
                                       nTop)

        ' The height is derived from the import button's bottom plus one gap. Setting ClientSize
        ' here is what fixes the dialog's height.
        Me.ClientSize = New Size(nWidthAvailable, _
                                 btnImport.Location.Y + btnImport.Height + nSep)


    End Sub

    ''' <summary>
    ''' Only checks that a path is set. Whether the file exists or can be read is found out by the
    ''' parser.
    ''' </summary>
    Private Sub EnableControls()
        btnImport.Enabled = sPath_Import <> ""
    End Sub

    Private Sub tb_KeyDown(ByVal sender As System.Object, _
                           ByVal e As System.Windows.Forms.KeyEventArgs) _
                           Handles tbSameElev.KeyDown, _
                                   tbSamePlace.KeyDown
        ' Moving focus to the form raises LostFocus on the box, which runs the validation in
        ' tbSame_LostFocus.
        If e.KeyCode = Keys.Enter Then Me.Focus()
    End Sub

    ''' <summary>
    ''' The Select button and leaving the path box share this handler. The picker returns "" on
    ''' cancel, which leaves the old path. Typed text is taken as is, including an empty string.
    ''' </summary>
    Private Sub tbPath_LostFocus(sender As Object, _
                                 e As System.EventArgs) _
                                 Handles tbPath.LostFocus, btnSelect.Click

        Dim sNewPath As String = ""

        If sender Is btnSelect Then
            sNewPath = GetFileToOpen(sPath_Import, _
                                     False, "", _
                                     sExt_Import, _
                                     "Please navigate to the ." & sExt_Import _
                                        & " file to be imported")
            If sNewPath <> "" Then
                sPath_Import = sNewPath
                tbPath.Text = sPath_Import
            End If
        Else
            sPath_Import = tbPath.Text
        End If

        EnableControls()

    End Sub

    ''' <summary>
    ''' When TryParse fails, nValue is 0, so unreadable text is stored as a zero tolerance. Only a
    ''' negative number is refused, with focus sent back to the box. Accepted values are stored in
    ''' metres.
    ''' </summary>
    Private Sub tbSame_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbSameElev.LostFocus, tbSamePlace.LostFocus
        Dim tb As TextBox = CType(sender, TextBox)
        Dim nValue As Single
        Single.TryParse(tb.Text, nValue)
        If nValue >= 0 Then
            If sender Is tbSamePlace Then
                nSamePlace_M = nValue * k2M_Dist
            Else
                nSameElev_M = nValue * k2M_Elev
            End If
        Else
            MsgBox("Must be 0 or a positive number")
            tb.Focus()
        End If

    End Sub

    Private Sub chkConsolidate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConsolidate.CheckedChanged
        ' Stored in the Shared field, so the choice is offered again next time.
        bConsolidate = chkConsolidate.Checked
    End Sub

    Private Sub btnImport_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles btnImport.Click
        ' The branches are empty: a parser returning True just falls through to the common code
        ' below. An unknown ending, or any parser returning False, leaves the dialog open. The
        ' test checks the last three characters only, so no dot is required.
        If sPath_Import.EndsWith("sbx", StringComparison.OrdinalIgnoreCase) _
                AndAlso ImportSBX(sPath_Import) Then

        ElseIf sPath_Import.EndsWith("adx", StringComparison.OrdinalIgnoreCase) _
                AndAlso ImportADE(sPath_Import) Then

        ElseIf sPath_Import.EndsWith("bgl", StringComparison.OrdinalIgnoreCase) _
                AndAlso ImportBGL(sPath_Import) Then

        Else
            Exit Sub

        End If

        ' The argument tells Node_NewData whether the project held no lists before this import.
        Nodes.Node_NewData(listNodes.Count = 0)

        'assign the list's terrain to its nodes
        For iList As Integer = 0 To listImport.Count - 1
            ' Only sculpt and blend lists copy the list terrain onto every node.
            If listImport(iList).Type = TYPE_SCULPT _
                    Or listImport(iList).Type = TYPE_BLEND Then
                ' Every node of a sculpt or blend list gets the list's terrain, replacing the
                ' per-node GUIDs set in CollectPoints.
                For inode As Integer = 0 To listImport(iList).Nodes.Count - 1
                    listImport(iList).Nodes(inode).Terrain = listImport(iList).Terrain
                Next
            End If
        Next

        ' Marks the loaded data as an import rather than a saved project, with no profile loaded.
        bProject = False
        bImport = True
        bProfileLoaded = False
        sPath_LastFileLoaded = sPath_Import
        Nodes.Nodes_AppendNodes(listImport)
        ' Compared after the append: when the sizes differ, listNodes also holds lists that did
        ' not come from this import. For example, 3 existing plus 2 imported gives 5 against 2.
        Dim bAppendedData As Boolean = (listNodes.Count <> listImport.Count)
        ' Imported lists were already consolidated among themselves in CollectPoints. This pass
        ' also merges them with the existing data, and runs only when data was appended.
        If bConsolidate And bAppendedData Then ConsolidateNodes(listNodes, True)
        ' Removes lists that ConsolidateNodes emptied after merging them into a neighbour.
        Nodes.DeleteEmptyLists()
        bNodesChanged = True
        sTitle_File = "Import of " & Path.GetFileName(sPath_Import)
        sFileName_Current = ""
        If bAppendedData Then sTitle_File = "Appended " & sTitle_File
        MainPanel.MakeTitle()

        ' Closing here stores the bounds through Form_Closing.
        Me.Close()

    End Sub

#End Region

#Region "ADE import"
    Function ImportADE(ByVal sFile As String) As Boolean
        MsgBox("ADE Import not yet implemented")
        Return False

    End Function

#End Region

#Region "bgl import"
    ''' <summary>
    ''' Reads the first two bytes to choose the bgl parser. An error text of "*" means the read
    ''' failed and no further message is shown. Any other non-empty text is shown. True is returned
    ''' only when no error text is left.
    ''' </summary>
    Function ImportBGL(sPath As String) As Boolean
        ' Three elements are allocated, but only the first two are read and tested.
        Dim bData(2) As Byte

        Dim sErr As String
        If ReadDataFile(sPath, bData, 0, 2, True) > 0 Then
            ' The path is added to the recent bgl list before its content is checked, so files
            ' that are then refused are listed too.
            MainPanel.ManageList(listProjects_bgl, sPath)
            ' First bytes 1,0 select ImportLWM; 1,2 select ImportCVX; anything else is refused.
            If bData(0) = 1 And bData(1) = 0 Then
                'File is LWM
                sErr = Me.ImportLWM(sPath)


            ElseIf bData(0) = 1 And bData(1) = 2 Then
                'File is CVX
                sErr = Me.ImportCVX(sPath)

            Else
                sErr = "This does not appear to be a terrain file"

            End If

            ' Lists left by a parser are reported through ShowElevDiff even when error text is
            ' set. A parser that found nothing and reported nothing still gets "No useable data".
            If listImport.Count > 0 Then
                Nodes.ShowElevDiff()

            ElseIf sErr = "" Then
                sErr = "No useable data to import"

            End If

        Else
            sErr = "*"

        End If

        ' "*" is used only for a failed read, so nothing is shown in that case.
        If sErr <> "" And sErr <> "*" Then MsgBox(sErr)

        Return (sErr = "")

    End Function

    ''' <summary>
    ''' Reads the whole file and follows its offsets. The int at &amp;H36 locates a header. The int
    ''' at that header plus &amp;H38 gives the data section relative to the header. Inside that
    ''' section come the version and the poly and point offsets. A zero data offset returns "" with
    ''' nothing decoded. Any read past the array end throws and is reported as not terrain data.
    ''' </summary>
    Private Function ImportLWM(ByVal sPath As String) As String
        Dim bData() As Byte = {}
        Dim iEntry As Integer
        Dim DataHeaderOffset As Integer
        Dim DataOffset As Integer
        Dim iVersion As Integer
        Dim iType As Integer
        Dim iCell As Integer
        Dim nLat_Base As Double
        Dim nLon_Base As Double
        Dim iAreaOffset As Integer
        Dim iPolyOffset As Integer
        Dim iIndexOffset As Integer
        Dim iPointOffset As Integer
        Dim iTotalPoly As Integer
        Dim iAreaEnd As Integer
        Dim polyFlatten As New List(Of importItem)
        Dim sErr As String = ""

        ' The main panel's poly type is set to AB_Flatten before the file is read, so it changes
        ' even if the import fails.
        MainPanel.cbPolyType.Text = "AB_Flatten"
        ' A length of -1 asks ReadDataFile for the whole file, which the offsets below index into.
        If ReadDataFile(sPath, bData, 0, -1, True) > 0 Then
            sPath_BGL_LWM = sPath
            Try
                DataHeaderOffset = BitConverter.ToInt32(bData, &H36)
                DataOffset = BitConverter.ToInt32(bData, DataHeaderOffset + &H38)
                If DataOffset <> 0 Then
                    DataOffset += DataHeaderOffset

                    ' Version 768 means two elevations per polygon and one interpolation byte per
                    ' point (iType 1). Version 513 means one elevation per polygon (iType 0).
                    ' Other values are refused.
                    iVersion = BitConverter.ToInt32(bData, DataOffset + 4)
                    If iVersion = 768 Then
                        iType = 1
                    ElseIf iVersion = 513 Then
                        iType = 0
                    Else
                        iType = -1
                    End If

                    If iType >= 0 Then
                        ' Both offsets are stored relative to DataOffset. The polygon count is at
                        ' the poly section plus 4, and the index table's offset, relative to that
                        ' section, is at plus 8.
                        iPolyOffset = BitConverter.ToInt32(bData, DataOffset + 8) + DataOffset
                        iPointOffset = BitConverter.ToInt32(bData, DataOffset + 12) + DataOffset
                        iTotalPoly = BitConverter.ToInt32(bData, iPolyOffset + 4)

                        iIndexOffset = BitConverter.ToInt32(bData, iPolyOffset + 8) + iPolyOffset
                        ' Each index entry is 12 bytes: a cell word, an area offset and an area
                        ' length. For 3 entries the loop reads iIndexOffset, +12 and +24.
                        For iEntry = iIndexOffset To iIndexOffset + (iTotalPoly - 1) * 12 Step 12
                            ' The cell number is the first int shifted right by 10. Only cells
                            ' whose low two bits are 2 or 3 are decoded; the rest are skipped.
                            iCell = BitConverter.ToInt32(bData, iEntry) >> 10
                            If (iCell And &H3) >= 2 Then
                                ' Bits 2 to 11 of the cell give the column and bits 12 to 21 give
                                ' the row. Column 384 gives 384 * 360 / 768 - 180 = 0, and row 256
                                ' gives 90 - 256 * 180 / 512 = 0. Column 0 and row 0 give -180 and
                                ' 90.
                                nLon_Base = ((iCell >> 2) And &H3FF) * 360 / 768 - 180
                                nLat_Base = 90 - ((iCell >> 12) And &H3FF) * 180 / 512
                                ' The area offset is relative to the point section, and the area
                                ' length comes from the third int of the entry.
                                iAreaOffset = BitConverter.ToInt32(bData, iEntry + 4) + iPointOffset
                                iAreaEnd = iAreaOffset + BitConverter.ToInt32(bData, iEntry + 8) - 1
                                ' iAreaEnd is start + length - 1. Areas are decoded until the offset
                                ' reaches it.
                                Do Until iAreaOffset >= iAreaEnd
                                    ' DecodeArea returns the offset just past the area it read,
                                    ' which drives this loop forward.
                                    iAreaOffset = DecodeArea(bData, iAreaOffset, iType, nLat_Base, nLon_Base, polyFlatten)
                                Loop

                            End If
                        Next

                        ' Called once, after every cell, so all decoded polygons are collected
                        ' together.
                        CollectPoints(polyFlatten)

                    Else
                        sErr = "This does not appear to be flatten data"

                    End If
                End If
            Catch ex As Exception
                sErr = "This does not appear to be terrain data"
            End Try
        Else
            sErr = "*"

        End If

        Return sErr

    End Function

    ''' <summary>
    ''' Reads one area at iOffset and returns the offset after it. The low 3 bits of the 16-bit
    ''' header give the polygon count. Bits 3 to 5 must be at least 6 for the polygons to be
    ''' decoded; other headers are skipped over whole. The bases are passed ByVal, so each area
    ''' starts again from the cell's base.
    ''' </summary>
    Private Function DecodeArea(ByVal data As Byte(), _
                                ByVal iOffset As Integer, _
                                ByVal fLWM As Integer, _
                                ByVal nLat_Base As Double, _
                                ByVal nLon_Base As Double, _
                                ByVal listLWM As List(Of importItem)) As Integer
        Dim iHdr As Short
        Dim iPolys As Integer

        iHdr = BitConverter.ToInt16(data, iOffset)
        ' A count of 7 is an escape: the byte after the header is added to it. For example, an
        ' extra byte of 5 gives 12 polygons, and the header becomes 3 bytes long.
        iPolys = iHdr And &H7
        If iPolys > 0 Then
            If ((iHdr And &H38) >= &H30) Then
                ' Shifts bind tighter than And, so these are bits 6 to 10 (longitude steps) and
                ' bits 11 to 15 (latitude steps). Latitude is subtracted, so areas move south from
                ' the cell's top edge.
                nLon_Base += ((iHdr >> 6 And &H1F) * INC_LON)
                nLat_Base -= ((iHdr >> 11 And &H1F) * INC_LAT)
                If iPolys = 7 Then
                    iPolys += data(iOffset + 2)
                    iOffset += 1
                End If
                ' Steps past the 2-byte header; the extra count byte was already counted above.
                iOffset += 2
                For ipoly As Integer = 0 To iPolys - 1
                    iOffset = DecodePoly(data, iOffset, fLWM, nLat_Base, nLon_Base, listLWM)
                Next
            Else
                ' An area with polygons but a different kind is 12 bytes long and is not decoded.
                iOffset += 12
            End If
        Else
            ' An empty area takes 2 bytes, or 5 when bit 3 of the header is clear.
            iOffset += 2
            If (iHdr And 8) = 0 Then iOffset += 3
        End If

        Return iOffset

    End Function

    ''' <summary>
    ''' Reads one polygon and adds it to listLWM as an LWM Flatten item, returning the offset after
    ''' its last point. The low 6 bits of the first byte give the point count, with 63 as an escape.
    ''' For example, an extra byte of 10 gives 73 points.
    ''' </summary>
    Private Function DecodePoly(ByVal data As Byte(), _
                                ByVal iOffset As Integer, _
                                ByVal fLWM As Integer, _
                                ByVal nLat_Base As Double, _
                                ByVal nLon_Base As Double, _
                                ByVal listLWM As List(Of importItem)) As Integer
        Dim iHdr As Integer
        Dim nElev As Double
        Dim nElev_left As Double
        Dim nElev_right As Double
        Dim iPoints As Integer
        Dim poly As importItem
        Dim ptImport As importPoint

        iHdr = data(iOffset)
        iPoints = iHdr And &H3F
        If fLWM = 0 Then
            ' The elevation is a 16-bit whole part plus a byte divided by 128. Whole part 100 with
            ' byte 64 gives 100.5.
            nElev = BitConverter.ToInt16(data, iOffset + 1) + data(iOffset + 3) / 128
            iOffset += 4
        Else
            ' With two elevations, each point carries a third byte that sets its place between
            ' left and right. Left 100, right 120 and byte 128 give 100 + 128 * 20 / 256 = 110.
            nElev_left = BitConverter.ToInt16(data, iOffset + 1) + data(iOffset + 3) / 128
            nElev_right = BitConverter.ToInt16(data, iOffset + 4) + data(iOffset + 6) / 128
            iOffset += 7
        End If
        If iPoints = &H3F Then
            iPoints += data(iOffset)
            iOffset += 1
        End If

        poly = New importItem()
        ' Named by position across the whole file, Poly_1, Poly_2 and so on, in decoding order.
        ' Terrain and Children stay "", so CollectPoints uses the default terrain and a zero child
        ' value.
        poly.Name = "Poly_" & (listLWM.Count + 1).ToString
        poly.Type = "LWM"
        poly.Subtype = "Flatten"
        For ipt As Integer = 0 To iPoints - 1
            ptImport = New importPoint
            ' Each point stores a longitude byte, then a latitude byte. Each is 1/256 of a step
            ' from the area base: longitude east and latitude south.
            ptImport.Lat = (nLat_Base - (data(iOffset + 1) * INC_LAT) / 256).ToString
            ptImport.Lon = (nLon_Base + (data(iOffset) * INC_LON) / 256).ToString
            iOffset += 2
            If fLWM > 0 Then
                nElev = nElev_left + ((data(iOffset) * (nElev_right - nElev_left) / 256))
                iOffset += 1
            End If
            ptImport.Alt_M = nElev.ToString
            poly.Points.Add(ptImport)
        Next
        listLWM.Add(poly)

        Return iOffset

    End Function

#Region "CVX import"
    ''' <summary>
    ''' Runs an external extractor program from the startup folder to write the bgl as XML in its
    ''' output folder, waits for it, then reads each AirportBounds vector with a TextureGuid as an
    ''' FLX item. The output file is deleted before the run, so an old file is never read, and
    ''' deleted again afterwards. An extractor that writes nothing produces no error text and no
    ''' items.
    ''' </summary>
    Private Function ImportCVX(ByVal sPath As String) As String
        Dim xmlDoc As XmlDocument
        Dim xNList As XmlNodeList
        Dim pr As Process
        Dim sError As String = ""
        Dim sFile As String
        Dim ptImport As importPoint
        Dim poly As importItem
        Dim polys As New List(Of importItem)

        xmlDoc = New XmlDocument
        ' With no resolver, the XML loader does not fetch external DTDs or entities named in the
        ' file.
        xmlDoc.XmlResolver = Nothing
        pr = New Process

        sFile = Application.StartupPath & "\CVX Extractor\output.XML\" _
                        & Path.GetFileNameWithoutExtension(sPath) & ".xml"
        DeleteFile(sFile, False)
        pr.StartInfo.FileName = Application.StartupPath & "\CVX Extractor\CvxExtractor.exe"
        ' The paths are quoted so that folders with spaces reach the extractor as single
        ' arguments.
        pr.StartInfo.Arguments = "-i """ & sPath & """ -t XML -o """ _
                        & Path.GetDirectoryName(sFile) & """ -f FLX"
        pr.StartInfo.UseShellExecute = True
        Try
            pr.Start()
            pr.WaitForExit()
        Catch ex As Exception
            sError = "Unable to decompile """ & sPath & """." & vbCrLf & vbCrLf _
                        & ex.Message & vbCrLf & vbCrLf
            DeleteFile(sFile, False)
        Finally
            pr.Dispose()
        End Try

        ' If starting the process failed, the file was deleted in the Catch, so this block is
        ' skipped and the start error is returned.
        If FileExists(sFile) Then
            sPath_BGL_CVX = sPath
            Try
                xmlDoc.Load(sFile)
                xNList = xmlDoc.GetElementsByTagName("VectorType")
                If xNList.Count > 0 Then
                    For Each xNode1 As XmlNode In xNList
                        For Each xNode2 As XmlNode In xNode1.Attributes
                            ' The attribute name must be "name" exactly; its value is matched in
                            ' any case.
                            If xNode2.Name.Equals("name") And xNode2.Value.Equals("AirportBounds", StringComparison.OrdinalIgnoreCase) Then
                                ' A record is made for every child, but only those that become FLX
                                ' are added. Names are numbered by polys.Count, so skipped
                                ' children use up no numbers.
                                For Each xnode3 As XmlNode In xNode1.ChildNodes
                                    poly = New importItem
                                    poly.Name = "Poly_" & (polys.Count + 1).ToString
                                    If xnode3.Name.Equals("Vector", StringComparison.OrdinalIgnoreCase) Then
                                        For Each xnode4 As XmlNode In xnode3.Attributes
                                            If xnode4.Name.Equals("TextureGuid", StringComparison.OrdinalIgnoreCase) Then
                                                poly.Terrain = xnode4.Value
                                                poly.Type = "FLX"
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    ' Every element four levels below the vector becomes one
                                    ' point. Latitude, Longitude and Altitude not found stay "",
                                    ' which then fails to parse in CollectPoints.
                                    If poly.Type <> "" Then
                                        For Each xnode4 As XmlNode In xnode3
                                            For Each xnode5 As XmlNode In xnode4
                                                For Each xnode6 As XmlNode In xnode5
                                                    For Each xnode7 As XmlNode In xnode6
                                                        ptImport = New importPoint
                                                        For Each xnode8 As XmlNode In xnode7.Attributes
                                                            If xnode8.Name.Equals("Latitude") Then
                                                                ptImport.Lat = xnode8.Value
                                                            ElseIf xnode8.Name.Equals("Longitude") Then
                                                                ptImport.Lon = xnode8.Value
                                                            ElseIf xnode8.Name.Equals("Altitude") Then
                                                                ptImport.Alt_M = xnode8.Value
                                                            End If
                                                        Next
                                                        poly.Points.Add(ptImport)
                                                    Next
                                                Next
                                            Next
                                        Next
                                        ' The last point is dropped. A vector with no points
                                        ' throws here, and the Catch below reports it as unable to
                                        ' load.
                                        poly.Points.RemoveAt(poly.Points.Count - 1) 'remove redundant point
                                        polys.Add(poly)

                                    End If
                                Next
                            End If
                        Next
                    Next
                    CollectPoints(polys)
                Else
                    ' Only reached when the XML has no VectorType elements at all.
                    sError = """" & sPath & """ is not a FSX flatten .bgl file"
                End If
            Catch ex As Exception
                sError = "Unable to load """ & sPath & """." _
                                & vbCrLf & "(" & ex.Message & ")"
            End Try
        End If
        DeleteFile(sFile, False)

        Return sError

    End Function
#End Region

#End Region

#Region "sbx Import"

    ''' <summary>
    ''' Reads the sbx as lines, and returns True only if CollectPoints produced lists. The first
    ''' line must be exactly "[Main]". That section's lines are removed, and a NoOfLWCIs= key in it
    ''' selects ImportSBX_FSX over ImportSBX_FS9.
    ''' </summary>
    Function ImportSBX(ByVal sPath As String) As Boolean
        Dim bFSX As Boolean = False
        Dim bImportOK As Boolean = False

        ' Cleared so lines from an earlier import in the same dialog are not read again.
        fileSBX.Clear()
        If ReadTextFile_List(sPath, fileSBX) > 0 Then
            MainPanel.ManageList(listProjects_sbx, sPath)

            If fileSBX(0).Equals("[Main]") Then
                fileSBX.RemoveAt(0)
                ' OrElse stops before indexing an empty list when [Main] is the only section.
                Do Until fileSBX.Count = 0 OrElse fileSBX(0).StartsWith("[")
                    If fileSBX(0).StartsWith("NoOfLWCIs=", StringComparison.OrdinalIgnoreCase) Then bFSX = True
                    fileSBX.RemoveAt(0)
                Loop

                If bFSX Then
                    ImportSBX_FSX()
                    sPath_SBX_X = sPath
                Else
                    ImportSBX_FS9()
                    sPath_SBX_9 = sPath
                End If

                ' The stored path for the chosen variant is set even if no item is accepted.
                CollectPoints(listSBX)
                Nodes.ShowElevDiff()
                bImportOK = (listImport.Count > 0)
                bNodesChanged = True

            Else
                MsgBox("No useable data to import")

            End If

        Else
            MsgBox("This does not appear to be a sBuilder .sbx file.")

        End If

        Return bImportOK

    End Function


    Friend Sub ImportSBX_FS9()
        Dim iLine As Integer
        Dim iSectionEnd As Integer
        Dim iSep As Integer

        Dim sLine As String
        Dim importThis As importItem
        Dim ID As UInt64
        Dim iField As Integer

        ' For a Guid, Nothing is Guid.Empty, so an unset default stops the whole import with the
        ' message below.
        If guidTerrain_Default <> Nothing Then
            iLine = 0
            ' iLine sits on a section header. The section runs to the next "[" line, at
            ' iSectionEnd, or to the end of the file.
            Do While iLine < fileSBX.Count
                ' Steps past the header line. The For below leaves iSectionEnd at fileSBX.Count
                ' when no further header exists.
                iLine += 1
                For iSectionEnd = iLine To fileSBX.Count - 1
                    If fileSBX(iSectionEnd).StartsWith("[") Then Exit For
                Next
                importThis = New importItem

                Do Until iLine >= iSectionEnd
                    sLine = fileSBX(iLine)
                    ' Checked against items already in listSBX, so a later section with a repeated
                    ' name gets a suffix.
                    If sLine.StartsWith("Name=") Then
                        importThis.Name = MakeNameUnique(sLine.Substring(5), listSBX)

                    ElseIf sLine.StartsWith("Type=") Then
                        sLine = sLine.Substring(5)
                        ' Substring(5) drops "VTP" and the next two characters. Layer is the text
                        ' before the first "/". The slice after it skips that "/" and one more
                        ' character and drops the last two. For VTP//3//"Road" x//, Layer is 3,
                        ' the slice is "Road" x, Subtype is Road and Modifier is x.
                        If sLine.StartsWith("VTP") Then
                            importThis.Type = "VTP"
                            sLine = sLine.Substring(5)
                            iSep = sLine.IndexOf("/")
                            importThis.Layer = sLine.Substring(0, iSep)
                            sLine = sLine.Substring(iSep + 2, sLine.Length - iSep - 4)
                            ' A numeric slice is taken whole as Subtype. Otherwise the text up to
                            ' the last double quote, minus its first character, is Subtype, and
                            ' the trimmed rest is Modifier.
                            If IsNumeric(sLine) Then
                                importThis.Subtype = sLine
                            Else
                                iSep = sLine.LastIndexOf("""")
                                importThis.Subtype = sLine.Substring(1, iSep - 1)
                                importThis.Modifier = sLine.Substring(iSep + 1).Trim
                            End If

                        ElseIf sLine.StartsWith("LWM") Then
                            importThis.Type = "LWM"
                            ' Fields are split on "//". The first is Subtype, and the rest are
                            ' appended to Modifier, each followed by a space, until two or fewer
                            ' characters remain. LWM//Flatten//a//b// gives Subtype Flatten and
                            ' Modifier "a b ".
                            sLine = sLine.Substring(5)
                            iSep = sLine.IndexOf("//")
                            importThis.Subtype = sLine.Substring(0, iSep)
                            sLine = sLine.Substring(iSep + 2) 'strip
                            Do Until sLine.Length <= 2
                                iSep = sLine.IndexOf("//")
                                importThis.Modifier &= sLine.Substring(0, iSep) & " "
                                sLine = sLine.Substring(iSep + 2)
                            Loop

                        ElseIf sLine.StartsWith("Other") Then
                            'fsx items start with various values in decending order
                            'ex:  Type=Other//////111//8//1//10/
                            importThis.Type = "EXC"
                            ' Everything from the first "//" on is kept and the final "/" dropped,
                            ' so the fields can be read from the right.
                            sLine = sLine.Substring(sLine.IndexOf("//"))
                            sLine = sLine.Substring(0, sLine.Length - 1) 'remove last "/"
                            ID = 0
                            Do Until sLine = ""
                                ' Fields are taken from the right: each keeps its low 25 bits and
                                ' is added after shifting ID left by 25. For the example above, ID
                                ' becomes 10, then (10 << 25) + 1, and so on. An empty field
                                ' parses as 0 but still shifts. Bits pushed past 64 are lost.
                                iSep = sLine.LastIndexOf("//")
                                Int32.TryParse(sLine.Substring(iSep + 2), iField)
                                ID = (ID << 25) + CUInt(iField And 33554431)
                                sLine = sLine.Substring(0, iSep)
                            Loop
                            importThis.Subtype = ID.ToString

                        Else
                            ' An unknown type skips the rest of the section, up to the next header.
                            ' Type stays "", so the item is not added.
                            iLine = iSectionEnd - 1

                        End If

                    Else
                        ' A Lat line starts a new point, and the Lon, Alt and Wid lines fill the
                        ' newest point, so each point must begin with its Lat line.
                        iSep = sLine.IndexOf("=") + 1
                        If sLine.StartsWith("Lat") Then
                            importThis.Points.Add(New importPoint)
                            importThis.Points(importThis.Points.Count - 1).Lat = sLine.Substring(iSep).Trim
                        ElseIf sLine.StartsWith("Lon") Then
                            importThis.Points(importThis.Points.Count - 1).Lon = sLine.Substring(iSep).Trim
                        ElseIf sLine.StartsWith("Alt") Then
                            importThis.Points(importThis.Points.Count - 1).Alt_M = sLine.Substring(iSep).Trim
                        ElseIf sLine.StartsWith("Wid") Then
                            importThis.Points(importThis.Points.Count - 1).width = sLine.Substring(iSep).Trim
                        End If

                    End If

                    iLine += 1
                Loop

                ' Only items whose Type was recognised are kept. EXC and VTP items are kept here
                ' but later ignored by CollectPoints.
                If importThis.Type <> "" Then listSBX.Add(importThis)

            Loop

        Else
            MsgBox("You have not yet specified a default flatten type which is needed when importing sBuilder SBX files.  Please do so (Options menu).")
        End If

    End Sub

    ''' <summary>
    ''' Walks the sections like ImportSBX_FS9 but reads Type, Guid and Children directly. Unlike
    ''' ImportSBX_FS9, it does not require a default terrain.
    ''' </summary>
    Friend Sub ImportSBX_FSX()
        Dim iLine As Integer
        Dim iSectionEnd As Integer
        Dim iSep As Integer
        Dim sLine As String
        Dim importThis As importItem

        iLine = 0
        Do While iLine < fileSBX.Count
            iLine += 1
            For iSectionEnd = iLine To fileSBX.Count - 1
                If fileSBX(iSectionEnd).StartsWith("[") Then Exit For
            Next
            importThis = New importItem

            Do Until iLine >= iSectionEnd
                sLine = fileSBX(iLine)
                If sLine.StartsWith("Name=") Then
                    importThis.Name = MakeNameUnique(sLine.Substring(5), listSBX)

                ElseIf sLine.StartsWith("Type=") Then
                    ' Upper-cased, so any casing of FLX matches the checks in CollectPoints.
                    importThis.Type = sLine.Substring(5).ToUpper

                ElseIf sLine.StartsWith("Guid=") Then
                    importThis.Terrain = sLine.Substring(5)

                ElseIf sLine.StartsWith("Children=") Then
                    ' Kept as text; CollectPoints parses it into the swallow and encapsulate
                    ' cases.
                    importThis.Children = sLine.Substring(9)

                Else
                    iSep = sLine.IndexOf("=") + 1
                    If sLine.StartsWith("Lat") Then
                        importThis.Points.Add(New importPoint)
                        importThis.Points(importThis.Points.Count - 1).Lat = sLine.Substring(iSep).Trim
                    ElseIf sLine.StartsWith("Lon") Then
                        importThis.Points(importThis.Points.Count - 1).Lon = sLine.Substring(iSep).Trim
                    ElseIf sLine.StartsWith("Alt") Then
                        importThis.Points(importThis.Points.Count - 1).Alt_M = sLine.Substring(iSep).Trim
                    ElseIf sLine.StartsWith("Wid") Then
                        importThis.Points(importThis.Points.Count - 1).width = sLine.Substring(iSep).Trim
                    End If

                End If

                'there is an error in SBX and incorrect items
                'are assigned as FLX.  This fixes it.
                If Not importThis.Type.Equals("FLX") Then
                    ' Runs after every line, so an item whose Guid is in listValidGuids becomes
                    ' FLX even if a later Type= line sets another type.
                    If listValidGuids.IndexOf(importThis.Terrain) >= 0 Then _
                            importThis.Type = "FLX"
                End If

                iLine += 1
            Loop

            ' Sections without a Type line are dropped, whatever points they hold.
            If importThis.Type <> "" Then listSBX.Add(importThis)

        Loop

    End Sub

    ''' <summary>
    ''' Names are compared in any case. On a match the list's count is appended: with 4 items, one
    ''' named Pad, a new "Pad" becomes "Pad_4". The result is not checked again.
    ''' </summary>
    Private Function MakeNameUnique(sName As String, listImport As List(Of importItem)) As String
        For Each itemImport As importItem In listImport
            If itemImport.Name.Equals(sName, StringComparison.OrdinalIgnoreCase) Then
                Return sName & "_" & listImport.Count.ToString
            End If
        Next
        Return sName

    End Function

#End Region

#Region "Collect points into lists of nodes"

    ''' <summary>
    ''' Turns each accepted item into Node objects and files them into listImport by shape and the
    ''' Children value. Levels are checked, winding is made counter-clockwise and elevations
    ''' averaged. It then consolidates. Any parse or index error ends the whole collection with one
    ''' message naming the last item reached.
    ''' </summary>
    Private Sub CollectPoints(ByVal listImported As List(Of importItem))
        Dim nElevDiff As Double
        Dim bClosed As Boolean
        Dim bSwallow As Boolean
        Dim bEncapsulate As Boolean
        Dim bBlend As Boolean
        Dim nAllElev As Single
        Dim nodeFlatten As New List(Of Node)
        Dim importNode As importPoint
        Dim guidNode As Guid
        Dim nListNode As Integer
        Dim nList As Integer
        Dim nPreviousList As Integer
        Dim nodePoint As Node = Nothing
        Dim nodeList As Nodelist2 = Nothing
        Dim nodeLists As New List(Of Nodelist2)
        Dim sName As String = ""

        Try
            ' Items that are neither FLX nor LWM Flatten are skipped without a message.
            For Each importSegment As importItem In listImported
                If importSegment.Type.Equals("FLX") _
                        Or (importSegment.Type.Equals("LWM") _
                        And importSegment.Subtype.Equals("Flatten", StringComparison.OrdinalIgnoreCase)) Then
                    bClosed = False
                    bSwallow = False
                    bEncapsulate = False
                    bBlend = False
                    ' An item named Blend (any case) asks for a blend list. Unnamed items get a
                    ' name built from the number of lists so far.
                    If importSegment.Name <> "" Then
                        sName = importSegment.Name
                        bBlend = sName.Equals("Blend", StringComparison.OrdinalIgnoreCase)
                    Else
                        sName = "Nodes " & listImport.Count.ToString
                    End If
                    If importSegment.Terrain <> "" Then
                        guidNode = New Guid(importSegment.Terrain)
                    Else
                        guidNode = guidTerrain_Default
                    End If
                    ' When TryParse fails, nPreviousList is set to 0, so an empty or non-numeric
                    ' Children value means neither swallow nor encapsulate.
                    Int32.TryParse(importSegment.Children, nPreviousList)

                    'determine if this item should trawl the parent for children, etc.
                    If importSegment.Points.Count >= 3 Then
                        'test to see if the item is open
                        For nListNode = importSegment.Points.Count - 1 To 1 Step -1
                            ' The item counts as closed only if every consecutive pair is within
                            ' 0.25, so a For that runs to completion leaves nListNode at 0.
                            nElevDiff = Math.Abs(Double.Parse(importSegment.Points(nListNode).Alt_M, CultureInfo.InvariantCulture) _
                                    - Double.Parse(importSegment.Points(nListNode - 1).Alt_M, CultureInfo.InvariantCulture))
                            ' Altitudes 10, 10.2 and 10.1 give steps of 0.1 and 0.2, so bClosed is
                            ' True. A step from 10 to 10.5 ends the loop early, and bClosed is
                            ' False.
                            If nElevDiff > 0.25 Then Exit For
                        Next
                        ' Items with fewer than 3 points keep bClosed, bSwallow and bEncapsulate
                        ' False, so they fall into the sculpt or blend branch.
                        bClosed = (nListNode <= 0)

                        ' A negative Children value makes the item a swallow candidate, whether or
                        ' not it is level.
                        If nPreviousList < 0 Then
                            bSwallow = True
                        ElseIf nPreviousList > 0 And Not bClosed Then
                            bEncapsulate = True
                        End If
                    End If

                    nodeFlatten = New List(Of Node)
                    ' Every node gets the item's terrain GUID. btnImport_Click later replaces it
                    ' on sculpt and blend lists.
                    For Each importNode In importSegment.Points
                        nodePoint = New Node
                        ' The files write numbers with a dot, whatever the culture.
                        nodePoint.Lat = Double.Parse(importNode.Lat, CultureInfo.InvariantCulture)
                        nodePoint.Lon = Double.Parse(importNode.Lon, CultureInfo.InvariantCulture)
                        nodePoint.Elev_M = Single.Parse(importNode.Alt_M, CultureInfo.InvariantCulture)
                        nodePoint.Terrain = guidNode
                        nodeFlatten.Add(nodePoint)
                    Next

                    'If a poly is CCW red fields (list3) are to the LEFT of list2 (black) as one looks at it
                    If Not PolyWindingIsCCW_LL(nodeFlatten) Then RewindPoly(nodeFlatten)

                    'test the data for allElev compliance
                    nAllElev = 0
                    For Each nodePoint In nodeFlatten
                        nAllElev += nodePoint.Elev_M
                    Next
                    ' Average elevation of the item: nodes at 10, 12 and 14 give 12. Contour lists
                    ' take it as their common elevation.
                    nAllElev = nAllElev / (nodeFlatten.Count)

                    'Sort stuff out
                    If bClosed And Not bSwallow Then
                        ' A level item that is not a swallow candidate becomes its own contour
                        ' list at the average elevation.
                        nodeList = Nodes_AddNewList(listImport, TYPE_CONTOUR, nAllElev, True, importSegment.Name, guidNode, False)
                    ElseIf bEncapsulate Then
                        ' INVALID_ELEV marks a list without one common elevation. ConsolidateNodes
                        ' never merges a list carrying it.
                        nodeList = Nodes_AddNewList(listImport, TYPE_SCULPT, INVALID_ELEV, True, importSegment.Name, guidNode, False)
                    ElseIf bSwallow Then
                        'the previous item is either CLOSED or it was a flatten child of a closed list
                        If nodeLists(-nPreviousList).Type = TYPE_CONTOUR And nodeLists(-nPreviousList).Flat And nodeLists(-nPreviousList).Closed Then
                            'add to parents children
                            nodeList = Nodes_AddNewList(nodeLists(-nPreviousList).Children, TYPE_HOLE, nAllElev, True, importSegment.Name, guidNode, False)
                        Else
                            'else it was a simple point or line
                            If bClosed Then
                                ' The index is -Children into the lists made earlier in this call,
                                ' so Children = -2 refers to the third one. An index out of range
                                ' throws and is caught below.
                                nodeList = Nodes_AddNewList(listImport, TYPE_CONTOUR, nAllElev, True, importSegment.Name, guidNode, False)
                            Else
                                nodeList = Nodes_AddNewList(listImport, TYPE_CONTOUR, INVALID_ELEV, True, importSegment.Name, guidNode, False)
                            End If
                        End If
                    Else
                        ' A Blend item gets its own blend list only if none exists yet. Otherwise
                        ' it joins the shared sculpt list.
                        If bBlend Then
                            ' Searched from the end. A For that finds no blend list leaves
                            ' nListNode at -1.
                            For nListNode = listImport.Count - 1 To 0 Step -1
                                If listImport(nListNode).Type = TYPE_BLEND Then Exit For
                            Next
                            bBlend = (nListNode < 0)
                        End If
                        If bBlend Then
                            nodeList = Nodes_AddNewList(listImport, TYPE_BLEND, INVALID_ELEV, True, "", guidNode, False)
                        Else
                            ' All other open items share the first sculpt list, which is created
                            ' if missing.
                            For nList = 0 To listImport.Count - 1
                                ' A For that finds no sculpt list leaves nList equal to
                                ' listImport.Count.
                                If listImport(nList).Type = TYPE_SCULPT Then Exit For
                            Next
                            If nList >= listImport.Count Then
                                nodeList = Nodes_AddNewList(listImport, TYPE_SCULPT, INVALID_ELEV, False, sName, guidNode, False)
                            Else
                                nodeList = listImport(nList)
                            End If
                        End If
                    End If
                    ' A list of type TYPE_NONE from Nodes_AddNewList stops the collection early,
                    ' before any consolidation.
                    If nodeList.Type = TYPE_NONE Then
                        'there is an error of some sort
                        Return
                    Else
                        nodeList.Nodes.AddRange(nodeFlatten)
                        ' nodeLists records every list in the order items were handled, including
                        ' a shared list each time it is reused, and swallow indices refer to it.
                        nodeLists.Add(nodeList)
                    End If

                End If
            Next
            ' The first pass merges when the box is checked. The second pass, run only then,
            ' removes nothing and rebuilds listNodes_ElevDiff from the merged lists.
            ConsolidateNodes(listImport, bConsolidate)
            If bConsolidate Then ConsolidateNodes(listImport, False)

        Catch ex As Exception
            MsgBox("Invalid value in item named " & sName & """.")
        End Try

    End Sub

    ''' <summary>
    ''' Runs three passes over the lists. When SamePoint returns True, bSame decides the outcome. If
    ''' it is True and bConsolidate is set, the duplicate is merged or removed. If bSame is False, a
    ''' node is added to listNodes_ElevDiff. Without bConsolidate, only listNodes_ElevDiff is
    ''' refilled.
    ''' </summary>
    Friend Sub ConsolidateNodes(ByRef listNodeLists As List(Of Nodelist2), _
                                ByVal bConsolidate As Boolean)
        Dim i01 As Integer
        Dim i02 As Integer
        Dim i03 As Integer
        Dim bSame As Boolean
        Dim i04 As Integer
        Dim iAbsorbed As Integer
        Dim listBase As List(Of Integer)
        Dim listSurround As List(Of Integer)
        Dim iInsertAt As Integer
        Dim iNodesLeft As Integer

        ' Cleared first, so the list reflects only this run and ends sorted by latitude.
        Common.listNodes_ElevDiff.Clear()

        'flatten is a special case as multiple flatten layers
        'can share nodes and we want them to have the same
        'elevation at those nodes.
        For i01 = 0 To listNodeLists.Count - 1
            ' Pass 1: each node of a flat contour list is tested against every node of every
            ' sculpt list.
            If listNodeLists(i01).Type = TYPE_CONTOUR And listNodeLists(i01).Flat Then
                For i02 = 0 To listNodeLists(i01).Nodes.Count - 1
                    For i03 = 0 To listNodeLists.Count - 1
                        If listNodeLists(i03).Type = TYPE_SCULPT Then
                            ' Runs backwards so that RemoveAt does not move nodes not yet tested.
                            For i04 = listNodeLists(i03).Nodes.Count - 1 To 0 Step -1
                                If SamePoint(listNodeLists(i01).Nodes(i02), _
                                             listNodeLists(i03).Nodes(i04), _
                                             bSame) Then
                                    If bSame Then
                                        If bConsolidate Then
                                            listNodeLists(i03).Nodes.RemoveAt(i04)
                                        End If
                                    Else
                                        ' A sculpt node at the same place but a different
                                        ' elevation can be added once for each flat node it
                                        ' matches.
                                        listNodes_ElevDiff.Add(listNodeLists(i03).Nodes(i04))
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Next

        'For each flatten node, look for a matching point in the same list,
        'tweak the parent and remove the child
        For i04 = 0 To listNodeLists.Count - 1
            ' Pass 2: within each sculpt list, each node is tested against the nodes after it.
            If listNodeLists(i04).Type = TYPE_SCULPT Then
                i02 = 0
                ' Do While rechecks Count after each removal. The inner For runs down to i02 + 1,
                ' so removals only shift nodes already tested.
                Do While i02 < listNodeLists(i04).Nodes.Count
                    For i03 = listNodeLists(i04).Nodes.Count - 1 To i02 + 1 Step -1
                        If SamePoint(listNodeLists(i04).Nodes(i02), _
                                     listNodeLists(i04).Nodes(i03), _
                                     bSame) Then
                            If bSame Then
                                'remove the child
                                If bConsolidate Then
                                    ' The later duplicate is merged into the earlier node by
                                    ' TweakNode and then removed.
                                    TweakNode(listNodeLists(i04).Nodes(i02), _
                                              listNodeLists(i04).Nodes(i03))
                                    listNodeLists(i04).Nodes.RemoveAt(i03)
                                End If
                            Else
                                listNodes_ElevDiff.Add(listNodeLists(i04).Nodes(i02))
                            End If
                        End If
                    Next
                    i02 += 1
                Loop
            End If
        Next

        'Post load, it is entirely possible to flatten an
        'existing elevation node (ie.  draw a flatten (type 1)
        'on an existing elevation node.  That node is then
        'deleted.  However, we need to look for where two
        'adjoining flattens (the deleted one and the one just
        'drawn) overlap.  If the difference in elevation is within
        'a given range these can be consolidated into a single
        'elevation node.
        For i03 = listNodeLists.Count - 1 To 1 Step -1
            ' Pass 3: each closed flat contour is paired with every earlier one. When they share
            ' corners, the later list is merged into the earlier list and then emptied.
            If listNodeLists(i03).Type = TYPE_CONTOUR And listNodeLists(i03).Closed And listNodeLists(i03).Flat Then
                For i01 = 0 To i03 - 1
                    If listNodeLists(i01).Type = TYPE_CONTOUR And listNodeLists(i01).Closed And listNodeLists(i01).Flat Then
                        listBase = New List(Of Integer)
                        listSurround = New List(Of Integer)
                        ' For each node of the earlier list, only the first matching node of the
                        ' later list is recorded, because of the Exit For.
                        For i02 = 0 To listNodeLists(i01).Nodes.Count - 1
                            ' This test does not depend on i02, so a pair whose AllElev_M values
                            ' differ by more than nSameElev_M is dropped on the first pass. A list
                            ' with the INVALID_ELEV marker is also never merged.
                            If nSameElev_M < Math.Abs(listNodeLists(i03).AllElev_M - listNodeLists(i01).AllElev_M) Then
                                Exit For
                            ElseIf listNodeLists(i03).AllElev_M = INVALID_ELEV Then
                                Exit For
                            Else
                                For i04 = 0 To listNodeLists(i03).Nodes.Count - 1
                                    If SamePoint(listNodeLists(i03).Nodes(i04), _
                                                 listNodeLists(i01).Nodes(i02), _
                                                 bSame) Then
                                        If bSame And bConsolidate Then
                                            listBase.Add(i02)
                                            listSurround.Add(i04)
                                            Exit For
                                        Else
                                            ' Only corners whose elevations differ are listed.
                                            If Not bSame Then listNodes_ElevDiff.Add(listNodeLists(i03).Nodes(i04))
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Next

                        ' Two or more shared corners are needed, and both index lists must be the
                        ' same length. Shared corners only count when bConsolidate is set, so
                        ' nothing is merged otherwise.
                        If listBase.Count >= 2 AndAlso listBase.Count = listSurround.Count Then
                            'need at least 2 overlaps.  Otherwise it is a coincidence
                            'they just share an edge
                            'in which case the child vertex could already be in the parent.
                            ReSequenceList(listBase, listNodeLists(i01).Nodes.Count, False)
                            ' The base list is put in ascending order and the surrounding list in
                            ' descending order around their lists, so the two runs line up end to
                            ' end.
                            ReSequenceList(listSurround, listNodeLists(i03).Nodes.Count, True)
                            'the child vertices need to run in the same direction
                            'and the other child vertices only add them in the gaps between them of
                            'the parent if they are not already there.  The best way to do this is
                            'from the end of the common parent vertices to the start wrapping around

                            TweakNode(listNodeLists(i01).Nodes(listBase(0)), listNodeLists(i03).Nodes(listSurround(0)))
                            ' Only the two end corners are merged with TweakNode; the shared
                            ' corners between them are removed below.
                            TweakNode(listNodeLists(i01).Nodes(listBase(listBase.Count - 1)), listNodeLists(i03).Nodes(listSurround(listSurround.Count - 1)))

                            ' Each removal moves the later nodes down one, so the indices left are
                            ' moved with them.
                            Do While listBase.Count > 2
                                ' With listBase {2,3,4,5}, removing node 3 gives {2,4,5}, shifted
                                ' to {2,3,4}. Removing node 3 again gives {2,3}. The two ends are
                                ' left next to each other.
                                Dim iRemoved As Integer = listBase(1)
                                listNodeLists(i01).Nodes.RemoveAt(iRemoved)
                                listBase.RemoveAt(1)
                                For i04 = 0 To listBase.Count - 1
                                    If listBase(i04) > iRemoved Then listBase(i04) -= 1
                                Next
                            Loop

                            ' Insertion starts just after the first shared corner, wrapping to 0
                            ' when that corner is the last node.
                            iInsertAt = (listBase(0) + 1) Mod listNodeLists(i01).Nodes.Count
                            iNodesLeft = listNodeLists(i03).Nodes.Count
                            ' The walk starts at the first shared corner and goes once round the
                            ' whole later list. For 5 nodes with listSurround {1,0}, it skips 1,
                            ' inserts clones of 2, 3 and 4 in order, and skips 0.
                            iAbsorbed = listSurround(0)
                            Do While iNodesLeft > 0
                                If listSurround.IndexOf(iAbsorbed) < 0 Then
                                    listNodeLists(i01).Nodes.Insert(iInsertAt, listNodeLists(i03).Nodes(iAbsorbed).Clone)
                                    iInsertAt += 1
                                End If
                                iNodesLeft -= 1
                                iAbsorbed = (iAbsorbed + 1) Mod listNodeLists(i03).Nodes.Count
                            Loop

                            ' The emptied list stays in place; DeleteEmptyLists in btnImport_Click
                            ' removes it later.
                            listNodeLists(i03).Nodes.Clear()

                        End If
                    End If
                Next
            End If
        Next

        ' Sorted with Compare_Node_Lat so the reported nodes come in latitude order.
        listNodes_ElevDiff.Sort(New Compare_Node_Lat)

    End Sub

    ''' <summary>
    ''' Checks that consecutive indices step by +1 (or -1 when bReverse) modulo nNodes. At the first
    ''' break it rotates the list right by Count - 2 - iI places, and only that first break is
    ''' handled.
    ''' </summary>
    Private Sub ReSequenceList(ByRef list As List(Of Integer), _
                               ByVal nNodes As Integer, _
                               ByVal bReverse As Boolean)
        'the child vertices need to run in the same direction

        Dim iDirection As Integer
        ' With list {0,1,4,5} and nNodes 6, the break comes at iI = 1. The inner loop runs Count -
        ' 1 - iI = 2 times: {5,0,1,4}, then {4,5,0,1}, which steps by one with wrap.
        Dim iRotate As Integer

        If bReverse Then
            iDirection = -1
        Else
            iDirection = 1
        End If

        For iI As Integer = 0 To list.Count - 2
            ' Adding nNodes before Mod keeps the value non-negative in reverse: from 0 with -1 and
            ' 6 nodes, (0 - 1 + 6) Mod 6 = 5.
            If (list(iI) + iDirection + nNodes) Mod nNodes <> list(iI + 1) Then
                For iRotate = 0 To list.Count - 2 - iI
                    list.Insert(0, list(list.Count - 1))
                    list.RemoveAt(list.Count - 1)
                Next
                Exit For
            End If
        Next
    End Sub

#End Region


    Private Sub Form_Closing(sender As Object, e As FormClosingEventArgs)
        ' The bounds are kept for the next opening and written to TS.ini.
        rectForm = Bounds
    End Sub
End Class
