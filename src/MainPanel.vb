' Declares the designer-managed half of the main window: timers, mouse and drag state, and the
' menu, text box, combo box and scroll bar controls bound WithEvents. GetKeyState, GetCursorPos
' and ScreenToClient keep the shape of the native user32 calls but are built on WinForms'
' ModifierKeys, MousePosition and PointToClient, so callers written against the native signatures
' need no P/Invoke. Dispose first tears down the menu drop-downs depth-first, then the component
' container, and the Finally block makes sure the base form is disposed even if either earlier
' step throws.
Option Strict On
Option Explicit On

Imports System.Math
Imports System.ComponentModel
Imports System.Runtime.InteropServices     'Allows import of user.dll functions

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainPanel
    Inherits System.Windows.Forms.Form

    Private tmrSlew As Timer
    Private tmrZoom As Timer
    Private btnMouseOver As Button
    Private nMouse_Lat As Double
    Private nMouse_Lon As Double
    Private nCaptured_MouseOffset_X As Integer
    Private nCaptured_MouseOffset_Y As Integer
    Private bDrag As Boolean
    Private ptCursor As Point
    Private pHotCursor As cmnuNodeProcess
    Private bNodeElevLater As Boolean


    'Constant offsets used to allow image display when window sizing [has to be defined before GetCaptions]
    Friend rectForm As Rectangle
    'Used to dynamically generate captions, tooltips
    Private nRounding_Dist As Double            'Defines lat/lon to metres for rounding
    '

    Private tmrStartup As Timer            'Defines timer used on startup
    '
    'Define variables for loading control
    '
    Friend sTitle As String             'Allows original Form text to be captured / used to restore text

    Private bSim_Posn_Changed As Boolean
    Private szLast As Size

    Private iSelectedIndex_cbFlattenType As Integer

    Private iFileselect As Integer

    Private tbFileSelect As ToolStripTextBox

    Private iEnclosedBy As Integer

    Private nLastSculptElev_M As Single
    '
    '
    'Zoom alterations

    Private Const ZOOM_AMOUNT As Single = 0.5
    Friend nTimedZoomCount As Integer

    'sets direction for scroll bars - allows them to initiate screen rebuild/flash on first run
    Private bFwdBck As Boolean

    'Used to implement node drag and drop
    Private Shared nodeDrag_Lat As Double
    ''' <summary>
    ''' Shared like nodeDrag_Lat above, so during a node drag one latitude/longitude pair is held
    ''' across all MainPanel instances rather than one per form.
    ''' </summary>
    Private Shared nodeDrag_Lon As Double

    'Used to allow check of whether or not keys are pressed
    ''' <summary>
    ''' Managed forms of the user32 calls of the same names. The high bit (&amp;H8000) is set while
    ''' Ctrl, Shift or Alt is held.
    ''' </summary>
    Private Function GetKeyState(ByVal nVirtKey As Long) As Integer
        ' The Long is cast straight to Keys. Only ControlKey, ShiftKey and Menu (Alt) are
        ' recognised, so any other virtual key returns 0 even while it is held. The low toggle bit
        ' is never set.
        Select Case CType(nVirtKey, Keys)
            ' ModifierKeys reports modifier flags such as Keys.Control, not key codes such as
            ' Keys.ControlKey, so each key code is tested against its matching flag. For example,
            ' GetKeyState(Keys.ShiftKey) with Shift down returns &H8000, and a caller testing
            ' (result And &H8000) <> 0 sees True.
            Case Keys.ControlKey : If (ModifierKeys And Keys.Control) <> 0 Then Return &H8000
            Case Keys.ShiftKey : If (ModifierKeys And Keys.Shift) <> 0 Then Return &H8000
            Case Keys.Menu : If (ModifierKeys And Keys.Alt) <> 0 Then Return &H8000
        End Select
        Return 0
    End Function

    ' ...declaration for 'GetCursorPos' vb sub
    Private Function GetCursorPos(ByRef lpPoint As Point) As Integer
        ' MousePosition is in screen coordinates, so pass the point through ScreenToClient before
        ' using it against this form.
        lpPoint = MousePosition
        ' Always reports success, so callers that check for a nonzero result always go ahead.
        Return 1
    End Function
    ' ... declaration for 'ScreenToClient' vb function
    Private Function ScreenToClient(ByVal hWnd As IntPtr, ByRef lpPoint As Point) As Integer
        ' hWnd must be the handle of a managed control in this process, because FromHandle has to
        ' resolve it to a Control before PointToClient can convert the screen point to that
        ' control's client coordinates.
        lpPoint = FromHandle(hWnd).PointToClient(lpPoint)
        Return 1
    End Function
