Imports System.IO

''' <summary>
''' Holds the editor's node lists and blend profile, and provides the node and list types, undo/redo
''' of node edits, selection, list upkeep, and XML load/save with conversion of older binary files.
''' Edits go through Node_AddInsertUpdate and Node_Delete, which change a list, push the inverse
''' step onto listUndo (or listRedo while an undo is replayed) and call NodeChanged to set the
''' unsaved flag and drop cached triangles and polygons. UndoRedo replays the top entry of one
''' stack, and in doing so fills the other. Selection lives in each Node's Selected flag plus the
''' shared list_Selected/iNode_Selected and list_Captured/iNode_Captured markers, which deletions
''' reset. Files are read through GetData, after which Node_GetData fills empty terrains and rewinds
''' polygons, while CheckForChanges reports whether unsaved node or profile data may be discarded.
''' </summary>
Public Module Nodes
  ' List and node types, valued as Common's TYPE_* constants
  Friend Enum LineType
    ''' <summary>
    ''' Obsolete and OpenContour are met only in old binary files; GetData turns both into Contour
    ''' lists.
    ''' </summary>
    Obsolete = TYPE_FLATTEN
    Sculpt = TYPE_SCULPT
    Blend = TYPE_BLEND
    Hole = TYPE_HOLE
    Profile = TYPE_PROFILE
    Contour = TYPE_CONTOUR
    OpenContour = TYPE_CONTOUR_V1
  End Enum
  ''' <summary>
  ''' Profile and tNode_P share a value, so turning a value back into a name cannot tell them apart.
  ''' </summary>
  Friend Enum NodeType
    tNode_AC = TYPE_AC_CAPTURED
    Sculpt = TYPE_SCULPT
    Blend = TYPE_BLEND
    ProfileLinked = TYPE_HOLE
    Profile = TYPE_PROFILE
    tNode_P = TYPE_PROFILE
    Contour = TYPE_CONTOUR
  End Enum
  Friend Enum NODELIST_TYPE
    TERRAIN_NET = TYPE_BLEND
    TERRAIN_PROFILE = TYPE_PROFILE
  End Enum
  Friend Enum TerrainPolygonType
    Flatten = TYPE_CONTOUR
  End Enum
  ''' <summary>
  ''' Orders nodes by ascending latitude for sorting; nodes at the same latitude compare equal, so
  ''' their order is not fixed.
  ''' </summary>
  Public Class Compare_Node_Lat
    Implements IComparer(Of Node)
    Public Function Compare(x As Node, y As Node) As Integer _
      Implements IComparer(Of Node).Compare
      Return x.Lat.CompareTo(y.Lat)
    End Function ' IComparer(Of Node).Compare()
  End Class ' Compare_Node_Lat : IComparer(Of Node)

  ''' <summary>
  ''' With bClearNodes False the node lists stay, but undo/redo history, change flags, the profile
  ''' and the derived flatten lines, triangles and polygons are still discarded before the redraw.
  ''' </summary>
  Friend Sub Node_NewData(bClearNodes As Boolean)
    ' Clear variables
    If bClearNodes Then listNodes.Clear()
    listUndo.Clear()
    listRedo.Clear()
    bNodesChanged = False
    bProfileChanged = False
    bHotCursor_On = False
    ' A new empty profile object is assigned rather than clearing the old one, so any reference
    ' still held to the previous profile keeps its nodes.
    listProfile = New Nodelist2()
    listLines_Flatten.Clear()
    listTriangles.Clear()
    listPolys.Clear()
    ' Draw images
    RefreshDisplay()
  End Sub

  ''' <summary>
  ''' Returns True when the caller may go ahead. fData &gt;= 0 checks node changes and fData &lt;= 0
  ''' checks profile changes, so 0 checks both and the prompt then reads "node and profile data".
  ''' Answering Yes clears only the local copies, so the result is True while bNodesChanged and
  ''' bProfileChanged stay set.
  ''' </summary>
  Friend Function CheckForChanges(sMsg As String, fData As Integer) As Boolean
    ' See if unsaved changes were made and values were imported
    Dim bChanges_Nodes As Boolean = bNodesChanged And fData >= 0
    Dim bChanges_Profile As Boolean = bProfileChanged And fData <= 0
    Dim sChanges As String
    If bChanges_Nodes Or bChanges_Profile Then
      If bChanges_Nodes Then
        sChanges = "node"
      Else
        sChanges = ""
      End If
      If bChanges_Profile Then
        If bChanges_Nodes Then
          sChanges += " and profile"
        Else
          sChanges = "profile"
        End If
      End If
      If MsgBox("You have imported or made changes to " & sChanges & " data that have not been saved.  " & sMsg & " anyway?",
              MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
        bChanges_Nodes = False
        bChanges_Profile = False
      End If
    End If
    Return Not (bChanges_Nodes Or bChanges_Profile)
  End Function
#Region " Node List2 "
  ''' <summary>
  ''' One point of a list, with its selection flag and the terrain it belongs to; Serializable so
  ''' old binary files and DeepCopy_Object can carry it, and it is also written as XML inside
  ''' Nodelist2.
  ''' </summary>
  <Serializable>
  Public Class Node
    Implements ICloneable
    Public Lat As Double = 0.0
    Public Lon As Double = 0.0
    Public Elev_M As Single = 0.0
    Public Selected As Boolean = False
    Public UserInt As Integer
    Public Terrain As Guid = Guid.Empty
    Sub New() ' Initialize to "out of bounds" numbers
      Lat = INVALID_POSN
      Lon = INVALID_POSN
      Elev_M = INVALID_ELEV
      Selected = False
    End Sub ' New()
    ''' <summary>
    ''' Terrain stays Guid.Empty here; the loaders later replace empty terrains with the list's
    ''' terrain or guidTerrain_Default.
    ''' </summary>
    Sub New(lat_ As Double, lon_ As Double, elev_ As Single) ' To create new node
      Lat = lat_
      Lon = lon_
      Elev_M = elev_
      Selected = False
    End Sub ' New(Double, Double, Single)
    ''' <summary>
    ''' Exact comparison of position and elevation only; Selected, UserInt and Terrain are ignored.
    ''' It overloads rather than overrides Object.Equals, so default-comparer lookups such as
    ''' List.Contains or IndexOf do not call it.
    ''' </summary>
    Function Equals(node As Node) As Boolean
      Return Lat = node.Lat AndAlso Lon = node.Lon And Elev_M = node.Elev_M
    End Function
    Function CloneNode() As Object Implements ICloneable.Clone
      Return MemberwiseClone()
    End Function ' CloneNode()
    ''' <summary>
    ''' Typed copy; GetData uses it to give converted lists node objects of their own.
    ''' </summary>
    Friend Function Clone() As Node
      Return DirectCast(Me.MemberwiseClone, Node)
    End Function ' Clone()
    Friend Function CloneList() As List(Of Node)
      Return DirectCast(Me.MemberwiseClone, List(Of Node))
    End Function ' CloneList() 
    Friend Function DeepCopy() As Node
      ' All fields are value types, so a member-wise copy is a full copy
      Return DirectCast(Me.MemberwiseClone, Node)
    End Function ' DeepCopy()
  End Class ' Node

  ' Node list.  Serializable and XML Serializable
  <Serializable>
  Public Class Nodelist2
    Public Name As String = ""
    ''' <summary>
    ''' Holds a LineType value and is compared against LineType members throughout the module.
    ''' </summary>
    Public Type As Int32 = TYPE_NONE
    Public Terrain As Guid = Guid.Empty
    Public Closed As Boolean = False ' Line or Polygon
    ''' <summary>
    ''' A flat list keeps every node at AllElev_M; Nodes_AddNewList sets Flat exactly when it is
    ''' given an elevation other than INVALID_ELEV.
    ''' </summary>
    Public Flat As Boolean = False
    Public AllElev_M As Single = INVALID_ELEV
    Public Nodes As New List(Of Node)
    ''' <summary>
    ''' Hole lists under a contour; NodeLists_WithHoles and DeleteEmptyLists reach only this one
    ''' level.
    ''' </summary>
    Public Children As New List(Of Nodelist2)
    Friend Enum Type_Enum
      eProfile = TYPE_PROFILE
      eFlatten = TYPE_CONTOUR
    End Enum
    Friend Function Clone() As Nodelist2
      Return DirectCast(Utilities.DeepCopy(Me), Nodelist2)
    End Function
  End Class

#End Region
#Region " Node List 1 "
  ' Obsolete node list.  Serializable and non-XML Serializable
  <Serializable>
  Public Class NodeList
    Public Name As String = ""
    Public Type As Int32 = TYPE_NONE
    Public Terrain As Guid = Guid.Empty
    ''' <summary>
    ''' Old parent/child links stored as indices; GetData copies only name, type, terrain, flatten
    ''' elevation and nodes, so these links are dropped.
    ''' </summary>
    Public Children As List(Of Int32) = New List(Of Int32)
    Public ChildOf As Int32 = -1
    Public FlattenElev_M As Single = 0.0 ' Node elevation to which flattened elevation matches
    Public Nodes As New List(Of Node)
    Friend Function Clone() As NodeList
      Return DirectCast(Utilities.DeepCopy(Me), NodeList)
    End Function ' Clone()
  End Class

  ' Old binary files are read into their own types only; a file naming any other type does not
  ' contain node data.
  Private Class NodeListBinder
    Inherits Runtime.Serialization.SerializationBinder
    ''' <summary>
    ''' Type.GetType returns Nothing for a name it cannot resolve, and Nothing is outside the
    ''' allowed set too, so any unlisted or unknown type ends in InvalidCastException, which GetData
    ''' reports as a file without node data.
    ''' </summary>
    Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
      Dim t As Type = Type.GetType(typeName & ", " & assemblyName)
      If {GetType(List(Of NodeList)), GetType(NodeList), GetType(List(Of Node)), GetType(Node), GetType(List(Of Int32)), GetType(Guid)}.Contains(t) Then Return t
      Throw New InvalidCastException
    End Function
  End Class
#End Region

#Region " Undo/Redo "

  ''' <summary>
  ''' One undo or redo entry for a single list. A NodeIndex of 0 or more means each stored node is
  ''' the earlier value of a replaced node at that index; a negative NodeIndex n means position
  ''' -n-1, where a stored node is inserted back and a Nothing entry means the node inserted there
  ''' is removed. Stored nodes apply to consecutive positions.
  ''' </summary>
  Class Undo
    Friend List As Nodelist2
    Friend NodeIndex As Int32
    Friend Nodes As New List(Of Node)
    Sub New()
      Me.List = Nothing
      Me.NodeIndex = -1
      Me.Nodes = New List(Of Node)
    End Sub
  End Class

  ''' <summary>
  ''' Replaces the node at iNode when iNode is 0 or more; otherwise inserts at -iNode-1, clamped to
  ''' the end, so -1 inserts at the front and -6 on a 3-node list appends at index 3. The inverse
  ''' goes onto listUndo, or onto listRedo when bUndo marks an UndoRedo replay, and bGroup adds it
  ''' to the top entry instead of a new one. The node becomes captured and selected without clearing
  ''' other selections.
  ''' </summary>
  Friend Sub Node_AddInsertUpdate(list As Nodelist2, iNode As Int32, node As Node, bUndo As Boolean, bGroup As Boolean)
    Dim iPoint As Int32
    Dim undoItem As New Undo
    If list Is Nothing Then Exit Sub
    Dim undos As List(Of Undo)
    If bUndo Then undos = listRedo Else undos = listUndo
    If bGroup And undos.Count > 0 Then undoItem = undos(0)
    undoItem.List = list
    ' iPoint is the position whose current node is saved: the node being replaced, or for an
    ' insert whatever sits there now, which the insert branch then overwrites with Nothing.
    If iNode >= 0 Then iPoint = iNode Else iPoint = -iNode - 1
    If list.Nodes.Count > iPoint Then
      undoItem.Nodes.Add(list.Nodes(iPoint))
    Else
      undoItem.Nodes.Add(node)
    End If
    If iNode >= 0 And iNode < list.Nodes.Count Then
      undoItem.NodeIndex = iNode
      list.Nodes(iNode) = node
    Else
      iNode = -iNode - 1 ' Insert
      If iNode > list.Nodes.Count Then iNode = list.Nodes.Count
      list.Nodes.Insert(iNode, node)
      undoItem.NodeIndex = -iNode - 1
      ' Nothing marks the step as an insert, and UndoRedo reverses such a step with Node_Delete.
      If undoItem.Nodes.Count > 0 Then undoItem.Nodes(undoItem.Nodes.Count - 1) = Nothing
    End If
    list_Captured = list
    iNode_Captured = iNode
    Node_SelectSingle(list, iNode, True, False)
    If bGroup And undos.Count > 0 Then undos(0) = undoItem Else undos.Insert(0, undoItem)
    NodeChanged(list)
  End Sub

  ''' <summary>
  ''' Removes the node at iNode, which must be a valid index, and records it with NodeIndex -iNode-1
  ''' so that undo inserts it back there; deleting index 2, for example, stores -3. A grouped delete
  ''' adds the node to the top entry and keeps that entry's NodeIndex, so grouped steps are read
  ''' back at consecutive positions.
  ''' </summary>
  Friend Sub Node_Delete(list As Nodelist2, iNode As Int32, bUndo As Boolean, bGroup As Boolean)
    Dim undoItem As New Undo
    If list Is Nothing Then Exit Sub
    Dim undos As List(Of Undo)
    If bUndo Then undos = listRedo Else undos = listUndo
    If bGroup And undos.Count > 0 Then
      undoItem = undos(0)
    Else
      undoItem.List = list
      undoItem.NodeIndex = -iNode - 1
    End If
    undoItem.Nodes.Add(list.Nodes(iNode))
    If bGroup And undos.Count > 0 Then undos(0) = undoItem Else undos.Insert(0, undoItem)
    list.Nodes.RemoveAt(iNode)
    ' Flatten lines and triangles are derived from the nodes, so they are dropped here.
    listLines_Flatten.Clear()
    listTriangles.Clear()
    ' Captured and single-selection markers that point at the removed index are reset; markers at
    ' later indices of the same list are not shifted.
    If list Is list_Captured And iNode = iNode_Captured Then
      list_Captured = Nothing
      iNode_Captured = -1
    End If
    If list Is list_Selected And iNode = iNode_Selected Then
      list_Selected = Nothing
      iNode_Selected = -1
    End If
    NodeChanged(list)
  End Sub

  ''' <summary>
  ''' Sets the unsaved flag for the data set that owns list, which is what CheckForChanges later
  ''' tests, and drops the cached triangles and polygons.
  ''' </summary>
  Friend Sub NodeChanged(list As Nodelist2)
    If list Is listProfile Then bProfileChanged = True Else bNodesChanged = True
    listTriangles.Clear()
    listPolys.Clear()
  End Sub

  ''' <summary>
  ''' Replays and removes the top entry of listUndo (bUndo True) or of listRedo. Each step goes
  ''' through Node_AddInsertUpdate or Node_Delete with the same bUndo, and those record the inverse
  ''' on the other stack. Example: an entry with NodeIndex -3 and nodes {A, Nothing} inserts A at
  ''' index 2, moves to -4, and deletes index 3. An empty stack only beeps.
  ''' </summary>
  Friend Sub UndoRedo(bUndo As Boolean)
    Dim iNode As Int32, bGroup As Boolean, iNode_Curr As Int32, iNode_Delete As Int32
    Dim list As Nodelist2, undos As List(Of Undo)
    If bUndo Then undos = listUndo Else undos = listRedo
    If undos.Count > 0 Then
      list = undos(0).List
      bGroup = undos(0).Nodes.Count > 1
      iNode_Curr = undos(0).NodeIndex
      ' Selections are cleared first; each replayed insert or replace then selects the node it
      ' touched.
      Node_ClearSelections()
      For iNode = 0 To undos(0).Nodes.Count - 1
        ' The group's first step starts a new entry, the later ones join it.
        Dim bJoin As Boolean = bGroup And iNode > 0
        If iNode_Curr >= 0 Then
          Node_AddInsertUpdate(list, iNode_Curr, undos(0).Nodes(iNode), bUndo, bJoin)
        ElseIf undos(0).Nodes(iNode) IsNot Nothing Then
          Node_AddInsertUpdate(list, iNode_Curr, undos(0).Nodes(iNode), bUndo, bJoin)
        Else
          iNode_Delete = iNode_Curr : If iNode_Delete < 0 Then iNode_Delete = -iNode_Delete - 1
          Node_Delete(list, iNode_Delete, bUndo, bJoin)
        End If
        ' Negative indices count downward, so the position -n-1 moves up by one, matching how
        ' grouped steps were recorded.
        If iNode_Curr < 0 Then iNode_Curr = iNode_Curr - 1 Else iNode_Curr = iNode_Curr + 1
      Next iNode
      ' The entry is removed only after the loop; the replay writes to the other stack, so
      ' undos(0) is still the entry being replayed.
      undos.RemoveAt(0)
      RefreshDisplay()
    Else
      Beep()
    End If
  End Sub
#End Region
#Region " Selection "

  ''' <summary>
  ''' Counts selected nodes in the profile, in every top-level list and in their hole children;
  ''' Nothing entries in the lists are skipped.
  ''' </summary>
  Friend Function Node_CountSelected() As Int32
    Dim iNode As Int32, list As Nodelist2, nodeCurr As Node, iSelected As Int32 = 0
    For iNode = 0 To listProfile.Nodes.Count - 1
      If listProfile.Nodes(iNode).Selected Then iSelected += 1
    Next iNode
    For Each list In NodeLists_WithHoles()
      For Each nodeCurr In list.Nodes
        If nodeCurr IsNot Nothing Then
          If nodeCurr.Selected Then iSelected += 1
        End If
      Next nodeCurr
    Next list
    Return iSelected
  End Function

  ''' <summary>
  ''' Clears every Selected flag in the same lists Node_CountSelected visits, then the
  ''' single-selection marker; the captured markers are left as they are.
  ''' </summary>
  Friend Sub Node_ClearSelections()
    Dim iNode As Int32, list As Nodelist2
    For iNode = 0 To listProfile.Nodes.Count - 1
      listProfile.Nodes(iNode).Selected = False
    Next iNode
    For Each list In NodeLists_WithHoles()
      For iNode = 0 To list.Nodes.Count - 1
        If list.Nodes(iNode) IsNot Nothing Then list.Nodes(iNode).Selected = False
      Next iNode
    Next list
    list_Selected = Nothing
    iNode_Selected = -1
  End Sub

  ''' <summary>
  ''' Selects every node of the captured list, whether it is the profile or not, and clears the
  ''' single-selection marker because several nodes are now selected.
  ''' </summary>
  Friend Sub Node_SelectAllPeers()
    Dim nodeCurr As Node, iNode As Int32
    If list_Captured Is listProfile Then
      For iNode = 0 To listProfile.Nodes.Count - 1
        listProfile.Nodes(iNode).Selected = True
      Next iNode
    ElseIf list_Captured IsNot Nothing Then
      For Each nodeCurr In list_Captured.Nodes
        nodeCurr.Selected = True
      Next nodeCurr
    End If
    list_Selected = Nothing
    iNode_Selected = -1
  End Sub

  ''' <summary>
  ''' Sets one node's flag. Selecting makes that node the single-selection marker, while deselecting
  ''' clears the marker when bClear is set or when no selected node remains anywhere. A Nothing list
  ''' or a negative index does nothing.
  ''' </summary>
  Friend Sub Node_SelectSingle(ByRef list As Nodelist2, iNode As Int32, bSelect As Boolean, bClear As Boolean)
    If list IsNot Nothing And iNode >= 0 Then
      If bClear Then Node_ClearSelections()
      list.Nodes(iNode).Selected = bSelect
      If bSelect Then
        list_Selected = list
        iNode_Selected = iNode
      Else
        If bClear Or Node_CountSelected() = 0 Then list_Selected = Nothing : iNode_Selected = -1
      End If
    End If
  End Sub

  Friend Sub Node_SelectToggle(ByRef list As Nodelist2, iNode As Int32, bClear As Boolean)
    If list IsNot Nothing And iNode >= 0 Then
      Node_SelectSingle(list, iNode, Not list.Nodes(iNode).Selected, bClear)
    End If
  End Sub

  ''' <summary>
  ''' Selects from iLastSelected to the captured node along the captured list, wrapping past the end
  ''' when the captured index is lower. Example: with 10 nodes, iLastSelected 8 and captured index
  ''' 2, Index2Select becomes 12 and indices 8, 9, 0, 1 and 2 are selected.
  ''' </summary>
  Friend Sub Node_SelectRange()
    Dim Index2Select As Int32
    If list_Captured IsNot Nothing And iLastSelected >= 0 Then
      Index2Select = iNode_Captured
      If Index2Select < iLastSelected Then Index2Select = Index2Select + list_Captured.Nodes.Count
      For iNode_Curr As Int32 = iLastSelected To Index2Select
        list_Captured.Nodes(iNode_Curr Mod list_Captured.Nodes.Count).Selected = True
      Next iNode_Curr
    End If
    list_Selected = Nothing
    iNode_Selected = -1
  End Sub

  ''' <summary>
  ''' Turns the rectangle between the captured and current mouse points into lat/lon bounds and
  ''' selects the profile and top-level list nodes inside it; with bCtrl, nodes already selected
  ''' stay selected. Hole child lists are not visited.
  ''' </summary>
  Friend Sub Node_SelectInSelectBox(bCtrl As Boolean)
    Dim listSculpt As Nodelist2, iNode As Int32
    Dim minLat As Double, maxLat As Double, minLon As Double, maxLon As Double
    ' Latitude falls as mouse Y grows, so minLat holds the larger latitude and maxLat the smaller
    ' one, which is why the tests below look reversed.
    minLat = nLat_Orig - Math.Min(nCaptured_Mouse_Y, nMouse_Y) / nInc_Lat
    maxLat = nLat_Orig - Math.Max(nCaptured_Mouse_Y, nMouse_Y) / nInc_Lat
    minLon = nLon_Orig + Math.Min(nCaptured_Mouse_X, nMouse_X) / nInc_Lon
    maxLon = nLon_Orig + Math.Max(nCaptured_Mouse_X, nMouse_X) / nInc_Lon
    list_Selected = Nothing
    iNode_Selected = -1
    ' Profile
    For iNode = 0 To listProfile.Nodes.Count - 1
      ' And binds tighter than OrElse, so this reads (bCtrl And Selected) OrElse inside-the-box.
      listProfile.Nodes(iNode).Selected = bCtrl And listProfile.Nodes(iNode).Selected _
        OrElse
        (listProfile.Nodes(iNode).Lat <= minLat AndAlso listProfile.Nodes(iNode).Lat >= maxLat _
        AndAlso listProfile.Nodes(iNode).Lon >= minLon AndAlso listProfile.Nodes(iNode).Lon <= maxLon)
    Next iNode
    ' Node lists
    For Each listSculpt In listNodes
      For iNode = 0 To listSculpt.Nodes.Count - 1
        listSculpt.Nodes(iNode).Selected = bCtrl And listSculpt.Nodes(iNode).Selected _
          OrElse
          (listSculpt.Nodes(iNode).Lat <= minLat AndAlso listSculpt.Nodes(iNode).Lat >= maxLat _
          AndAlso listSculpt.Nodes(iNode).Lon >= minLon AndAlso listSculpt.Nodes(iNode).Lon <= maxLon)
      Next iNode
    Next listSculpt
  End Sub

  ''' <summary>
  ''' Builds the hover text: for listAC_Captured the simulator position, otherwise the list name,
  ''' category, terrain, elevation in display units and indices. With the hot cursor on and a
  ''' selected list, a final line says whether a click replaces the node (Sculpt lists) or adds a
  ''' node of the selected list's type.
  ''' </summary>
  Friend Function Node_TooltipText(list As Nodelist2, iNode As Int32) As String
    Dim sTip As String = "", sAction As String = "", Terrain As Guid
    If list Is listAC_Captured Then
      ' The heading is shifted into 0–360 before formatting, so -30 gives 330; elevations are
      ' divided by k2M_Elev to show them in sUnits_Elev.
      sTip = "Lat: " & FormatPos(nSim_Lat, sUnits_Posn, True) _
      & vbCrLf & "Lon: " & FormatPos(nSim_Lon, sUnits_Posn, False) _
      & vbCrLf & "Hdg: " & ((nSim_Hdg + 360.0F) Mod 360.0F).ToString("0.0") _
      & vbCrLf & "Alt: " & (nSim_Alt_M / k2M_Elev).ToString(sFormat_Elev) & " " & sUnits_Elev _
      & vbCrLf & "Gnd: " & (nSim_GroundElev_M / k2M_Elev).ToString(sFormat_Elev) & " " & sUnits_Elev
    Else
      sTip = "List Name: " & list.Name & vbCrLf & "Category: "
      If list Is listProfile Then
        sTip = sTip & "Profile" & vbCrLf _
          & "Terrain: " & GetTerrainName(listProfile.Nodes(iNode).Terrain) & vbCrLf _
          & "Elevation: " & (listProfile.Nodes(iNode).Elev_M / k2M_Elev).ToString(sFormat_Elev) & " " & sUnits_Elev _
        & vbCrLf & "Node Index = " & iNode.ToString
      Else
        Select Case list.Type
          Case LineType.Sculpt
            sTip = sTip & "Sculpt"
            Terrain = list.Nodes(iNode).Terrain
          Case LineType.Contour
            sTip = sTip & "Contour - "
            If list.Closed Then sTip = sTip & "closed, " Else sTip = sTip & "open, "
            If list.Flat Then sTip = sTip & "flat" Else sTip = sTip & "sloped"
            Terrain = list.Nodes(iNode).Terrain
          Case LineType.Blend
            sTip = sTip & "Blend"
            Terrain = list.Nodes(iNode).Terrain
          Case LineType.Hole
            sTip = sTip & "Hole"
            ' Hole lists report the list's terrain; the other kinds report the hovered node's own
            ' terrain.
            Terrain = list.Terrain
        End Select
        sTip = sTip & vbCrLf _
          & "Terrain: " & GetTerrainName(Terrain) & vbCrLf _
          & "Elevation: "
        If list.Type = LineType.Blend Then
          sTip = sTip & "tbd"
        Else
          sTip = sTip & (list.Nodes(iNode).Elev_M / k2M_Elev).ToString(sFormat_Elev) & " " & sUnits_Elev
        End If
        ' Find the node list index
        Dim iListIndex As Int32
        ' A list that is not top-level, such as a hole child, finishes the loop with iListIndex
        ' equal to listNodes.Count.
        For iListIndex = 0 To listNodes.Count - 1
          If list Is listNodes(iListIndex) Then Exit For
        Next
        sTip += vbCrLf & "Node List/0-Based Index (Count) = " & iListIndex.ToString & "/" & iNode.ToString & " (" & list.Nodes.Count.ToString & ")"
        If bHotCursor_On And list_Selected IsNot Nothing Then
          Select Case list_Selected.Type
            Case LineType.Sculpt : sAction = "sculpt"
            Case LineType.Contour : sAction = "contour"
            Case LineType.Blend : sAction = "blend"
            Case LineType.Hole : sAction = "hole"
          End Select
          sTip = sTip & vbCrLf & vbCrLf & "Click to "
          If list.Type = LineType.Sculpt Then sTip = sTip & "replace with a " Else sTip = sTip & "add a new "
          sTip = sTip & sAction & " node"
        End If
      End If
    End If
    Return sTip
  End Function
#End Region
#Region " General "

  Friend Function NodeLists_WithHoles() As IEnumerable(Of Nodelist2)
    ' The node lists, then their holes, which are child lists of their contours
    Return listNodes.Concat(listNodes.SelectMany(Function(l) l.Children))
  End Function

  ''' <summary>
  ''' Only when zoomed in (nZoom above 1), checks whether any selected profile or top-level list
  ''' node lies outside the view and asks the user. Returns False only when such a node exists and
  ''' the answer is not Yes. Nodes exactly on an edge count as off-screen.
  ''' </summary>
  Friend Function ChkSelectedOnScreen() As Boolean
    Dim bOffscreen As Boolean = False
    Dim list As Nodelist2
    If nZoom > 1.0 Then
      ' The view's far corner is the origin mirrored through the centre; for nLat_Orig 10 and
      ' nLat_Ctr 9 the lower latitude edge is 8.
      Dim lat_ctr As Double = nLat_Ctr - (nLat_Orig - nLat_Ctr)
      Dim lon_ctr As Double = nLon_Ctr + (nLon_Ctr - nLon_Orig)
      For Each nodeCurr As Node In listProfile.Nodes
        If nodeCurr IsNot Nothing Then
          If nodeCurr.Selected Then
            If nodeCurr.Lat >= nLat_Orig OrElse nodeCurr.Lat <= lat_ctr OrElse nodeCurr.Lon <= nLon_Orig OrElse nodeCurr.Lon >= lon_ctr Then
              bOffscreen = True
              Exit For
            End If
          End If
        End If
      Next
      If bOffscreen = False Then
        For Each list In listNodes
          For Each nodeCurr As Node In list.Nodes
            If nodeCurr IsNot Nothing Then
              If nodeCurr.Selected Then
                If nodeCurr.Lat >= nLat_Orig OrElse nodeCurr.Lat <= lat_ctr OrElse nodeCurr.Lon <= nLon_Orig OrElse nodeCurr.Lon >= lon_ctr Then
                  bOffscreen = True
                  ' Exit For leaves only the node loop; the check after that loop leaves the list
                  ' loop.
                  Exit For
                End If
              End If
            End If
          Next
          If bOffscreen Then Exit For
        Next
      End If
    End If
    If bOffscreen AndAlso MsgBox("One or more selected nodes are off-screen. Continue?",
                                 MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Moves nodeRef to the midpoint of both nodes in position and elevation; nodeTest is not
  ''' changed.
  ''' </summary>
  Friend Sub TweakNode(ByRef nodeRef As Node, ByRef nodeTest As Node)
    nodeRef.Lat = (nodeRef.Lat + nodeTest.Lat) / 2
    nodeRef.Lon = (nodeRef.Lon + nodeTest.Lon) / 2
    nodeRef.Elev_M = (nodeRef.Elev_M + nodeTest.Elev_M) / 2
  End Sub

  ''' <summary>
  ''' True when the nodes lie within nSamePlace_M of each other in latitude and in longitude, each
  ''' checked on its own, so the test region is a box rather than a circle. The longitude threshold
  ''' is divided by nLat_Cos because a degree of longitude spans fewer metres away from the equator;
  ''' with nLat_Cos 0.5 it is twice the latitude threshold. bElev_Match reports the nSameElev_M test
  ''' and does not affect the result.
  ''' </summary>
  Friend Function SamePoint(ByRef nodeTest As Node, ByRef nodeRef As Node, ByRef bElev_Match As Boolean) As Boolean
    Dim nLat_Thresh As Double, nLon_Thresh As Double, nElev_Thresh As Double, bLat_Match As Boolean, bLon_Match As Boolean
    nLat_Thresh = nSamePlace_M / DEG2M
    nLon_Thresh = nLat_Thresh / nLat_Cos
    nElev_Thresh = nSameElev_M
    bElev_Match = Math.Abs(nodeTest.Elev_M - nodeRef.Elev_M) <= nElev_Thresh
    bLat_Match = Math.Abs(nodeTest.Lat - nodeRef.Lat) <= nLat_Thresh
    bLon_Match = Math.Abs(nodeTest.Lon - nodeRef.Lon) <= nLon_Thresh
    Return Not nodeRef Is Nothing AndAlso Not nodeTest Is Nothing AndAlso bLat_Match AndAlso bLon_Match
  End Function

  ''' <summary>
  ''' Appends a new list to listNodelist and returns it. With no name given, a default is built,
  ''' such as "Hole 4" when four lists exist, and bAsk lets the user edit it. An empty name, as from
  ''' cancelling the InputBox, returns a new list that was never added, so callers must check the
  ''' list count rather than Nothing.
  ''' </summary>
  Friend Function Nodes_AddNewList(ByRef listNodelist As List(Of Nodelist2), fType As Int32, nElev_M As Single, bClosed As Boolean,
                                   sName As String, guid As Guid, bAsk As Boolean) As Nodelist2
    Dim list As New Nodelist2
    If sName = "" Then
      If fType = LineType.Blend Then
        sName = "Blend Outline"
      Else
        If fType = LineType.Hole Then
          sName = "Hole"
        ElseIf fType = LineType.Contour Then
          sName = "Contour"
        End If
        sName = sName & " " & listNodelist.Count.ToString
      End If
      If bAsk Then sName = InputBox("What do you wish to name this collection of nodes?", , sName)
    End If
    If sName = "" Then Return list
    listNodelist.Add(New Nodelist2)
    list = listNodelist.Item(listNodelist.Count - 1)
    list.Type = fType
    list.Terrain = guid
    list.AllElev_M = nElev_M
    list.Name = sName
    list.Flat = nElev_M <> INVALID_ELEV
    list.Closed = bClosed
    Return list
  End Function

  ''' <summary>
  ''' Empties the list from the end so that earlier indices stay valid. Each removal is a separate
  ''' undo entry, and the empty list itself stays until DeleteEmptyLists runs.
  ''' </summary>
  Friend Sub DeleteNodeList(list As Nodelist2)
    For iNode As Int32 = list.Nodes.Count - 1 To 0 Step -1
      Node_Delete(list, iNode, False, False)
    Next iNode
  End Sub

  ''' <summary>
  ''' Shows the positions collected in listNodes_ElevDiff, or a short non-modal notice when there
  ''' are none.
  ''' </summary>
  Friend Sub ShowElevDiff()
    Dim listElevDiff As New List(Of String), iListIndex As Int32, nodeDiff As Node
    If listNodes_ElevDiff.Count > 0 Then
      listElevDiff.Clear()
      For Each nodeDiff In listNodes_ElevDiff
        listElevDiff.Add(FormatPos(nodeDiff.Lat, sUnits_Posn, True) & vbTab & FormatPos(nodeDiff.Lon, sUnits_Posn, False))
      Next
      ' Remove repetitive entries
      For iListIndex = listElevDiff.Count - 1 To 1 Step -1
        ' Only neighbouring equal lines are merged; walking backward keeps RemoveAt from skipping
        ' entries, and equal lines that are not neighbours both remain.
        If listElevDiff(iListIndex).Equals(listElevDiff(iListIndex - 1)) Then listElevDiff.RemoveAt(iListIndex)
      Next
      MsgBox_List.Open(listElevDiff, "Terrain Sculptor",
         "Nodes at or near the following locations differ in elevation more than " & (nSameElev_M / k2M_Elev).ToString(sFormat_Elev) _
         & " " & sUnits_Elev & vbCrLf _
         & "To examine further select the Nodes/Locate Elevation Differences"" menu item:")
    Else
      MessageBox_NonModal.MsgBox_NonModal("No abnormal elevation differences", MessageBox_NonModal.PauseLengths.Short, -1)
    End If
  End Sub

  Friend Sub Nodes_SetFlattenNodeElev(List As Nodelist2)
    ' Set all nodes of the list to the list's elevation
    Dim nNew_Elev_M = List.AllElev_M
    For Each nodeCurr As Node In List.Nodes
      nodeCurr.Elev_M = nNew_Elev_M
    Next
  End Sub

  ''' <summary>
  ''' Returns the last closed contour or hole in listNodes whose polygon contains the node,
  ''' searching from the end so later lists win, or Nothing. Open contours and hole child lists are
  ''' not tested.
  ''' </summary>
  Friend Function Node_EnclosedBy(ByRef node As Node) As Nodelist2
    Dim iList As Int32, list As Nodelist2 = Nothing
    For iList = listNodes.Count - 1 To 0 Step -1
      If (listNodes(iList).Type = LineType.Contour AndAlso listNodes(iList).Closed _
      OrElse listNodes(iList).Type = LineType.Hole) AndAlso PtInPoly(node, listNodes(iList).Nodes) Then
        list = listNodes(iList)
        Exit For
      End If
    Next
    Return list
  End Function

  ''' <summary>
  ''' Returns the list's index in listNodes, or -1 when it is absent, because the backward loop then
  ''' finishes at -1.
  ''' </summary>
  Friend Function Node_GetListIndex(ByRef list As Nodelist2) As Int32
    Dim iListIndex As Int32
    For iListIndex = listNodes.Count - 1 To 0 Step -1
      If list Is listNodes(iListIndex) Then Exit For
    Next
    Return iListIndex
  End Function

  ''' <summary>
  ''' Merges lists read from another file. Sculpt nodes join the last Sculpt list, with the node
  ''' objects themselves added, or the list is copied in when no Sculpt list exists. Contour and
  ''' Hole lists are added separately, with an empty terrain first set to guidTerrain_Default on the
  ''' incoming list. Blend, Profile and any other types are skipped.
  ''' </summary>
  Friend Sub Nodes_AppendNodes(ByRef listAppend As List(Of Nodelist2))
    Dim iList As Int32, iAppend As Int32, iParent As Int32
    ' Verify parent type
    If listNodes.Count > 0 Then
      For iParent = listNodes.Count - 1 To 0 Step -1
        If listNodes(iParent).Type = LineType.Blend Then Exit For
      Next
    Else
      iParent = -1
    End If
    Dim iParent_Orig As Int32 = listNodes.Count
    For iAppend = 0 To listAppend.Count - 1
      If Not listAppend(iAppend).Type = LineType.Blend And Not listAppend(iAppend).Type = LineType.Profile Then
        If listAppend(iAppend).Type = LineType.Sculpt Then
          ' Get last sculpt node list
          For iList = listNodes.Count - 1 To 0 Step -1
            If listNodes(iList).Type = LineType.Sculpt Then Exit For
          Next iList
          ' iList is -1 after the loop when no Sculpt list exists.
          If iList >= 0 Then
            listNodes(iList).Nodes.AddRange(listAppend(iAppend).Nodes)
          Else
            listNodes.Add(listAppend(iAppend).Clone)
          End If
        ElseIf listAppend(iAppend).Type = LineType.Contour Or listAppend(iAppend).Type = LineType.Hole Then
          ' Keep line/ring lists separate
          If listAppend(iAppend).Terrain = Guid.Empty Then listAppend(iAppend).Terrain = guidTerrain_Default
          listNodes.Add(listAppend(iAppend).Clone)
        End If
      End If
    Next iAppend
  End Sub

  ''' <summary>
  ''' Moves every selected node of the non-Sculpt top-level lists into the last Sculpt list, first
  ''' creating one (after asking for a name) when none exists and giving up if that is cancelled. A
  ''' moved node first takes its list's terrain unless the list is a Blend, is inserted at index 0
  ''' of the Sculpt list, and is removed from its old list in a second pass; each insert and each
  ''' delete is its own undo entry.
  ''' </summary>
  Friend Sub ConvertNodesToSculpt()
    ' Verify a sculpt parent list has been created
    Dim iList As Int32, iListParent As Int32, iNode As Int32
    Dim nodeCurr As Node
    For iListParent = listNodes.Count - 1 To 0 Step -1
      If listNodes(iListParent).Type = LineType.Sculpt Then Exit For
    Next
    ' Add a new destination Sculpt list if necessary
    If iListParent < 0 Then
      iListParent = listNodes.Count
      ' On cancel Nodes_AddNewList returns an unattached list rather than Nothing, so the
      ' unchanged count is the test that works.
      If Nodes_AddNewList(listNodes, LineType.Sculpt, 0, False, "", Guid.Empty, True) Is Nothing _
        OrElse listNodes.Count <= iListParent Then Exit Sub
    End If
    ' To allow moving  to other terrain list, locate other terrain selected nodes and add them as dup node
    '  at end of sculpt list
    For iList = 0 To listNodes.Count - 1
      If listNodes(iList).Type <> LineType.Sculpt Then
        For iNode = listNodes(iList).Nodes.Count - 1 To 0 Step -1
          nodeCurr = listNodes(iList).Nodes(iNode)
          If nodeCurr.Selected Then
            If listNodes(iList).Type <> LineType.Blend Then listNodes(iList).Nodes(iNode).Terrain = listNodes(iList).Terrain
            ' The same node object is inserted and stays selected; because Sculpt lists are
            ' excluded from the pass below, only its entries in the other lists are deleted.
            If nodeCurr.Selected Then Node_AddInsertUpdate(listNodes(iListParent), -1, nodeCurr, False, False)
            bNodesChanged = True
          End If
        Next iNode
      End If
    Next iList
    ' Remove the duplicate non-Sculpt nodes
    For iList = 0 To listNodes.Count - 1
      If listNodes(iList).Type <> LineType.Sculpt Then
        For iNode = listNodes(iList).Nodes.Count - 1 To 0 Step -1
          If listNodes(iList).Nodes(iNode).Selected Then Node_Delete(listNodes(iList), iNode, False, False)
        Next iNode
      End If
    Next iList
    RefreshDisplay()
  End Sub

  ''' <summary>
  ''' Removes empty hole children first, then empty top-level lists, walking backward so that
  ''' RemoveAt does not skip the next list.
  ''' </summary>
  Friend Sub DeleteEmptyLists()
    ' Delete empty node lists
    Dim iList As Int32
    For iList = listNodes.Count - 1 To 0 Step -1
      listNodes(iList).Children.RemoveAll(Function(l) l.Nodes.Count = 0)
      If listNodes(iList).Nodes.Count = 0 Then listNodes.RemoveAt(iList)
    Next
  End Sub

#End Region
#Region " File "

  ''' <summary>
  ''' Writes listNodes as XML after normalizing it in place: empty lists are removed, and a node is
  ''' dropped when it lies within 1 m of the node before it in both latitude and longitude. Three
  ''' nodes 0.5 m apart in a row collapse to the first, since the backward loop compares each node
  ''' to a predecessor still present. The thinning stays even if the write fails, and bNodesChanged
  ''' is cleared only after a successful write.
  ''' </summary>
  Friend Function NodeList_SaveData(sPath_File As String) As Boolean
    ' Save parent list to file
    Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(List(Of Nodelist2)))
    Dim stream_output As System.IO.FileStream = Nothing
    Dim iList As Int32, iPoint As Int32, bSaved As Boolean = False
    ' Normalize
    DeleteEmptyLists()
    For iList = listNodes.Count - 1 To 0 Step -1
      For iPoint = listNodes(iList).Nodes.Count - 1 To 1 Step -1 ' Remove nodes within 1 m of the previous node
        If Math.Abs(listNodes(iList).Nodes(iPoint).Lat - listNodes(iList).Nodes(iPoint - 1).Lat) * DEG2M < 1.0 _
        AndAlso Math.Abs(listNodes(iList).Nodes(iPoint).Lon - listNodes(iList).Nodes(iPoint - 1).Lon) * DEG2M * nLat_Cos < 1.0 Then
          listNodes(iList).Nodes.RemoveAt(iPoint)
        End If
      Next iPoint
    Next iList
    Try ' Serialize failure due to permission error is not caught by specific error handler
      stream_output = New System.IO.FileStream(sPath_File, FileMode.Create, FileAccess.Write, FileShare.None)
      serializer.Serialize(stream_output, listNodes)
      stream_output.Close()
      bSaved = True
      bNodesChanged = False
    Catch ex As Exception
      MsgBox("Unable to save data." & vbCrLf & vbCrLf & ex.Message)
    Finally
      ' Closing again after the Try's Close does nothing; this Close releases the file when
      ' serialization threw.
      If Not stream_output Is Nothing Then stream_output.Close()
    End Try
    Return bSaved
  End Function

  ''' <summary>
  ''' Replaces all node data with the file's lists and then repairs them: Contour and Hole lists
  ''' with one or two nodes may be emptied on request, empty node terrains take the list's terrain
  ''' (Contour, Hole) or guidTerrain_Default, and Contour and Blend rings with more than two nodes
  ''' are rewound when PolyWindingIsCCW_LL reports False. A missing file yields a single empty list,
  ''' which DeleteEmptyLists removes, so the result is False.
  ''' </summary>
  Friend Function Node_GetData(sPath_File As String) As Boolean
    Node_NewData(True)
    listNodes = GetData(sPath_File, True)
    For iList As Int32 = 0 To listNodes.Count - 1
      If listNodes(iList).Type = LineType.Contour Or listNodes(iList).Type = LineType.Hole Then
        ' If no nodes, don't ask
        If listNodes(iList).Nodes.Count > 0 AndAlso listNodes(iList).Nodes.Count < 3 _
          AndAlso MsgBox("Ring/Line """ & listNodes(iList).Name _
                         & """ has fewer than three nodes. Delete it?",
                         MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
          ' This goes through Node_Delete, so the load also sets bNodesChanged and leaves undo
          ' entries behind.
          DeleteNodeList(listNodes(iList))
        End If
        For iNode As Int32 = 0 To listNodes(iList).Nodes.Count - 1
          If listNodes(iList).Nodes(iNode).Terrain = Guid.Empty Then listNodes(iList).Nodes(iNode).Terrain = listNodes(iList).Terrain
        Next
      Else
        For iNode As Int32 = 0 To listNodes(iList).Nodes.Count - 1
          If listNodes(iList).Nodes(iNode).Terrain = Guid.Empty Then listNodes(iList).Nodes(iNode).Terrain = guidTerrain_Default
        Next iNode
      End If
      If listNodes(iList).Type = LineType.Contour Or listNodes(iList).Type = LineType.Blend Then
        If listNodes(iList).Nodes.Count > 2 AndAlso Not PolyWindingIsCCW_LL(listNodes(iList).Nodes) Then RewindPoly(listNodes(iList).Nodes)
      End If
    Next iList
    ' Delete empty node lists
    DeleteEmptyLists()
    bSelectBox = False
    Node_ClearSelections()
    Return listNodes.Count > 0
  End Function

  ''' <summary>
  ''' Merges a file's lists into the current ones. A missing file still gives one empty list from
  ''' GetData, so the result is True in that case too.
  ''' </summary>
  Friend Function Node_AppendData(sPath_File As String) As Boolean
    Dim listData As List(Of Nodelist2) = GetData(sPath_File, True)
    If listData.Count > 0 Then Nodes_AppendNodes(listData)
    Return listData.Count > 0
  End Function
  ''' <summary>
  ''' Loads the blend profile. When sPath does not exist the user picks a .tsp file starting in its
  ''' folder, and the file is passed to MainPanel.ManageList with listProjects_tsp. The first list
  ''' read becomes listProfile, with every node deselected and empty terrains set to
  ''' guidTerrain_Default. The return value tells whether the profile has nodes, which after a
  ''' cancelled dialog or an unreadable file describes the profile already loaded.
  ''' </summary>
  Friend Function LoadProfile(sPath As String) As Boolean
    Dim listProfiles As New List(Of Nodelist2), sDir As String
    If sPath <> "" Then
      sDir = Path.GetDirectoryName(sPath)
    Else
      sDir = ""
    End If
    If Not FileExists(sPath) Then sPath = GetFileToOpen(sDir, False, "", "tsp", "Please select the blend profile you wish to use.")
    If sPath <> "" Then
      MainPanel.ManageList(listProjects_tsp, sPath)
      listProfiles = GetData(sPath, False)
      ' GetData has reported a file it could not read; the profile already loaded stays.
      If listProfiles.Count = 0 Then Return False
      listProfile = listProfiles(0)
      bProfileLoaded = True
      bProfileChanged = False
      For iNode As Int32 = 0 To listProfile.Nodes.Count - 1
        listProfile.Nodes(iNode).Selected = False
        If listProfile.Nodes(iNode).Terrain = Guid.Empty Then listProfile.Nodes(iNode).Terrain = guidTerrain_Default
      Next iNode
      RefreshDisplay()
    End If
    Return listProfile.Nodes.Count > 0
  End Function

  ''' <summary>
  ''' Reads node lists from a file. A file starting with the XML declaration is read as XML;
  ''' anything else is read as an old binary file through NodeListBinder, as a List(Of NodeList)
  ''' when bList is True or as a single NodeList (old profile) otherwise, and then converted. A
  ''' missing file gives one empty Nodelist2. After a read error the message is shown and whatever
  ''' was built is returned, which is empty when deserialization failed.
  ''' </summary>
  Private Function GetData(sPath_File As String, bList As Boolean) As List(Of Nodelist2)
    Dim stream_input As System.IO.FileStream = Nothing, bStream As Byte() = New Byte(50) {}
    Dim iNode_In As Int32, listNew As New Nodelist2, sMsg_Err As String = ""
    Dim list As New List(Of Nodelist2), listBACKWARDS As New List(Of NodeList), iListIndex As Int32 = -1
    If FileExists(sPath_File, True) Then
      Try ' Serialize failure due to permission error is not caught by specific error handler
        stream_input = New System.IO.FileStream(sPath_File, FileMode.Open, FileAccess.Read, FileShare.Read)
        ' Only the first 21 bytes are compared, the length of <?xml version="1.0"?>, so a
        ' declaration carrying other attributes such as an encoding does not match and is read as
        ' binary; Position is reset so that the deserializer sees the whole file.
        stream_input.Read(bStream, 0, 50)
        stream_input.Position = 0
        If GetStringFromBytes(bStream, 0, 21).Equals("<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?>") Then ' XML file
          Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(List(Of Nodelist2)))
          list = DirectCast(serializer.Deserialize(stream_input), List(Of Nodelist2))
        Else
          If bList Then
            listBACKWARDS = DirectCast(New Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = New NodeListBinder}.Deserialize(stream_input), List(Of NodeList))
          Else ' Old profile file
            listBACKWARDS.Add(New NodeList)
            listBACKWARDS.Item(0) = DirectCast(New Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = New NodeListBinder}.Deserialize(stream_input), NodeList)
          End If
        End If
        stream_input.Close()
        ' XML input leaves listBACKWARDS empty, so this conversion runs only for binary files.
        If list.Count = 0 Then ' Old format
          For iList As Int32 = 0 To listBACKWARDS.Count - 1
            listNew = New Nodelist2 : listNew.Name = listBACKWARDS(iList).Name : listNew.Type = listBACKWARDS(iList).Type : listNew.Terrain = listBACKWARDS(iList).Terrain
            If listNew.Type = LineType.Sculpt Then
              ' The single-line If makes all three statements conditional: the first Sculpt list
              ' creates one merged "Sculpt Nodes" list, and every Sculpt list's node objects are
              ' then added to it.
              If iListIndex < 0 Then iListIndex = list.Count : listNew.Name = "Sculpt Nodes" : list.Add(listNew)
              list(iListIndex).Nodes.AddRange(listBACKWARDS(iList).Nodes)
            Else
              ' Old Obsolete, Hole, Contour and OpenContour lists all become Contour lists: flat
              ' unless the old type was Contour, closed unless it was OpenContour, and flat ones
              ' keep FlattenElev_M. An old Hole list, for example, becomes a closed flat Contour
              ' at its FlattenElev_M.
              If listBACKWARDS(iList).Type = LineType.Obsolete OrElse listBACKWARDS(iList).Type = LineType.Hole _
                   OrElse listBACKWARDS(iList).Type = LineType.Contour OrElse listBACKWARDS(iList).Type = LineType.OpenContour Then
                listNew.Type = LineType.Contour
                listNew.Flat = listBACKWARDS(iList).Type <> LineType.Contour
                listNew.Closed = listBACKWARDS(iList).Type <> LineType.OpenContour
                If listNew.Flat Then listNew.AllElev_M = listBACKWARDS(iList).FlattenElev_M Else listNew.AllElev_M = INVALID_ELEV
              ElseIf listBACKWARDS(iList).Type = LineType.Blend Then
                listNew.Closed = True
              End If
              For iNode_In = 0 To listBACKWARDS(iList).Nodes.Count - 1
                listNew.Nodes.Add(listBACKWARDS(iList).Nodes(iNode_In).Clone)
              Next iNode_In
              list.Add(listNew)
            End If
          Next iList
        End If
      Catch ex As System.InvalidCastException
        sMsg_Err = "This file does not appear to contain node data."
      Catch ex As Exception
        sMsg_Err = "Unable to retrieve data." & vbCrLf & vbCrLf & ex.Message
      End Try
      If sMsg_Err <> "" Then MsgBox(sMsg_Err)
    Else
      list.Add(New Nodelist2)
    End If

    Return list
  End Function

  ''' <summary>
  ''' Saves listProfile as XML wrapped in a one-element List(Of Nodelist2), so GetData and
  ''' LoadProfile read it like any node file. The dialog starts in the folder of the first
  ''' listProjects_tsp entry when a profile was loaded, otherwise the first listProjects_tsd entry
  ''' when in a project. Returns False for an empty profile, a cancelled dialog or a failed write.
  ''' </summary>
  Friend Function SaveProfile() As Boolean
    Dim sPath_File As String
    Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(List(Of Nodelist2)))
    Dim stream_output As System.IO.FileStream = Nothing, listProfile2 As New List(Of Nodelist2), iNode As Int32, bSaved As Boolean = False
    Dim sPath_Dir As String
    If listProfile.Nodes.Count > 0 Then
      If bProfileLoaded Then
        sPath_Dir = listProjects_tsp(0)
      ElseIf bProject Then
        sPath_Dir = listProjects_tsd(0)
      Else
        sPath_Dir = ""
      End If
      If sPath_Dir <> "" Then sPath_Dir = Path.GetDirectoryName(sPath_Dir)
      sPath_File = GetFileForSave(sPath_Dir, False, "Profile_xxx", "", "tsp", True, Nothing, "Please select file to save")
      ' Consecutive nodes at exactly the same position are merged before the dialog result is
      ' checked, so this happens even on cancel; unlike NodeList_SaveData there is no 1 m
      ' tolerance.
      For iNode = listProfile.Nodes.Count - 1 To 1 Step -1
        If listProfile.Nodes(iNode).Lat = listProfile.Nodes(iNode - 1).Lat And listProfile.Nodes(iNode).Lon = listProfile.Nodes(iNode - 1).Lon Then
          listProfile.Nodes.RemoveAt(iNode)
        End If
      Next iNode
      ' Exit Function returns the default value False.
      If sPath_File = "" Then Exit Function
      Try ' Serialize failure due to permission error is not caught by specific error handler
        listProfile2.Add(listProfile)
        stream_output = New System.IO.FileStream(sPath_File, FileMode.Create, FileAccess.Write, FileShare.None)
        serializer.Serialize(stream_output, listProfile2)
        stream_output.Close()
        MessageBox_NonModal.MsgBox_NonModal("Data Saved", MessageBox_NonModal.PauseLengths.Short, -1)
        bProfileChanged = False
        bSelectBox = False
        bSaved = True
      Catch ex As Exception
        MsgBox("Unable to save data." & vbCrLf & vbCrLf & ex.Message)
      Finally
        If Not stream_output Is Nothing Then stream_output.Close()
      End Try
    End If
    Return bSaved
  End Function

  ''' <summary>
  ''' Makes a deep copy by binary-serializing obj into memory and reading it back, so every object
  ''' in its graph must be serializable; objects inside obj come back as new instances, with shared
  ''' references still shared.
  ''' </summary>
  Friend Function DeepCopy_Object(obj As Object) As Object
    Dim ms As New System.IO.MemoryStream(1000)
    Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
    Dim objDeepCopy As Object
    formatter.Serialize(ms, obj)
    ms.Seek(0, SeekOrigin.Begin)
    objDeepCopy = formatter.Deserialize(ms)
    ms.Close()
    Return objDeepCopy
  End Function ' DeepCopy_Object()

#End Region

End Module
