Module Utilities

    ''' <summary>
    ''' Background for every third row in LoadListView.
    ''' </summary>
    Friend ALT_BACK_COLOR As Color = Color.AntiqueWhite

#Region "------List_handling-----"
    ''' <summary>
    ''' Sorts and removes duplicates from the caller's list in place, then returns the values as
    ''' strings.
    ''' </summary>
    Friend Function UniqueList_Str(ByRef list As List(Of Integer)) As List(Of String) 'convert a list of integers into a list of unique strings
        Dim lResult As New List(Of String)
        If list IsNot Nothing Then
            list.Sort()
            ' Walking backwards keeps indices valid after RemoveAt.
            For ix As Integer = list.Count - 2 To 0 Step -1
                If list(ix) = list(ix + 1) Then
                    list.RemoveAt(ix)
                End If
            Next
        End If
        For ix As Integer = 0 To list.Count - 1
            lResult.Add(list(ix).ToString)
        Next
        Return lResult
    End Function
    ''' <summary>
    ''' Works on the caller's list and returns the same instance. It is sorted with the default
    ''' comparer, with adjacent equal entries removed.
    ''' </summary>
    Friend Function UniqueList_Str(ByRef list As List(Of String)) As List(Of String) 'remove duplicates in a string list
        If list IsNot Nothing Then
            list.Sort()
            For ix As Integer = list.Count - 2 To 0 Step -1
                If list(ix) = list(ix + 1) Then
                    list.RemoveAt(ix)
                End If
            Next
        End If
        Return list
    End Function
    ''' <summary>
    ''' Returns False when list is Nothing or already holds nItem.
    ''' </summary>
    Friend Function MakeUniqueList(ByRef list As List(Of Integer), ByVal nItem As Integer) As Boolean 'add an item into a numeric list if it's not already present
        If list Is Nothing Then Return False
        Dim lResult As Integer = list.BinarySearch(nItem)
        ' Xor -1 is the bitwise complement, turning BinarySearch's negative result into the
        ' insertion index. Example: -3 becomes 2. The list must already be sorted ascending so
        ' that the search and the insert keep it sorted.
        If lResult < 0 Then list.Insert(lResult Xor -1, nItem)
        Return lResult < 0            'return TRUE if add made
    End Function
    Friend Function MakeUniqueList(ByRef list As List(Of String), ByVal sItem As String) As Boolean 'add an item into string list if not present
        If list Is Nothing Then Return False
        ' The list must be kept in AsciiCompare order. Because that comparer ignores case, "Abc"
        ' is found when "abc" is present, and it is not added.
        Dim lResult As Integer = list.BinarySearch(sItem, New AsciiCompare)
        If lResult < 0 AndAlso -lResult < list.Count Then       'prepare for case-sensitivity mixups -- first check for case-insensitive match
            If list(-lResult).Equals(sItem, StringComparison.OrdinalIgnoreCase) Then lResult = -lResult
        End If
        ' Same complement step as the integer version; True means the item was inserted.
        If lResult < 0 Then list.Insert(lResult Xor -1, sItem)
        Return lResult < 0            'return TRUE if add made
    End Function
    Friend Function MakeUniqueListandCount_Str(ByRef list As List(Of String), ByVal sItem As String, ByVal nInc As Integer) As Boolean
        If list Is Nothing Then Return False
        ' Entries are stored as "name,count", so an exact hit cannot occur for entries made here;
        ' the negated result minus one is the insertion point, which is also where an existing
        ' "name," entry sits. Example: with {"abc,3","abd,1"} a search for "abc" gives 0, and
        ' list(0) starts with "abc,".
        Dim lResult As Integer = -list.BinarySearch(sItem, New AsciiCompare) - 1
        ' The comma in the prefix test stops "ab" from matching "abc,2". StartsWith here is
        ' case-sensitive, unlike the search.
        If lResult >= list.Count OrElse Not list(lResult).StartsWith(sItem & ",") Then     'make sure it's not just the leading part
            list.Insert(lResult, sItem & "," & nInc.ToString)           'this is where we insert the new item
            Return True
        End If
        Dim sCount As String = list(lResult)                        'if it's a real match, decode the counter value
        Dim ix As Integer = sCount.IndexOf(",") + 1
        ' ix is the position just after the comma. Val reads the old count, and nInc may be
        ' negative. Example: "abc,3" with nInc 2 becomes "abc,5".
        list(lResult) = sCount.Substring(0, ix) & (Val(sCount.Substring(ix)) + nInc).ToString
        Return False                                                'indicate no add made
    End Function
    ''' <summary>
    ''' Sorts the caller's list with AsciiCompare. Example: {"b","a","c"} in-line gives "a, b and
    ''' c", and two items give "a and b". The itemized form starts with an empty line, and an empty
    ''' list gives "".
    ''' </summary>
    Friend Function UniqueListMsg(ByRef list As List(Of String), ByVal bList As Boolean) As String 'make list of numbers into a message, either itemized list or in-line English
        Dim sAdds As String = ""
        Dim sConnector As String
        Dim ix As Integer = list.Count - 1
        If ix >= 0 Then
            list.Sort(New AsciiCompare)            'sort the list in case it hasn't been done yet
            If bList Then                   'create a listing with one item per line (e.g., for MsgBox)
                sAdds = vbCrLf
                For N As Integer = 0 To ix
                    sAdds &= vbCrLf & list(N).Trim
                Next
            Else                                                    'create an in-line English list
                For N As Integer = 0 To ix                          'we need to work one item at a time to take care of commas
                    If N > 0 Then
                        sConnector = If(N = ix, " and ", ", ")      'last new item is appended with " and "
                    Else : sConnector = ""                          'first item starts with a null connector
                    End If
                    sAdds &= sConnector & list(N).Trim
                Next
            End If
        End If
        Return sAdds
    End Function
    Friend Function UniqueListMsg(ByRef list As List(Of Integer), ByVal bList As Boolean) As String 'similar for integers
        Dim sAdds As String = ""
        Dim sConnector As String
        Dim ix As Integer = list.Count - 1
        If ix >= 0 Then
            list.Sort()
            If bList Then
                sAdds = vbCrLf
                For N As Integer = 0 To ix
                    sAdds &= vbCrLf & list(N).ToString
                Next
            Else
                For N As Integer = 0 To ix
                    If N > 0 Then
                        sConnector = If(N = ix, " and ", ", ")
                    Else : sConnector = ""
                    End If
                    sAdds &= sConnector & list(N).ToString
                Next
            End If
        End If
        Return sAdds
    End Function
    Friend Function MsgNewLine(ByVal nItem As Integer, ByVal sItem As String) As String
        Return vbCrLf & sItem & nItem.ToString
    End Function
    Friend Sub AddListToString(ByRef list As List(Of String), ByRef sMsg As String) 'add list items into a multiline string
        For Each s In list
            sMsg &= s & vbCrLf
        Next
        If list.Count > 0 Then sMsg = sMsg.Substring(0, sMsg.Length - 2)
    End Sub
    Friend Sub AddStringToList(ByVal s As String, ByRef list As List(Of String))    'add a multiline string to a list
        Dim ix1 As Integer                                       'extract the lines from s and add to ltOrig
        Dim ix2 As Integer
' ix1 is relative to the remaining text and ix2 is the absolute start; +2 skips the CR LF pair.
' The last segment is always added, so a trailing vbCrLf leaves an empty last item.
lParseLoop: ix1 = s.Substring(ix2).IndexOf(vbCrLf)
        If ix1 >= 0 Then
            list.Add(s.Substring(ix2, ix1))                   'extract each line
            ix2 += ix1 + 2
            GoTo lParseLoop
        Else
            list.Add(s.Substring(ix2))
        End If
    End Sub
    Friend Sub ListBySplit(ByRef list As List(Of String), ByVal contents As String, ByVal sep As String)        'append split string to a list
        ' Empty contents add nothing, rather than one empty item.
        If contents = "" Then Exit Sub
        Dim sTmp() As String = Split(contents, sep)                 'split contents into an array
        For ix As Integer = 0 To sTmp.Count - 1
            list.Add(sTmp(ix))
        Next
    End Sub
    Friend Function ListJoin(ByRef list As List(Of String), ByVal sep As String) As String
        Dim s As String = ""                                        'return multiline string from items in list
        For ix As Integer = 0 To list.Count - 1                     'with lines separated by sep. (sep excluded from end of string)
            s &= sep & list(ix)
        Next
        ' Removes the leading separator. Example: {"a","b"} with ";" gives "a;b".
        If s <> "" Then Return s.Substring(sep.Length)
        Return ""
    End Function
#End Region
    '
#Region "-------GUI_related-------"
    Friend Function ConfigureGroupBox(ByVal radiobuttons() As RadioButton, ByVal nLines As Integer, ByVal bUniform As Boolean,
        ByVal bCenter As Boolean, ByRef frm As Form) As Size
        Return ConfigureGroupBox(radiobuttons, nLines, bUniform, bCenter, frm, False)
    End Function
    Friend Function ConfigureGroupBox(ByVal radiobuttons() As RadioButton, ByVal nLines As Integer, ByVal bUniform As Boolean,
        ByVal bCenter As Boolean, ByRef frm As Form, ByVal bTitle As Boolean) As Size
        ' A negative nLines gives one line per button.
        If nLines < 0 Then nLines = radiobuttons.Count
        ' Each row holds (count + 1) \ nLines buttons, with a minimum of one. Example: 5 buttons
        ' on 2 lines give rows of 3 and 2.
        Dim nCols As Integer = Math.Max((radiobuttons.Count + 1) \ nLines, 1)
        Dim nMaxWidth As Integer
        Dim nXposn As Integer = frm.Font.Height * 3 \ 4                 'left starts a bit inside the left edge of the containing groupbox
        Dim nYposn As Integer = frm.Font.Height                         'leave a line above the first for the groupbox label and an empty line
        If bTitle Then nYposn += frm.Font.Height \ 2    'add additional vertical separation depending on whether there is a GB title
        Dim nVertOffset As Integer                                      'this is amount we have to add to leave an empty line below
        Dim rb As RadioButton
        Dim ix As Integer
        Dim rxWidth As Integer
        If bUniform Then
            For Each rb In radiobuttons
                If rb IsNot Nothing Then rxWidth = Math.Max(rxWidth, rb.Width)
            Next
        End If
        '
        For iy As Integer = 0 To radiobuttons.Count - 1
            ' nLines is counted down at each row break, so once it reaches 1 the remaining buttons
            ' stay on the last row.
            If iy > 0 And iy Mod nCols = 0 And nLines > 1 Then       'start a new column -- compute increments
                nLines -= 1
                ' nXposn here still includes the trailing gap after the last button of the row.
                nMaxWidth = Math.Max(nMaxWidth, nXposn)
                nXposn = frm.Font.Height * 3 \ 4                    'generous separation between columns
                ' nVertOffset is not reset. Once a row starts with a real button, every later row
                ' break adds an extra font height of space.
                If radiobuttons(iy) IsNot Nothing Then nVertOffset = frm.Font.Height
                nYposn += frm.Font.Height + nVertOffset
            End If
            ' Nothing entries are placeholders. They get no location, but they still take up
            ' width: rxWidth when uniform, otherwise half a font height.
            If radiobuttons(iy) IsNot Nothing Then radiobuttons(iy).Location = New Point(nXposn, nYposn)
            If bUniform Then
                nXposn += rxWidth
            Else
                If radiobuttons(iy) IsNot Nothing Then
                    nXposn += radiobuttons(iy).Width
                Else : nXposn += frm.Font.Height \ 2        'if it's a placeholder, compute default separation
                End If
            End If
            nXposn += frm.Font.Height * 3 \ 4               'an empty line between buttons
        Next
        nMaxWidth = Math.Max(nXposn, nMaxWidth)
        ' Centering shifts each row, grouped by equal Y, by half the space left between its right
        ' edge and the widest row. It reads every entry's Location, so no entry may be Nothing
        ' when bCenter is set.
        If bCenter Then
            nVertOffset = radiobuttons(0).Location.Y
            Dim ix0 As Integer = 0
            ix = 0
            Do
                If ix = radiobuttons.Count OrElse (radiobuttons(ix) IsNot Nothing AndAlso radiobuttons(ix).Location.Y > nVertOffset) Then
                    ' Example: with nMaxWidth 300, a row ending at 240 and font height 16, the
                    ' shift is (300 - 248) \ 2 = 26 pixels right.
                    nXposn = (nMaxWidth - (radiobuttons(ix - 1).Location.X + radiobuttons(ix - 1).Width + frm.Font.Height \ 2)) \ 2
                    For ix1 As Integer = ix0 To ix - 1
                        radiobuttons(ix1).Location = New Point(radiobuttons(ix1).Location.X + nXposn,
                                                               radiobuttons(ix1).Location.Y)
                    Next
                    If ix = radiobuttons.Count Then Exit Do
                    ix0 = ix
                    nVertOffset = radiobuttons(ix).Location.Y
                End If
                ix += 1
            Loop
        End If
        ' Example: font height 16 and three buttons 60 wide on one row. x ends at 12 + 3 × (60 +
        ' 12) = 228, giving a width of 220 and a height of 16 + 32 = 48 (56 with a title).
        Return New Size(nMaxWidth - (frm.Font.Height \ 2),
                        nYposn + frm.Font.Height + frm.Font.Height)
    End Function
    Friend Sub ConfigureGroupBox(ByVal radiobuttons() As RadioButton, ByVal nLines As Integer, ByVal bUniform As Boolean, ByRef gb As GroupBox)
        If nLines < 0 Then nLines = radiobuttons.Count
        Dim nCols As Integer = (radiobuttons.Count + 1) \ nLines
        Dim rxWidth As Integer
        Dim nXposn As Integer = gb.Font.Height \ 2
        ' Starting one font height above zero lets the first row break add two heights, which
        ' places the first row at one font height. A titled box adds half a height more.
        Dim nYposn As Integer = (-gb.Font.Height)            'return to line at top after first 
        If gb.Text <> "" Then nYposn += (gb.Font.Height \ 2)
        Dim rb As RadioButton
        If bUniform Then
            For Each rb In radiobuttons
                rxWidth = Math.Max(rxWidth, rb.Width)
            Next
        End If
        For ix As Integer = 0 To radiobuttons.Count - 1
            ' Here the break also fires at index 0, unlike the overload above. Example: font
            ' height 16 puts the first row at y 16.
            If ix Mod nCols = 0 Then            'start a new column -- compute increments
                nXposn = gb.Font.Height \ 2     'start very close to left edge of containing groupbox
                nYposn += gb.Font.Height + gb.Font.Height       'return to line at top after first 
            End If
            radiobuttons(ix).Location = New Point(nXposn, nYposn)
            If bUniform Then
                nXposn += rxWidth
            Else
                nXposn += radiobuttons(ix).Width
            End If
            nXposn += gb.Font.Height                            'an empty line between items
        Next
        ' The groupbox size is set directly. Its width comes from nXposn after the last button,
        ' less half a font height.
        gb.Size = New Size(nXposn - (gb.Font.Height \ 2), nYposn + gb.Font.Height + gb.Font.Height)
    End Sub
    Friend Function ConfigureGroupBox(ByRef lbl As Label, ByVal sLblPosn As String, ByRef gb As GroupBox, ByRef rb() As RadioButton, ByVal nLines As Integer,
            ByVal bUniform As Boolean, ByVal bCenter As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal depth As Integer, ByRef frm As Form) As Size
        ' The inner layout uses variable widths and centers rows only when nLines is positive.
        ' This method's bCenter applies only to the placement within width and depth below.
        gb.Size = ConfigureGroupBox(rb, nLines, False, nLines > 0, frm)       'set the underlying groupbox size
        Dim sz As Size
        ' Buttons are pushed down half a font height to clear the groupbox title; the groupbox
        ' size is not changed for it.
        If gb.Text <> "" Then
            For ix As Integer = 0 To rb.Count - 1
                rb(ix).Location = New Point(rb(ix).Location.X, rb(ix).Location.Y + frm.Font.Height \ 2)
            Next
        End If
        If lbl IsNot Nothing AndAlso lbl.Text <> "" Then
            ' "<", ">" and "^" place the label left, right or above; any other value puts it
            ' below. In side-by-side layouts the label and groupbox are centered vertically
            ' against each other.
            If sLblPosn = "<" Then              'overall layout is <lbl><gb>
                sz = New Size(lbl.Width + (frm.Font.Height \ 2) + gb.Width, Math.Max(lbl.Height, gb.Height))
                lbl.Location = New Point(x, y + (sz.Height - lbl.Height) \ 2) 'add Y offsets to preserve center alignment of label and groupbox
                gb.Location = New Point(x + lbl.Width + frm.Font.Height \ 2, y + (sz.Height - gb.Height) \ 2)
            ElseIf sLblPosn = ">" Then          'overall layout is <gb><lbl>
                sz = New Size(lbl.Width + (frm.Font.Height \ 2) + gb.Width, Math.Max(lbl.Height, gb.Height))
                gb.Location = New Point(x, y + (sz.Height - gb.Height) \ 2)
                lbl.Location = New Point(x + gb.Width + frm.Font.Height \ 2, y + (sz.Height - lbl.Height) \ 2)
            ElseIf sLblPosn = "^" Then          'layout is <lbl> above <gb>
                sz = New Size(Math.Max(lbl.Width, gb.Width), lbl.Height + gb.Height + frm.Font.Height \ 4)
                lbl.Location = New Point(x + (sz.Width - lbl.Width) \ 2, y)
                gb.Location = New Point(x + (sz.Width - gb.Width) \ 2, y + lbl.Height)
            Else                                'layout is <gb> above <lbl>
                sz = New Size(Math.Max(lbl.Width, gb.Width), lbl.Height + gb.Height + frm.Font.Height \ 2)
                gb.Location = New Point(x + (sz.Width - gb.Width) \ 2, y)
                lbl.Location = New Point(x + (sz.Width - lbl.Width) \ 2, y + gb.Height + frm.Font.Height \ 2)
            End If
        Else                                    'smaller case where it's just a groupbox
            sz = gb.Size
            gb.Location = New Point(x, y)
        End If
        ' Offsets are half the difference between the requested and natural size, so a width or
        ' depth smaller than the content shifts left or up. Zero or negative values leave that
        ' axis alone.
        If bCenter Then                         'center the groupbox and label within width/depth
            If lbl IsNot Nothing Then
                If width > 0 Then lbl.Location = New Point(lbl.Location.X + ((width - sz.Width) \ 2), lbl.Location.Y)
                If depth > 0 Then lbl.Location = New Point(lbl.Location.X, lbl.Location.Y + ((depth - sz.Height) \ 2))
            End If
            If width > 0 Then gb.Location = New Point(gb.Location.X + ((width - sz.Width) \ 2), gb.Location.Y)
            If depth > 0 Then gb.Location = New Point(gb.Location.X, gb.Location.Y + ((depth - sz.Height) \ 2))
        End If
        ' The returned size is never smaller than the requested width and depth.
        If width > sz.Width Then sz.Width = width
        If depth > sz.Height Then sz.Height = depth
        Return sz
    End Function
#End Region
    '
#Region "-------Button_positioning------"
    Friend Function UniformButtonSize(ByVal buttons() As Button, ByVal space As Integer,
                                     ByRef frm As Form) As Size
        Dim btnDim As Integer = 0
        ' Height is two and a half font heights. Example: font height 16 gives 40.
        Dim nHeight As Integer = frm.Font.Height + frm.Font.Height + frm.Font.Height \ 2
        Using g As Graphics = frm.CreateGraphics()
            For Each btn As Button In buttons
                ' Width is the widest caption plus space on each side, so all buttons share one
                ' size.
                btnDim = Math.Max(btnDim, CInt(g.MeasureString(btn.Text, frm.Font).Width) + (space * 2))
            Next
        End Using
        For Each btn As Button In buttons
            btn.Size = New Size(btnDim, nHeight)
        Next
        Return New Size(btnDim, nHeight)
    End Function
    Friend Function ShowButtons_H(ByVal buttons() As Button, ByVal x As Integer, ByVal y As Integer,
                                  ByVal space As Integer) As Integer
        For Each btn As Button In buttons
            btn.Location = New Point(x, y)
            x += btn.Width + space
        Next
        ' The returned x includes the trailing space after the last button, ready for the next
        ' control.
        Return x
    End Function
    Friend Function ShowButtons_V(ByVal buttons() As Button, ByVal x As Integer, ByVal y As Integer,
                                  ByVal space As Integer) As Integer
        For Each btn As Button In buttons
            btn.Location = New Point(x, y)
            y += btn.Height + space
        Next
        Return y
    End Function
#End Region
    '
#Region "-------checkbox_positioning--------"
    ''' <summary>
    ''' Computes the size ShowCheckBoxes would cover without moving anything; rows break at the same
    ''' points.
    ''' </summary>
    Friend Function CheckBoxesExtent(ByVal checkboxes() As CheckBox, ByVal nLines As Integer,
                                     ByVal space_H As Integer, ByVal space_V As Integer,
                                     ByVal bUniform As Boolean) As Size
        Dim nCols As Integer
        Dim nExtent As Size = New Size
        If nLines < 0 Then nLines = checkboxes.Count
        nCols = (checkboxes.Count + 1) \ nLines
        Dim nWidth As Integer
        Dim nXoffset As Integer = 0
        Dim nYoffset As Integer = 0
        If bUniform Then
            nWidth = 0
            For Each chk As CheckBox In checkboxes
                If chk.Width > nWidth Then nWidth = chk.Width
            Next
        End If
        For ix As Integer = 0 To checkboxes.Count - 1
            If ix > 0 And ix Mod nCols = 0 Then    'start a new column -- compute increments
                nXoffset = 0
                nYoffset = nExtent.Height + space_V
            End If
            If bUniform Then
                nXoffset += nWidth
            Else : nXoffset += checkboxes(ix).Width
            End If
            ' Width is compared before space_H is added, so trailing spacing is not counted.
            If nXoffset > nExtent.Width Then nExtent.Width = nXoffset
            nXoffset += space_H
            If ix = 0 Then
                nExtent.Height = checkboxes(ix).Height
            ElseIf nYoffset > nExtent.Height Then
                ' Example: boxes 20 high with space_V 5 give 20 for one row and 45 for two.
                nExtent.Height = nYoffset + checkboxes(ix).Height
            End If
        Next
        Return nExtent
    End Function
    Friend Function ShowCheckBoxes(ByVal checkboxes() As CheckBox, ByVal xStart As Integer,
                    ByVal yStart As Integer, ByVal nLines As Integer, ByVal space_H As Integer,
                    ByVal space_V As Integer, ByVal bUniform As Boolean) As Point
        Dim nCols As Integer
        If nLines < 0 Then nLines = checkboxes.Count
        nCols = (checkboxes.Count + 1) \ nLines
        '
        Dim nWidth As Integer
        Dim x_Max As Integer
        Dim x As Integer = xStart
        Dim y As Integer = yStart
        x_Max = 0
        If bUniform Then
            nWidth = 0
            For Each chk As CheckBox In checkboxes
                If chk.Width > nWidth Then nWidth = chk.Width
            Next
        End If
        For ix As Integer = 0 To checkboxes.Count - 1
            If ix > 0 And ix Mod nCols = 0 Then     'start a new column -- compute increments
                x = xStart
                ' Each row moves down by the height of the last box on the previous row, plus
                ' space_V.
                y += checkboxes(ix - 1).Height + space_V
            End If
            checkboxes(ix).Location = New Point(x, y)
            If bUniform Then
                x += nWidth
            Else : x += checkboxes(ix).Width
            End If
            If x > x_Max Then x_Max = x
            x += space_H
        Next
        ' X is the right edge of the widest row without trailing space. Y is the bottom of the
        ' last row, measured with the first box's height.
        Return New Point(x_Max, y + checkboxes(0).Height)
    End Function
#End Region
    '
#Region "-------Text_and_combo_boxes-------"
    Friend Function ShowTextBox(ByVal tb As TextBox, ByVal lbl As Label, ByVal x As Integer,
                 ByVal y As Integer, ByVal space_H As Integer) As Point     'standard 1-line box
        tb.Location = New Point(x, y)
        lbl.Location = New Point(tb.Location.X + tb.Width + space_H, y - (lbl.Height - tb.Height) \ 2) 'center label with box
        Return New Point(lbl.Location.X + lbl.Width, y + tb.Height)
    End Function
    Friend Function ShowTextBox(ByVal tb As TextBox, ByVal lbl As Label, ByVal x As Integer,
                 ByVal y As Integer, ByVal spaceH As Integer, ByVal spaceV As Integer) As Point
        tb.Location = New Point(x, y)
        ' Negative spaceV puts the label above with a gap of -spaceV; positive puts it below.
        ' Example: spaceV -4 and label height 13 move y up by 17. The label is centered
        ' horizontally on the box.
        If spaceV <> 0 Then         'place the text above or below the textboxbox
            If spaceV < 0 Then y -= lbl.Height - spaceV Else y += tb.Height + spaceV
            lbl.Location = New Point(x - ((lbl.Width - tb.Width) \ 2), y)
        Else                        'place the text left or right of the textbox
            ' Negative spaceH puts the label to the left with a gap of -spaceH; otherwise it goes
            ' to the right with a gap of spaceH.
            If spaceH < 0 Then x -= lbl.Width Else x += tb.Width
            lbl.Location = New Point(x + spaceH, y - (lbl.Height - tb.Height) \ 2) 'center label with the tb
        End If
        ' Returns the bottom-right corner of the box and label together.
        Return New Point(Math.Max(lbl.Location.X + lbl.Width, tb.Location.X + tb.Width),
                         Math.Max(lbl.Location.Y + lbl.Height, tb.Location.Y + tb.Height))
    End Function
    ''' <summary>
    ''' Same placement rules as ShowTextBox.
    ''' </summary>
    Friend Function ShowComboBox(ByVal cb As ComboBox, ByVal lbl As Label, ByVal x As Integer,
                 ByVal y As Integer, ByVal spaceH As Integer, ByVal spaceV As Integer) As Point
        cb.Location = New Point(x, y)
        If spaceV <> 0 Then     'place the text above or below the textbox
            If spaceV < 0 Then y -= lbl.Height - spaceV Else y += cb.Height + spaceV
            lbl.Location = New Point(x - ((lbl.Width - cb.Width) \ 2), y)
        Else                    'place the text left or right of the textbox
            If spaceH < 0 Then x -= lbl.Width Else x += cb.Width
            lbl.Location = New Point(x + spaceH, y - (lbl.Height - cb.Height) \ 2) 'center label with the tb
        End If
        Return New Point(Math.Max(lbl.Location.X + lbl.Width, cb.Location.X + cb.Width),
                         Math.Max(lbl.Location.Y + lbl.Height, cb.Location.Y + cb.Height))
    End Function
