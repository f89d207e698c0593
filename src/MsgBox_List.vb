''' <summary>
''' Shows a list of strings in a resizable dialog with a title, an optional question, up to three
''' buttons, and Print and Dump actions. Every Open overload and MultiLineMsg funnels into the
''' eight-argument Open. That Open stores the settings in shared fields, then creates a new form
''' instance, whose Load handler reads those fields back to fill the list and set the button
''' captions. ConfigureDialog lays out the controls at load and on every resize. btn_Click turns the
''' pressed button into mbResult, which a modal Open returns, and the closing handler saves the
''' bounds so the next instance can restore them.
''' </summary>
Public Class MsgBox_List
    
    'this is an instanced form
    Private Shared frmMsgBox_List As MsgBox_List = Nothing

    ''' <summary>
    ''' These are shared because Open fills them before the form instance exists and the Load
    ''' handler of the new instance reads them.
    ''' </summary>
    Private Shared sTitleBar, sTitle, sQuestion As String

    ''' <summary>
    ''' Open resets this to Ok, and btn_Click overwrites it. After a modal ShowDialog it holds the
    ''' choice.
    ''' </summary>
    Private Shared mbResult As MsgBoxResult = MsgBoxResult.Cancel
    Private Shared bMultiselect As Boolean
    ''' <summary>
    ''' Takes 0, MsgBoxStyle values or 256. Both the Load handler and btn_Click branch on it.
    ''' </summary>
    Private Shared mbStyle As Integer = -1
    ''' <summary>
    ''' After Open this refers to the caller's list object, so the leading-blank-line removal in the
    ''' Load handler changes that caller's list.
    ''' </summary>
    Private Shared list As New List(Of String)
    Private Shared listSelectedIndices As New List(Of Integer)

    ''' <summary>
    ''' Bounds of the last closed instance. The Load handler reapplies its location and size when
    ''' Utilities.RectInView accepts it.
    ''' </summary>
    Friend Shared rectForm As Rectangle = New Rectangle

    Public Sub New()
        InitializeComponent()
        ' Hooked here so every instance records its bounds into the shared rectForm on close.
        AddHandler FormClosing, AddressOf Form_Closing
    End Sub

    ''' <summary>
    ''' Splits the message on CR-LF, so "a" &amp; vbCrLf &amp; "b" becomes two rows, and shows them
    ''' non-modally with only an OK button.
    ''' </summary>
    Friend Sub MultiLineMsg(ByRef msg As String, titlebar As String, title As String)
        list = New List(Of String)
        For Each str As String In Split(msg, vbCrLf)
            list.Add(str)
        Next
        Open(list, titlebar, title, "", 0, False, Nothing, False)
    End Sub

    ''' <summary>
    ''' Converts each integer to its text and opens a modal list with only an OK button.
    ''' </summary>
    Friend Function Open(ByRef list_ As List(Of Integer), titlebar As String, title As String) As MsgBoxResult
        Dim listStrings As New List(Of String)
        listStrings.Clear()
        For n As Integer = 0 To list_.Count - 1
            listStrings.Add(list_(n).ToString)
        Next
        Return Open(listStrings, titlebar, title, "", 0, True, Nothing, False)
    End Function

    Friend Function Open(ByRef list_ As List(Of String), titlebar As String, title As String, bModal As Boolean) As MsgBoxResult
        Return Open(list_, titlebar, title, "", 0, bModal, Nothing, False)
    End Function

    Friend Function Open(ByRef list_ As List(Of String), titlebar As String, title As String) As MsgBoxResult
        Return Open(list_, titlebar, title, "", 0, True, Nothing, False)
    End Function

    Friend Function Open(ByRef list_ As List(Of String), titlebar As String, title As String, mbs As MsgBoxStyle) As MsgBoxResult
        Return Open(list_, titlebar, title, "", mbs, True, Nothing, False)
    End Function

    Friend Function Open(ByRef list_ As List(Of String), titlebar As String, title As String, mbs As MsgBoxStyle, bMultiSelect As Boolean) As MsgBoxResult
        Return Open(list_, titlebar, title, "", mbs, True, Nothing, bMultiSelect)
    End Function

    Friend Function Open(ByRef list_ As List(Of String), titlebar As String, title As String, ByRef listSelectedIndices As List(Of Integer), bMultiSelect As Boolean) As MsgBoxResult
        Return Open(list_, titlebar, title, "", 0, True, listSelectedIndices, bMultiSelect)
    End Function

    ''' <summary>
    ''' Show returns at once, so the result is the Ok set in Open, not the button the user later
    ''' presses.
    ''' </summary>
    Friend Function Open_NonModal(ByRef list_ As List(Of String), titlebar As String, title As String) As MsgBoxResult
        Return Open(list_, titlebar, title, "", 0, False, Nothing, False)
    End Function

    ''' <summary>
    ''' The shared fields must all be set before New MsgBox_List, because the Load handler reads
    ''' them while ShowDialog or Show runs.
    ''' </summary>
    Friend Function Open(ByRef list_ As List(Of String), titlebar As String, title As String, question As String, mbs As Integer, bModal As Boolean, ByRef listSelectedIndices_ As List(Of Integer), bMultiSelect_ As Boolean) As MsgBoxResult
        'handle form already open
        MessageBox_NonModal.CloseMsgBox()
        ' Lets pending window messages run after closing any open non-modal message box, before
        ' the new form is built.
        Application.DoEvents()

        mbResult = MsgBoxResult.Ok
        ' With an empty list no form is shown, and Ok is returned.
        If list_.Count > 0 Then
            sTitleBar = titlebar
            sTitle = title
            list = list_
            mbStyle = mbs
            sQuestion = question
            bMultiselect = bMultiSelect_
            ' A Nothing argument keeps whatever index list the shared field already held.
            If listSelectedIndices_ IsNot Nothing Then
                listSelectedIndices = listSelectedIndices_
            End If
            frmMsgBox_List = New MsgBox_List

            If bModal Then
                frmMsgBox_List.ShowDialog()
            Else
                frmMsgBox_List.Show()
            End If
        End If

        ' For a modal dialog this is the value btn_Click stored. For a non-modal one it is still
        ' Ok.
        Return mbResult
    End Function


    Private Sub MsgBox_List_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = sTitleBar
        lblTitle.Text = sTitle
        lblQuestion.Text = sQuestion

        If bMultiselect Then
            ' Reached through the shared instance reference, which Open sets to this same form
            ' just before showing it.
            frmMsgBox_List.lbList.SelectionMode = SelectionMode.MultiExtended
        End If
        lbList.Items.Clear()

        'remove leading empty lines
        While list.Count > 0 AndAlso (list(0) = "" Or list(0).StartsWith(vbCrLf))
            ' For example, {"", vbCrLf & "abc", "x"} loses the first entry and the second becomes
            ' "abc", so the list box starts with a non-blank row.
            If list(0) = "" Then
                list.RemoveAt(0)
            Else
                'if first empty line has something after it, remove cr-lf but leave remainder of line in list
                list(0) = list(0).Substring(2)
            End If
        End While

        Dim n As Integer
        ' Each entry containing CR-LF is split into one row per line. "a" & vbCrLf & "b" & vbCrLf
        ' adds "a" and "b", and the trailing empty piece ends the loop without adding a row.
        For Each str As String In list
            n = str.IndexOf(vbCrLf)
            If n >= 0 Then
                Do
                    ' Reached only after a split, once no CR-LF remains. The non-empty tail, like
                    ' "b" in "a" & vbCrLf & "b", is added as the last row.
                    If n < 0 Then
                        If str = "" Then
                            'remove trailing empty line
                            Exit Do
                        Else
                            lbList.Items.Add(str)
                            Exit Do
                        End If
                    End If
                    If n >= 0 Then
                        lbList.Items.Add(str.Substring(0, n))
                    End If
                    If str.Length > n Then
                        str = str.Substring(n + 2)
                    Else
                        str = ""
                    End If
                    n = str.IndexOf(vbCrLf)
                Loop Until str = ""
            Else
                lbList.Items.Add(str)
            End If
        Next

        btn1.Text = ""
        btn2.Text = ""
        btn3.Text = ""
        ' Any other style value leaves all captions empty. ConfigureDialog then reserves no button
        ' height and shows a blank btn1.
        If mbStyle = 0 Then
            btn1.Text = "OK"
        ElseIf mbStyle = MsgBoxStyle.OkCancel Then
            btn1.Text = "OK"
            btn2.Text = "Cancel"
        ElseIf mbStyle = MsgBoxStyle.YesNo Then
            btn1.Text = "Yes"
            btn2.Text = "No"
        ElseIf mbStyle = MsgBoxStyle.YesNoCancel Then
            btn1.Text = "Yes"
            btn2.Text = "No"
            btn3.Text = "Cancel"
        ElseIf mbStyle = 256 Then
            btn1.Text = "OK"
            btn2.Text = "Delete Selected" 'MsgBoxStyle.DefaultButton2
        End If


        ' ConfigureDialog(False) runs next and sets ClientSize again, so the saved location is
        ' kept but the size is recomputed from the content.
        If Utilities.RectInView(rectForm) Then
            Me.Location = rectForm.Location
            Me.Size = rectForm.Size
        End If

        ConfigureDialog(False)

    End Sub

    Private Sub ResizeDialog(sender As Object, e As EventArgs) Handles Me.Resize
        ConfigureDialog(True)

    End Sub

    ''' <summary>
    ''' With False, sizes the list and form from the content. With True, fits the list to the
    ''' current client area. Both paths then place the title row, the question and the centred
    ''' buttons.
    ''' </summary>
    Private Sub ConfigureDialog(bDialogResized As Boolean)
        Dim nMaxWidth As Integer = 0
        Dim n2 As Integer
        Dim n As Integer = Me.FontHeight
        ' Margins and button gaps are two font heights, so a 15-pixel font gives 30-pixel gaps.
        Dim nButtonSep As Integer = 2 * n
        Dim nDialogWidth, yPos As Integer

        If bDialogResized Then
            lbList.Width = ClientSize.Width - nButtonSep - nButtonSep
            nDialogWidth = ClientSize.Width
        Else
            'evaluate list and max width of text
            Using g = CreateGraphics()
                Me.Font = lbList.Font
                For m As Integer = 0 To list.Count - 1
                    ' Measures the raw list entries, not the split list box rows.
                    nMaxWidth = Math.Max(nMaxWidth, g.MeasureString(list(m), Me.Font).Width)
                Next
            End Using

            n2 = Math.Max(btnDump.Width + lblTitle.Width + nButtonSep + btnPrint.Width, Math.Max(lblQuestion.Width, Math.Max(btn1.Width + btn2.Width + btn3.Width + nButtonSep + nButtonSep, nMaxWidth)))
            ' Example: with 30-pixel gaps, a widest line of 400 gives a list width of 460 and a
            ' dialog width of 520, unless half the screen's working width is smaller.
            lbList.Width = Math.Min(n2 + nButtonSep + nButtonSep, Screen.GetWorkingArea(Me).Width \ 2)
            nDialogWidth = nButtonSep + lbList.Width + nButtonSep
        End If

        ' Centres the Print and Dump buttons vertically against the title label, one font height
        ' from the top.
        yPos = (lblTitle.Height - btnPrint.Height) \ 2 + n

        btnDump.Location = New Point(lbList.Location.X, yPos)
        btnPrint.Location = New Point(nDialogWidth - btnPrint.Width - nButtonSep, yPos)

        yPos = n
        If lblTitle.Text <> "" Then
            ' Centres the title in the space left between the Dump and Print buttons.
            lblTitle.Location = New Point(btnDump.Location.X + btnDump.Width + (nDialogWidth - (btnDump.Width + lblTitle.Width + nButtonSep + btnPrint.Width + nButtonSep)) \ 2, yPos)
            yPos += lblTitle.Height + n
        Else
            yPos += Me.Font.Height + n  'against title y coordinate
        End If

        lbList.Location = New Point(nButtonSep, yPos)
        ' n2 collects the height needed below the list: a margin, plus the question and the button
        ' row when they have text.
        n2 = n
        If lblQuestion.Text <> "" Then
            n2 += lblQuestion.Height + n
        End If
        If btn1.Text <> "" Then
            n2 += btn1.Height + n
        End If
        If bDialogResized Then
            ' When resized, the list takes the remaining height but never drops below 10 pixels.
            lbList.Height = Math.Max(ClientSize.Height - lbList.Location.Y - n2, 10)
        Else
            ' Shows at least five rows plus 40 pixels of slack, capped at half the working area.
            ' An item height of 13 with three items gives 13*5+40 = 105.
            lbList.Height = Math.Min(Screen.GetWorkingArea(Me).Height \ 2, lbList.ItemHeight * Math.Max(5, lbList.Items.Count) + 5 + 35)
            Me.ClientSize = New Size(lbList.Width + nButtonSep + nButtonSep, lbList.Location.Y + lbList.Height + n2)
        End If

        yPos = lbList.Location.Y + lbList.Height + n
        If lblQuestion.Text <> "" Then
            lblQuestion.Location = New Point(nButtonSep + (lbList.Width - lblQuestion.Width) \ 2, yPos)
            yPos += lblQuestion.Height + n
        End If

        btn1.Visible = False
        btn2.Visible = False
        btn3.Visible = False
        ' Empty captions decide how many buttons show. One, two or three are centred as a group
        ' with gaps of nButtonSep.
        If btn2.Text = "" Then
            btn1.Location = New Point((ClientSize.Width - btn1.Width) \ 2, yPos)
            btn1.Visible = True

        ElseIf btn3.Text = "" Then
            n2 = btn1.Width + nButtonSep + btn2.Width
            btn1.Location = New Point((ClientSize.Width - n2) \ 2, yPos)
            btn2.Location = New Point(btn1.Location.X + btn1.Width + nButtonSep, yPos)
            btn1.Visible = True
            btn2.Visible = True

        Else
            n2 = btn1.Width + nButtonSep + btn2.Width + nButtonSep + btn3.Width
            btn1.Location = New Point((ClientSize.Width - n2) \ 2, yPos)
            btn2.Location = New Point(btn1.Location.X + btn1.Width + nButtonSep, yPos)
            btn3.Location = New Point(btn2.Location.X + btn2.Width + nButtonSep, yPos)
            btn1.Visible = True
            btn2.Visible = True
            btn3.Visible = True
        End If

    End Sub

    Private Sub btn_Click(sender As Object, e As EventArgs) Handles btn1.Click, btn2.Click, btn3.Click
        ' Cancel is the default, so any button not matched below, such as btn3 in YesNoCancel,
        ' yields Cancel.
        mbResult = MsgBoxResult.Cancel

        If mbStyle = 256 Then
            ' For style 256 the OK button (btn1) returns Cancel, and only Delete Selected returns
            ' Ok.
            If sender Is btn2 Then mbResult = MsgBoxResult.Ok
        ElseIf mbStyle = 1 Then
            If sender Is btn1 Then mbResult = MsgBoxResult.Ok

        ElseIf mbStyle = 4 Then
            If sender Is btn1 Then mbResult = MsgBoxResult.Yes Else mbResult = MsgBoxResult.No

        ElseIf mbStyle = 3 Then
            If sender Is btn1 Then mbResult = MsgBoxResult.Yes
            If sender Is btn2 Then mbResult = MsgBoxResult.No

        Else
            mbResult = MsgBoxResult.Ok
        End If

        Close()
    End Sub

    Private Sub lbList_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lbList.DrawItem
        ' The range check skips calls with Index -1, which occur when the list box has no items.
        If e.Index >= 0 And e.Index < lbList.Items.Count Then
            Dim brush As Brush
            If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds)
                brush = Brushes.White
            ElseIf e.Index Mod 3 = 2 Then
                e.Graphics.FillRectangle(New SolidBrush(Utilities.ALT_BACK_COLOR), e.Bounds)
                brush = Brushes.Black
            Else
                e.Graphics.FillRectangle(System.Drawing.SystemBrushes.Window, e.Bounds)
                brush = Brushes.Black
            End If
            e.Graphics.DrawString(lbList.Items(e.Index).ToString(), e.Font, brush, e.Bounds, StringFormat.GenericDefault)
            ' Draw the focus rectangle around the selected item.
            e.DrawFocusRectangle()
        End If
    End Sub

    ''' <summary>
    ''' Printing state kept across PrintPage calls: the next list row to print and the current page
    ''' number.
    ''' </summary>
    Dim i_PrintPage, nPage_PrintPage As Integer
    Dim font_PrintPage, font_PrintPage_Title As Font
    Dim bLandscape As Boolean = False
    ''' <summary>
    ''' Called once per page by PrintDocument1.Print. It draws a heading, then rows from i_PrintPage
    ''' until the page is full, and requests another page while rows remain.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(sender As Object, e As Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim line_height As Integer
        Dim line_padding As Integer = 40	' Points.
        Dim max_lines_on_a_page As Integer
        Dim vertical_padding As Integer = 50
        Dim current_y As Integer
        Dim n As Integer

        'get height of a line of text for this font
        line_height = font_PrintPage.GetHeight(e.Graphics)

        'get max # lines can fit on a page
        max_lines_on_a_page = CInt((e.PageBounds.Height - 2 * line_padding) / line_height)

        'first line to print
        current_y = 2

        ' Landscape is decided once, on page 1, when the widest row measured in the title font
        ' exceeds the margin width. Later pages reuse that choice.
        If nPage_PrintPage = 1 Then
            'layout page
            n = 0
            For j As Integer = 0 To lbList.Items.Count - 1
                n = Math.Max(CInt(e.Graphics.MeasureString(lbList.Items(j).ToString, font_PrintPage_Title).Width), n)
            Next
            bLandscape = (n > e.MarginBounds.Width)
        End If

        e.PageSettings.Landscape = bLandscape

        If nPage_PrintPage = 1 Then
            'print title
            e.Graphics.DrawString(Me.Text, font_PrintPage_Title, Brushes.Black, vertical_padding + 25, line_padding)
            If sTitle <> "" Then
                ' Rows 0 and 1 are left for the heading. The title takes row 2, so list rows start
                ' at row 4 on page 1 and at row 2 on later pages.
                e.Graphics.DrawString(sTitle, Me.Font, Brushes.Black, vertical_padding, line_padding + current_y * line_height)
                current_y += 2
            End If
        Else
            e.Graphics.DrawString(Me.Text & " con't", font_PrintPage_Title, Brushes.Black, vertical_padding + 25, line_padding)
        End If

        ' Print lines while there are lines left
        While (i_PrintPage <= (lbList.Items.Count - 1) And current_y < max_lines_on_a_page)
            ' Print the line.
            e.Graphics.DrawString(lbList.Items(i_PrintPage).ToString, Me.Font, Brushes.Black, vertical_padding, line_padding + current_y * line_height)
            current_y += 1
            i_PrintPage += 1
        End While

        nPage_PrintPage += 1

        ' Determine whether or not print more pages.
        e.HasMorePages = i_PrintPage <= (lbList.Items.Count - 1)
    End Sub

    ''' <summary>
    ''' Resets the counters before each print job, because the PrintPage handler continues from
    ''' them.
    ''' </summary>
    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        ' Start at the beginning of the text.
        i_PrintPage = 0
        nPage_PrintPage = 1

        font_PrintPage = New Font("Arial", 9, FontStyle.Regular)
        font_PrintPage_Title = New Font("Arial", 10, FontStyle.Bold)

        ' Print
        PrintDocument1.Print()

        ' Clean up
        font_PrintPage.Dispose()
        font_PrintPage_Title.Dispose()

    End Sub

    Private Sub btnDump_Click(sender As Object, e As EventArgs) Handles btnDump.Click
        Dim thisProcess As New Process
        Dim fn As String = Application.StartupPath & IO.Path.DirectorySeparatorChar & "Dump.txt"
        ' Writes the raw shared list, not the split list box rows, to Dump.txt beside the
        ' executable, and opens that file only if the write reports success.
        If Files_Text.WriteTextFile_List(fn, list) = True Then
            Try
                ' Initialize the process object so it starts the program corresponding
                ' to the name of the file extension.
                thisProcess.EnableRaisingEvents = True
                thisProcess.StartInfo.FileName = fn
                thisProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                ' Start the external process.
                ' Starting the process opens the file
                thisProcess.Start()
                ' Waits until the started program is ready for input. An exception from starting
                ' or waiting is reported through ExMessage.
                thisProcess.WaitForInputIdle()
            Catch ex As Exception
                ' some other app error.
                Files_General_IO.ExMessage("Unable to dump list to Notepad", "", ex.Message, True)
            End Try
        End If
    End Sub

    Private Sub Form_Closing(sender As Object, e As FormClosingEventArgs)
        ' The bounds are kept for the next opening and written to TS.ini.
        rectForm = Bounds
    End Sub
End Class