#Region "Form Function Support Code"

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' With Just My Code enabled, the debugger steps over this method.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The Finally makes MyBase.Dispose run even when disposing the drop-downs or components
        ' throws.
        Try
            ' Mono releases no drop-down with its menu item, and its finalizer then fails at exit
            ' on a text or combo box that had been shown, so the drop-downs go first.
            If disposing Then DisposeDropDowns(mnu.Items) : DisposeDropDowns(cmnuEdit.Items)
            ' components may be Nothing when nothing has created the container, so it is tested
            ' before use.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the menu tree depth-first. Each nested submenu's drop-down is disposed before the
    ''' drop-down of its parent item. For example, with menu A holding submenu B, B.DropDown is
    ''' disposed first, then A.DropDown.
    ''' </summary>
    Private Sub DisposeDropDowns(items As ToolStripItemCollection)
        ' OfType keeps only drop-down items, so separators and hosted text or combo boxes are
        ' skipped here. ToList takes a snapshot, so disposing during the loop cannot change the
        ' collection being enumerated.
        For Each item As ToolStripDropDownItem In items.OfType(Of ToolStripDropDownItem).ToList
            ' Reading DropDown on an item with no children would create an empty drop-down just to
            ' dispose it, so such items are skipped.
            If Not item.HasDropDownItems Then Continue For
            DisposeDropDowns(item.DropDownItems)
            item.DropDown.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' WithEvents lets Handles clauses attach to these fields. Assigning a new control to a field
    ''' detaches the handlers from the old control and attaches them to the new one.
    ''' </summary>
    Friend WithEvents mnuIE_ExportToSBX_FSX As ToolStripMenuItem
    Friend WithEvents mnuNodes As ToolStripMenuItem
    Friend WithEvents mnuNodes_MakeProfile As ToolStripMenuItem
    Friend WithEvents mnuOptions As ToolStripMenuItem
    Friend WithEvents mnuOptions_Formats As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents mnuOptions_Select As ToolStripMenuItem
    Friend WithEvents tbSelectBdr As ToolStripTextBox
    Friend WithEvents mnuOptions_Breakout As ToolStripMenuItem
    Friend WithEvents tbBreakout As ToolStripTextBox
    Friend WithEvents ToolStripSeparator7 As ToolStripSeparator
    Friend WithEvents mnuOptions_Consolidate As ToolStripMenuItem
    Friend WithEvents mnuOptions_Consolidate_Lateral As ToolStripMenuItem
    Friend WithEvents tbConsolidate_Lateral As ToolStripTextBox
    Friend WithEvents mnuOptions_Consolidate_Elev As ToolStripMenuItem
    Friend WithEvents tbConsolidate_Elev As ToolStripTextBox
    Friend WithEvents ToolStripSeparator8 As ToolStripSeparator
    Friend WithEvents mnuOptions_SuppressQueries As ToolStripMenuItem
    Friend WithEvents mnuOptions_Updates As ToolStripMenuItem
    Friend WithEvents mnuOptions_RepositionAC As ToolStripMenuItem
    Friend WithEvents mnuOptions_Tooltips As ToolStripMenuItem
    Friend WithEvents mnuHelp As ToolStripMenuItem
    Friend WithEvents mnuNodes_Triangulate As ToolStripMenuItem
    Friend WithEvents mnuHelp_Manual As ToolStripMenuItem
    Friend WithEvents mnuHelp_About As ToolStripMenuItem
    Friend WithEvents DefaultFlattenTypeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents cbDefaultFlatten As ToolStripComboBox
    Friend WithEvents cbPolyType As ComboBox
    Friend WithEvents lblPolyType As Label
    Friend WithEvents mnuOptions_HotCursor As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator10 As ToolStripSeparator
    Friend WithEvents cmnuStart_Blend As ToolStripMenuItem
    Friend WithEvents mnuIE_BGLforFS9 As ToolStripMenuItem
    Friend WithEvents mnuIE_CVXforFSX As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents mnuHelp_CheckForUpdate As ToolStripMenuItem
    Friend WithEvents mnuNodes_AdjustFlattenElev As ToolStripMenuItem
    Friend WithEvents tbAdjustFlattenElev As ToolStripTextBox
    Friend WithEvents cmnuMoveNodeToAC As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As ToolStripSeparator
    Friend WithEvents mnuNodes_LoadProfile As ToolStripMenuItem
    Friend WithEvents mnuNodes_SaveProfileAs As ToolStripMenuItem
    Friend WithEvents mnuNodes_ClearProfile As ToolStripMenuItem
    Friend WithEvents mnuNodes_ElevDiff As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator13 As ToolStripSeparator
    Friend WithEvents lblGroundElev As Label
    Friend WithEvents tbGroundElev As TextBox
    Friend WithEvents lblGroundElev_Units As Label
    Friend WithEvents ToolStripSeparator14 As ToolStripSeparator
    Friend WithEvents mnuNodes_Recenter_Posn As ToolStripMenuItem
    Friend WithEvents mnuNodes_Recentre_Lat As ToolStripMenuItem
    Friend WithEvents tbRecenter_Lat As ToolStripTextBox
    Friend WithEvents mnuNodes_Recenter_Lon As ToolStripMenuItem
    Friend WithEvents tbRecenter_Lon As ToolStripTextBox
    Friend WithEvents mnuNodes_Recenter_AC As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator15 As ToolStripSeparator
    Friend WithEvents mnuNodes_ShowAllData As ToolStripMenuItem
    Friend WithEvents cmnuConvertToSculpts As ToolStripMenuItem
    Friend WithEvents mnuNodes_LocateElevDiff As ToolStripMenuItem
    Friend WithEvents mnuIE_ImportBGL As ToolStripMenuItem
    Friend WithEvents cmnuSelectList As ToolStripMenuItem
    Friend WithEvents cmnuSelectList_cb As ToolStripComboBox
    Friend WithEvents ToolStripSeparator12 As ToolStripSeparator
    Friend WithEvents mnuNodes_SelectList As ToolStripMenuItem
    Friend WithEvents mnuNodes_SelectList_cb As ToolStripComboBox
    Friend WithEvents cmnuStart_Contour As ToolStripMenuItem
    Friend WithEvents mnuOptions_UpdateOnStartup As ToolStripMenuItem
    Friend WithEvents mnuOptions_DevelopmentUpdates As ToolStripMenuItem
    Friend WithEvents mnuFiles_Append As ToolStripMenuItem
    Friend WithEvents cmnuContourElev As ToolStripMenuItem
    Friend WithEvents tbContourElev As ToolStripTextBox
    Friend WithEvents mnuNodes_AutoBlend As ToolStripMenuItem
    Friend WithEvents mnuOptions_LoadOnStartup As ToolStripMenuItem
    Friend WithEvents tbProjects_tsd As ToolStripTextBox
    Friend WithEvents lbFileSelect As ListBox
    Friend WithEvents tbProjects_sbx As ToolStripTextBox
    Friend WithEvents tbProjects_bgl As ToolStripTextBox
    Friend WithEvents tbLoadProfile As ToolStripTextBox
    Friend WithEvents sb_H As HScrollBar
    Friend WithEvents sb_V As VScrollBar
#End Region

End Class