#End Region
    '
#Region "-------Move_and_resize_form-------"
    Friend Sub ResizeBtn(ByRef btn As Button, ByVal frm As Form)           'resize button
        If btn Is Nothing OrElse btn.Text = "" Then Exit Sub
        Using g As Graphics = frm.CreateGraphics
            ' Padding is one font height on each side. A button with no text is left unchanged.
            btn.Width = CInt(g.MeasureString(btn.Text, frm.Font).Width) + (frm.Font.Height * 2)
        End Using
    End Sub
#End Region
    '
#Region "-------ListView_Stuff------"
    ''' <summary>
    ''' Each entry is tab-separated. The first field becomes the item text, and further fields fill
    ''' columns up to the number of titles; extra fields are dropped. An entry starting with "%"
    ''' starts a group named by the rest of the line.
    ''' </summary>
    Friend Sub LoadListView(ByVal lv As ListView, ByVal aTitles() As String,
                                ByVal listItems As List(Of String),
                                ByRef nColWidth() As Integer, ByRef isNumeric() As Boolean)
        Dim aListItems() As String = {}
        Dim lvi As ListViewItem
        Dim nWidth As Integer
        Dim s As String
        lv.View = View.Details
        lv.HideSelection = False
        Dim g As Graphics = lv.CreateGraphics()
        ' Both arrays are replaced, sized to the number of titles, and start with each title's
        ' measured width.
        ReDim nColWidth(aTitles.Count - 1)          'set the column width array length to the longest
        ReDim isNumeric(aTitles.Count - 1)
        lv.Clear()
        lv.Groups.Clear()
        For ix As Integer = 0 To aTitles.Count - 1
            nColWidth(ix) = CInt(g.MeasureString(aTitles(ix).Trim, lv.Font).Width)    'get the width for the title for that slot
        Next
        For ix As Integer = 0 To listItems.Count - 1
            If listItems(ix).StartsWith("%") Then               'item starting with '%" is interpreted as a group heading
                lv.Groups.Add(New ListViewGroup(listItems(ix).Substring(1))) 'all following items will be in group until new group is started
            Else                                                'normal listing -- create item from first element
                aListItems = Split(listItems(ix), vbTab)
                s = aListItems(0).Trim                          'the first one is the anchor item
                lvi = New ListViewItem(s)
                ' Tag keeps the full text, so AdjustListviewColumns can shorten Text for display
                ' and still read the original.
                lvi.SubItems(0).Tag = s
                ' Items before the first "%" entry get no group.
                If lv.Groups.Count > 0 Then lvi.Group = lv.Groups(lv.Groups.Count - 1) 'assign a group if one is in position
                nWidth = CInt(g.MeasureString(s, lv.Font).Width)
                If nWidth > nColWidth(0) Then nColWidth(0) = nWidth
                For iy As Integer = 1 To Math.Min(aTitles.Count, aListItems.Count) - 1
                    s = aListItems(iy).Trim
                    nWidth = CInt(g.MeasureString(s, lv.Font).Width)
                    If nWidth > nColWidth(iy) Then nColWidth(iy) = nWidth
                    ' A column is marked numeric as soon as any cell in it holds a digit. Column 0
                    ' is never marked.
                    If Text.RegularExpressions.Regex.IsMatch(s, "\d") Then isNumeric(iy) = True 'if a numeric entry found, set column for right-justification
                    lvi.SubItems.Add(s)                         'create and load new listviewitems for main list
                    lvi.SubItems(lvi.SubItems.Count - 1).Tag = s
                Next
                ' The count is taken before adding, so items at positions 2, 5, 8 and so on get
                ' ALT_BACK_COLOR.
                If lv.Items.Count Mod 3 = 2 Then lvi.BackColor = ALT_BACK_COLOR  'every alternate line color
                lv.Items.Add(lvi)
            End If
        Next
        ' With fewer than two entries, an empty item is added.
        If listItems.Count < 2 Then lv.Items.Add("").SubItems(0).Tag = ""
        For ix As Integer = 0 To aTitles.Count - 1
            ' Columns are added after the items, each 10 pixels wider than its widest text.
            lv.Columns.Add(aTitles(ix).Trim, nColWidth(ix) + 10, HorizontalAlignment.Left)
        Next
        AdjustListviewColumns(lv, nColWidth)
    End Sub
    ''' <summary>
    ''' Appends one tab-joined line per item, the format LoadListView reads. It takes each cell's
    ''' full value from Tag, as AdjustListviewColumns may have shortened its Text with "...".
    ''' </summary>
    Friend Sub SaveListView(ByVal lv As ListView, ByVal listItems As List(Of String))
        Dim sItem As String
        For ix As Integer = 0 To lv.Items.Count - 1
            sItem = ""
            Dim itm As ListViewItem = lv.Items(ix)
            For iy As Integer = 0 To itm.SubItems.Count - 1
                sItem &= vbTab & If(itm.SubItems(iy).Tag, itm.SubItems(iy).Text).ToString
            Next
            ' Substring(1) drops the leading tab.
            If sItem <> "" Then listItems.Add(sItem.Substring(1))  'initcapped result can be null if I give the program null data
        Next
    End Sub
    Friend Sub AdjustListviewColumns(ByVal lv As ListView, ByVal nColWidth() As Integer)
        Dim aTitles() As String = {}
        If lv.Columns.Count <= 0 Then Exit Sub
        ReDim aTitles(lv.Columns.Count - 1)
        Dim totWidth As Integer = 0
        ' Titles are copied before Columns.Clear and re-added afterwards.
        For ix As Integer = 0 To nColWidth.Count - 1            'must save the titles, otherwise we lose them when we clear
            totWidth += nColWidth(ix)
            aTitles(ix) = lv.Columns(ix).Text
        Next
        lv.Columns.Clear()
        If nColWidth.Count > 1 Then
            ' Two margins per column are added to the total before the spare width is spread.
            totWidth += (lv.Margin.Left * nColWidth.Count * 2)  'ignores added width for horizontal scrollbar
            Dim ratio As Double
            Dim g As Graphics = lv.CreateGraphics()
            Dim s As String
            ' Without items, the measured widths are kept as they are.
            If lv.Items.Count > 0 Then              'if no items in the listview, we'll just use the column proportions from the original
                ratio = (lv.Width - 30) / totWidth
                For ix As Integer = 0 To nColWidth.Count - 1
                    ' Spare width (less 20) is shared in proportion to each column's width;
                    ' negative spare shrinks the columns. Example: lv.Width 520, widths 100 and
                    ' 200 and margin 3 give a total of 312 and spare of 188, so the columns become
                    ' 160 and 321.
                    nColWidth(ix) += CInt((lv.Width - totWidth - 20) * nColWidth(ix) / totWidth)  'height of invisible vert scrollbar
                    For iy As Integer = 0 To lv.Items.Count - 1
                        If ix >= lv.Items(iy).SubItems.Count Then Continue For
                        If ix < lv.Items(iy).SubItems.Count Then
                            s = lv.Items(iy).SubItems(ix).Tag.ToString
                            Dim w As SizeF = g.MeasureString(s, lv.Font)
                            If w.Width > nColWidth(ix) Then                         'truncate too long cell contents -- probably could use trim font here
                                ' Characters are dropped from the end until the cell fits, then
                                ' "..." is appended, so the result may be a little wider than the
                                ' column.
                                While g.MeasureString(s, lv.Font).Width > nColWidth(ix)         'if they're too wide -- shorten and add ellipsis
                                    If s.Length <= 1 Then Exit For
                                    s = s.Substring(0, s.Length - 1)
                                End While
                                If s.Length > 1 Then s &= "..."
                            End If
                            lv.Items(iy).SubItems(ix).Text = s
                        End If
                    Next
                Next
            End If
        ElseIf nColWidth.Count > 0 Then
            ' A single column takes the full control width.
            nColWidth(0) = lv.Width
        End If
        For ix As Integer = 0 To nColWidth.Count - 1
            ' Each width is padded by two margins when the column is re-added.
            lv.Columns.Add(aTitles(ix).Trim, nColWidth(ix) + (lv.Margin.Left * 2), HorizontalAlignment.Left)
        Next
    End Sub
#End Region
    '
#Region "------Property_output------"
    Friend Function ValidateNumericInput(ByVal tb As TextBox, ByVal bBlankOnZero As Boolean, 'handle user input -- product to be returned as string
                ByVal k As Double, ByRef nField As Double, ByVal sField As String,
                ByVal nLT As Double, ByVal nGT As Double,
                ByVal bLTEqualOK As Boolean, ByVal bGTEqualOK As Boolean,
                ByVal bZeroOK As Boolean, ByVal sField_LT As String,
                ByVal sField_GT As String,
                               ByVal sFormat As String) As Boolean  'if returned boolean TRUE then value returned throught ByRef variable
        Dim sMsg As String = ""
        Dim nProduct As Double
        ' Nothing is checked, changed or reported unless the form holding tb contains the focus.
        ' In that case the function returns False and nField keeps its value.
        Dim bIsTextFocus As Boolean = tb.TopLevelControl.ContainsFocus        'locked exception fix
        If bIsTextFocus Then
            If IsNumeric(tb.Text) Or (tb.Text = "" And bBlankOnZero) Then
                ' k scales the typed value into stored units. Example: "2.5" with k = 1000 stores
                ' 2500.
                nProduct = Val(tb.Text) * k                         'if valid character sequence, get entry and convert
                If bBlankOnZero And nProduct = 0 Then tb.Text = "" 'if it's a null result, do not add elsewhere
            Else
                ' Text that is not numeric is treated as 0 and then goes through the zero and
                ' range tests.
                nProduct = 0   'treat invalid input as blank (no value)
            End If
            ' Zero skips the range tests only when bZeroOK is set; otherwise zero is checked
            ' against the bounds like any other value.
            If Not (nProduct = 0 And bZeroOK) Then              'we allow zero; but skip the rest of testing if user-entered value is 0
                ' nLT is the upper bound and nGT the lower bound. The scaled value must be below
                ' nLT (or equal when bLTEqualOK) and above nGT (or equal when bGTEqualOK).
                If nProduct > nLT Or (nProduct = nLT And Not bLTEqualOK) Then  'apply all tests
                    If sField_LT <> "" Or nLT <> 0 Then                          'if provision is made for error message to user, use it else display numeric
                        If bLTEqualOK Then sMsg = "equal to or " & sMsg         'split so sFields can be either a number or a string for user msgs
                        sMsg &= "less than "
                        ' The bound is divided by k so the message shows it in the units the user
                        ' typed. Example: k = 1000 and nLT = 5000 give "less than 5".
                        sMsg &= IIf(sField_LT <> "", sField_LT, nLT / k)        'but GT comparison in sFields always use same scaling directive as 
                    ElseIf nLT = 0 Then                                         'value used for assignment below, so our output message is always in-scale.
                        If bLTEqualOK Then sMsg = "0 or " & sMsg                                'note this works for both properies output AND user-entry boxes
                        sMsg &= "a negative number"
                    End If
                ElseIf nProduct < nGT Or (nProduct = nGT And Not bGTEqualOK) Then
                    If sField_GT <> "" Or nGT <> 0 Then
                        If bGTEqualOK Then sMsg = "equal to or " & sMsg
                        sMsg &= "greater than "
                        sMsg &= IIf(sField_GT <> "", sField_GT, nGT / k)        'flow output when used for property display -- also messages for user
                    ElseIf nGT = 0 Then
                        If bGTEqualOK Then sMsg = "0 or " & sMsg
                        sMsg &= "a positive number"
                    End If
                End If
            End If
            ' nField is assigned only when no message was built.
            If sMsg = "" Then
                nField = nProduct
                ' The box is rewritten in user units with sFormat; a blank box stays blank.
                If tb.Text <> "" Then tb.Text = Format(nProduct / k, sFormat) 'and make sure we put the final string on the screen as well
            Else
                MsgBox(sField & " must be " & sMsg, MsgBoxStyle.Critical)
                tb.Focus()
            End If
        End If
        ' True means a message was shown and the value was rejected. False covers both acceptance
        ' and the no-focus case.
        Return sMsg <> "" And bIsTextFocus
    End Function
    Friend Sub PeriodAsDecimalSeparator(ByRef s As String)
        ' When a comma is present, periods are taken as grouping and removed, and the comma
        ' becomes the decimal point. Example: "1.234,5" becomes "1234.5". Strings without a comma
        ' are unchanged.
        If s.IndexOf(",") >= 0 Then s = s.Replace(".", "") : s = s.Replace(",", ".")
    End Sub
    Friend Function StringParameters_Dual(ByVal Parameters As String, ByVal sKey As String,
                            ByRef Param1 As String, ByRef Param2 As String) As Boolean
        '
        ' key format: sKey = val1, val2; Parameters is buffer to be scanned. Allows for multiple instances of key
        Param1 = "" : Param2 = ""
        Dim ix As Integer
        Dim ix1 As Integer
        Do
            ' The key is matched case-insensitively anywhere in the text. If the next non-blank
            ' character is not "=", scanning continues in the rest of the text.
            ix = Parameters.IndexOf(sKey, StringComparison.InvariantCultureIgnoreCase)
            If ix >= 0 Then
                Parameters = Parameters.Substring(ix + sKey.Length).Trim       'position to right of " = "
                If Parameters.StartsWith("=") Then
                    ix = Parameters.IndexOf(",")
                    ix1 = Parameters.IndexOf(";")
                    ' The values need a comma before the closing semicolon. Example: "Size = 10,
                    ' 20;" gives "10" and "20".
                    If ix1 > ix And ix >= 0 Then
                        ' Substring(1) skips the "=".
                        Param1 = Parameters.Substring(1, ix - 1).Trim
                        Param2 = Parameters.Substring(ix + 1, ix1 - ix - 1).Trim
                        Exit Do
                    End If
                End If
            End If
        Loop While ix >= 0
        ' True only when both values were read.
        Return ix >= 0
    End Function
    Friend Function StringParameters_Single(ByVal Parameters As String, ByVal sKey As String,
                            ByRef Param1 As String) As Boolean
        '
        ' key format: sKey = val; Parameters is buffer to be scanned for values after sKey. Allows for multiple sKeys
        Param1 = ""
        Dim ix As Integer
        Do
            ix = Parameters.IndexOf(sKey, StringComparison.InvariantCultureIgnoreCase)
            If ix >= 0 Then
                Parameters = Parameters.Substring(ix + sKey.Length).Trim       'position to right of " = "
                If Parameters.StartsWith("=") Then
                    ' Example: "Name = abc;" gives "abc". Without a semicolon after the "=", the
                    ' search ends with False.
                    ix = Parameters.IndexOf(";")
                    If ix >= 0 Then
                        Param1 = Parameters.Substring(1, ix - 1).Trim
                        Exit Do
                    End If
                End If
            End If
        Loop While ix >= 0
        Return ix >= 0
    End Function
#End Region
    '
#Region "------Timer_functions-------"
    ''' <summary>
    ''' Any existing timer is stopped and disposed first, so repeated calls leave one running timer.
    ''' nInterval is in milliseconds.
    ''' </summary>
    Friend Sub MakeTimer(ByRef tmr As Timer, ByVal nInterval As Integer, ByVal p As EventHandler)
        If tmr IsNot Nothing Then ClearTimer(tmr)
        tmr = New Timer
        AddHandler tmr.Tick, p
        tmr.Interval = nInterval
        tmr.Start()
    End Sub
    Friend Sub ClearTimer(ByRef tmr As Timer)
        ' The variable is set to Nothing so callers can test whether a timer is active.
        If tmr IsNot Nothing Then tmr.Stop() : tmr.Dispose() : tmr = Nothing
    End Sub
#End Region

#Region "----Time_and_State_validation--------"
    Friend Function ValidateUserEnteredTime(ByVal sTime As String, ByVal fReformat As Boolean) As String
        'returns time in format "HH:MM" -- or an empty string if not valid
        Dim fErr As Boolean
        Dim ix2 As Integer
        Dim ix As Integer
        Dim ix1 As Integer
        Dim nPosn As Integer
        Dim nTime(2) As Integer
        fErr = False
        '
        'we assume that string may be trailing right end of something like "dd-mmm-yyyyhh:nn:ssz"
        sTime = sTime.Substring(("/" & sTime).LastIndexOf("/")).Trim        'remove leading stuff from date or day
        If sTime <> "" Then
            ix2 = sTime.Length
            nPosn = 0
            ix = 0
            Do While ix < ix2 AndAlso nPosn <= 2            'done when third element processed
                ' Each field is one or two digits; ix1 ends as the number of leading digits read.
                For ix1 = 0 To 1                            'sanity check first portion of access string
                    If ix + ix1 >= ix2 Then Exit For        'shouldn't run off end of string
                    If "0123456789".IndexOf(sTime.Chars(ix + ix1)) = -1 Then Exit For   'sanity check
                Next
                ' Only the first field may have a single digit; later fields need two.
                fErr = ix1 = 0 Or (nPosn > 0 AndAlso ix1 = 1)
                If fErr Then Exit Do
                Try
                    nTime(nPosn) = Integer.Parse(sTime.Substring(ix, ix1))        'load numeric portion into pertinent position
                Catch ex As Exception       'year validation -- ensure numeric value on each portion
                    fErr = True
                End Try
                ix += ix1
                If ix = ix2 Then Exit Do
                ' A single character that is not a letter or digit is skipped as a separator. A
                ' letter or digit starts the next field directly, so "0705" reads as 07 and 05.
                If "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(sTime.Substring(ix, 1).ToUpper) = -1 Then ix += 1
                nPosn += 1                                      'increment posn once a number is processed
            Loop
        End If
        ' nPosn counts the fields after the first: 1 for hours and minutes, 2 when seconds follow.
        ' Example: "7:05" gives "07:05" when fReformat is set; otherwise the trimmed input is
        ' returned. A lone hour, or any text after the seconds, returns "".
        If Not fErr AndAlso nPosn > 0 AndAlso nPosn < 3 AndAlso nTime(0) < 24 AndAlso
               (nTime(1) < 60) AndAlso (nPosn = 1 Or nTime(2) < 60) Then
            'at this point, we accept anything between 00.00 and 23:59
            If fReformat Then sTime = nTime(0).ToString("00") & ":" & nTime(1).ToString("00")
        Else : sTime = ""
        End If
        Return sTime
    End Function
    Friend Function TimeValue(ByVal sTime As String) As Integer
        Dim ix As Integer
        Dim ix1 As Integer
        Dim ix2 As Integer
        Dim nTime(2) As Integer
        ' Only text with a two-digit hour and the colon at index 2 is read; anything else returns
        ' -1.
        If sTime.Length >= 5 And sTime.IndexOf(":") = 2 Then
            ix = 0
            ix1 = 0
            ix1 = 0
            Do          'we assume we've already validated -- just making sure of ending conditions
                ' Val stops at the colon, so each pass reads one field.
                nTime(ix1) = Val(sTime.Substring(ix))
                ix2 = sTime.Substring(ix).IndexOf(":")
                If ix2 = -1 Then Exit Do
                ix += ix2 + 1
                ix1 += 1
            Loop While ix1 <= 2
            ' Seconds above 30 round the minute up, wrapping past midnight. Example: "14:30:45"
            ' gives 871 and "23:59:45" gives 0.
            If ix1 <= 2 AndAlso ix1 = 2 AndAlso nTime(2) > 30 Then        'when seconds were scrubbed by VAM, round up
                nTime(1) += 1
                If nTime(1) > 59 Then nTime(1) = 0 : nTime(0) += 1 : If nTime(0) = 24 Then nTime(0) = 0
            End If
            ' The result is minutes after midnight. Example: "14:30" gives 870.
            Return nTime(0) * 60 + nTime(1)
        Else
            Return -1
        End If
    End Function
    Function FormatTime(ByVal nTimeMin As Integer) As String
        ' Values outside one day show as "00:00". Example: 870 gives "14:30".
        If nTimeMin < 0 Or nTimeMin >= 1440 Then nTimeMin = 0
        Return ((nTimeMin \ 60).ToString("00")) & ":" & ((nTimeMin Mod 60).ToString("00"))
    End Function
    ''' <summary>
    ''' Trims, then uppercases the first character and each character after a space; other
    ''' characters keep their case. Example: "los angeles" gives "Los Angeles". Nothing gives "".
    ''' </summary>
    Friend Function Capitalize(ByVal s As String) As String
        If s IsNot Nothing Then                             'initcap for display
            s = s.Trim
            If s <> "" Then
                s = s.Substring(0, 1).ToUpper & s.Substring(1)
                Dim ix As Integer = s.IndexOf(" ")
                If ix > 0 Then
                    Do
                        s = s.Substring(0, ix + 1) & s.Substring(ix + 1, 1).ToUpper & s.Substring(ix + 2)
                        ix += 2
                        If ix > s.Length Then Exit Do
                        Dim ix1 As Integer = s.Substring(ix).IndexOf(" ")
                        If ix1 < 0 Then Exit Do Else ix += ix1
                    Loop
                End If
            End If
        Else : s = ""
        End If
        Return s
    End Function
    Friend Function RectInView(ByVal rect As Rectangle) As Boolean
        Dim ix As Integer
        Dim screens() As Screen = Screen.AllScreens     'ensure that top pixel of form is easily accessible and visible
        ' ix ends at -1 only when no screen matched, which is what the return tests.
        For ix = screens.Count - 1 To 0 Step -1
            If rect.X > 25 - rect.Width And rect.X < screens(ix).WorkingArea.Width + rect.Width - 25 _
                    And rect.Y > 25 - rect.Height And rect.Y < screens(ix).WorkingArea.Height + rect.Height - 25 Then Exit For
        Next
        Return ix >= 0
    End Function
#End Region
    ''' <summary>
    ''' Compares ordinally, ignoring case, so the order does not depend on the current culture and
    ''' "ABC" equals "abc". Lists searched with BinarySearch and this comparer must also be sorted
    ''' with it.
    ''' </summary>
    Friend Class AsciiCompare : Implements IComparer(Of String)
        Friend Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Return String.Compare(x, y, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
    ''' <summary>
    ''' Splits strings into runs of digits and non-digits and compares them run by run, so "file2"
    ''' sorts before "file10".
    ''' </summary>
    Friend Class AlphanumCompare
        ' This gives us a human-friendly sort ordering :)
        Implements IComparer
        Private Enum ChunkType As Integer
            Alphanumeric
            Numeric
        End Enum
        ''' <summary>
        ''' True when ch is the same kind, digit or not, as the first character of the current run.
        ''' </summary>
        Private Function InChunk(ByVal ch As Char, ByVal otherCh As Char) As Boolean
            Dim type As ChunkType = ChunkType.Alphanumeric
            If Char.IsDigit(otherCh) Then
                type = ChunkType.Numeric
            End If
            If (type = ChunkType.Alphanumeric AndAlso Char.IsDigit(ch)) OrElse
                    (type = ChunkType.Numeric AndAlso Not Char.IsDigit(ch)) Then
                Return False
            End If
            Return True
        End Function
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim sx As String = TryCast(x, String)
            Dim sy As String = TryCast(y, String)
            ' Any argument that is Nothing or not a String compares equal.
            If sx Is Nothing OrElse sy Is Nothing Then Return 0
            Dim thisMarker As Integer = 0, thisNumericChunk As String = ""
            Dim thatMarker As Integer = 0, thatNumericChunk As String = ""
            While (thisMarker < sx.Length OrElse thatMarker < sy.Length)
                ' A string that runs out first sorts first.
                If thisMarker >= sx.Length Then Return -1
                'Make sure that we would have the next character if this string has other chars.
                If thatMarker >= sy.Length Then Return 1
                'Make sure that we would have the next character if that string has other chars.
                Dim thisCh As Char = sx(thisMarker)
                Dim thatCh As Char = sy(thatMarker)
                ' Initialize some variables used in each individual chunk.
                Dim thisChunk As New Text.StringBuilder()
                Dim thatChunk As New Text.StringBuilder()
                ' Compare contents of each string, grouping both alpha and numeric characters together, and
                ' doing a different comparison based on that type.
                While (thisMarker < sx.Length AndAlso (thisChunk.Length = 0 OrElse InChunk(thisCh, thisChunk(0))))
                    thisChunk.Append(thisCh)
                    thisMarker += 1
                    If (thisMarker < sx.Length) Then thisCh = sx(thisMarker)
                End While
                While (thatMarker < sy.Length AndAlso (thatChunk.Length = 0 OrElse InChunk(thatCh, thatChunk(0))))
                    thatChunk.Append(thatCh)
                    thatMarker += 1
                    If (thatMarker < sy.Length) Then thatCh = sy(thatMarker)
                End While
                ' If both chunks contain numeric characters, sort them numerically. Otherwise, sort them
                ' alphabetically.
                Dim result As Integer = 0
                If (Char.IsDigit(thisChunk(0)) AndAlso Char.IsDigit(thatChunk(0))) Then
                    ' Digit runs are compared by value, whatever their length: padded with leading
                    ' zeros to one length, so "02" and "2" are equal and the comparison moves on.
                    Dim nDigits As Integer = Math.Max(thisChunk.Length, thatChunk.Length)
                    thisNumericChunk = thisChunk.ToString().PadLeft(nDigits, "0"c)
                    thatNumericChunk = thatChunk.ToString().PadLeft(nDigits, "0"c)
                    If (String.CompareOrdinal(thisNumericChunk, thatNumericChunk) < 0) Then result = -1
                    If (String.CompareOrdinal(thisNumericChunk, thatNumericChunk) > 0) Then result = 1
                Else
                    ' Non-digit runs use the culture-sensitive String.CompareTo.
                    result = thisChunk.ToString().CompareTo(thatChunk.ToString())
                End If
                If (result <> 0) Then Return result
            End While
            Return 0
        End Function
    End Class
#Region "------Deep_copy--------"
    ' System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
    ' System.IO.MemoryStream
    Friend Function DeepCopy(ByVal obj As Object) As Object
        ' Every object in the graph must be serializable, or Serialize throws
        ' SerializationException. The copy shares no references with obj.
        Dim b As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream(1000)
        ' A. Binary formatter with memory stream
        b = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        ' C. Serialize object
        b.Serialize(ms, obj)
        ' D. Return to beginning of stream
        ms.Seek(0, System.IO.SeekOrigin.Begin)
        ' E. Deserialize into new object
        DeepCopy = b.Deserialize(ms)
        ' F. Close the stream
        ms.Close()
    End Function
#End Region

End Module
