Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test code on one thread that owns every window, with the program started as a user starts
''' it, and answers the program's modal dialogs as a user would.
''' </summary>
Public Module UI

    Private thread As Thread
    Private ctlInvoke As Control
    Private ReadOnly queueAnswers As New Queue(Of String())
    ''' <summary>The text of each dialog answered in the current test, in order.</summary>
    Friend ReadOnly Messages As New List(Of String)
    Private WithEvents tmrAnswer As System.Windows.Forms.Timer
    Private dtUnanswered As Date = Date.MaxValue

    Friend ReadOnly Property Main As MainPanel
        Get
            Return Global.Terrain_Sculptor.My.MyProject.Forms.MainPanel
        End Get
    End Property

    Friend ReadOnly Property Prefs As Preferences
        Get
            Return Global.Terrain_Sculptor.My.MyProject.Forms.Preferences
        End Get
    End Property

    ''' <summary>Releases the windows, then ends the window thread and waits for it.</summary>
    Private Sub EndWindowThread(sender As Object, e As EventArgs)
        ctlInvoke.Invoke(New Action(Sub()
                                        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                            f.Dispose()
                                        Next
                                        Application.ExitThread()
                                    End Sub))
        thread.Join()
    End Sub

    ''' <summary>
    ''' Runs the action on the window thread. The program is started first if it is not running.
    ''' </summary>
    Friend Sub Run(action As Action)
        If thread Is Nothing Then
            Dim ready As New ManualResetEvent(False)
            thread = New Thread(Sub()
                                    ctlInvoke = New Control
                                    Dim h As IntPtr = ctlInvoke.Handle
                                    tmrAnswer = New System.Windows.Forms.Timer With {.Interval = 50}
                                    tmrAnswer.Start()
                                    IO.File.Delete(Application.StartupPath & "/TS.ini")
                                    ' The update check goes to the update server stand-in.
                                    Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & UpdateServer.Start(0, Application.StartupPath & "/site"))
                                    ready.Set()
                                    Application.Run()
                                End Sub)
            thread.SetApartmentState(ApartmentState.STA)
            thread.IsBackground = True
            thread.Start()
            ready.WaitOne()
            ' Before the test domain unloads, the windows are released and the window thread ends:
            ' Mono then finalizes every object, and GDI+ objects still drawn with by a running
            ' window thread were freed twice, which brought the test host down.
            AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf EndWindowThread
        End If
        Dim exCaught As Exception = Nothing, sDialogs As String = ""
        ctlInvoke.Invoke(New Action(Sub()
                                        ' A test waits only on the dialogs that it answers itself.
                                        Messages.Clear()
                                        Try
                                            If Not Main.Visible Then Start()
                                            action()
                                        Catch ex As Exception
                                            exCaught = ex
                                            sDialogs = String.Join(" || ", Messages).Replace(vbLf, " ")
                                        End Try
                                    End Sub))
        If exCaught IsNot Nothing Then Throw New Exception(exCaught.Message & vbLf & "Dialogs answered: " & sDialogs, exCaught)
    End Sub

    ''' <summary>
    ''' Starts the program's main window with the given command line, closing it first if it is
    ''' open, and lets its start-up timer run.
    ''' </summary>
    Friend Sub Start(ParamArray args As String())
        If Main.IsHandleCreated Then
            If Not Main.Visible Then Messages.Add("[main window hidden]")
            Main.Close()
        End If
        ' A new process holds no unsaved changes.
        bNodesChanged = False
        bProfileChanged = False
        Dim app As Object = Global.Terrain_Sculptor.My.MyProject.Application
        app.GetType.GetProperty("InternalCommandLine", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(app, New ReadOnlyCollection(Of String)(args))
        Main.Show()
        Wait(500)
    End Sub

    ''' <summary>Lets the window handle its messages and timers until the condition holds.</summary>
    Friend Sub WaitFor(condition As Func(Of Boolean))
        Dim t As Date = Now.AddSeconds(20)
        Do Until condition()
            If Now > t Then Throw New TimeoutException
            Wait(20)
        Loop
    End Sub

    ''' <summary>Lets the window handle its messages and timers for a while.</summary>
    Friend Sub Wait(nMilliseconds As Integer)
        Dim t As Date = Now.AddMilliseconds(nMilliseconds)
        Do While Now < t
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Queues answers for the next modal dialogs: the button to press, optionally after "|" the text
    ''' to type first into the dialog's (first, or named after a second "|") text box; "[close]"
    ''' closes the dialog.
    ''' </summary>
    Friend Sub Answer(ParamArray answers As String())
        For Each s In answers
            queueAnswers.Enqueue(s.Split("|"c))
        Next
    End Sub

    Private Sub tmrAnswer_Tick(sender As Object, e As EventArgs) Handles tmrAnswer.Tick
        Dim listModal As List(Of Form) = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal AndAlso f.Visible).Reverse.ToList
        Dim bModal As Boolean = listModal.Count > 0
        ' A button on a window that is not modal (a progress bar's Abort) is pressed as well.
        listModal.AddRange(Application.OpenForms.Cast(Of Form).Where(Function(f) Not f.Modal AndAlso f.Visible AndAlso f IsNot Main).Reverse)
        If Not bModal Then
            dtUnanswered = Date.MaxValue
        Else
            ' A dialog no test expected is closed after a while, so that the test fails instead
            ' of waiting for ever.
            If dtUnanswered = Date.MaxValue Then dtUnanswered = Now.AddSeconds(10)
            If Now > dtUnanswered Then queueAnswers.Clear() : queueAnswers.Enqueue({"[close]"})
        End If
        If queueAnswers.Count = 0 OrElse listModal.Count = 0 Then Return
        Dim a As String() = queueAnswers.Peek
        Dim frm As Form = listModal(0), btn As Button = Nothing
        For Each f As Form In listModal
            btn = Controls(f).OfType(Of Button).FirstOrDefault(Function(b) b.Visible AndAlso b.Text.Replace("&", "").Equals(a(0), StringComparison.OrdinalIgnoreCase))
            If btn IsNot Nothing Then frm = f : Exit For
        Next
        ' An answer waits for the dialog that has its button.
        If btn Is Nothing AndAlso (a(0) <> "[close]" OrElse Not frm.Modal) Then Return
        queueAnswers.Dequeue()
        Dim fText As FieldInfo = frm.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Messages.Add(If(fText IsNot Nothing, CStr(fText.GetValue(frm)), String.Join(vbLf, Controls(frm).OfType(Of Label).Select(Function(l) l.Text))))
        If a.Length > 2 Then
            Controls(frm).First(Function(c) c.Name = a(2)).Text = a(1)
        ElseIf a.Length > 1 Then
            Controls(frm).First(Function(c) TypeOf c Is TextBox OrElse (TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle <> ComboBoxStyle.DropDownList)).Text = a(1)
        End If
        dtUnanswered = Date.MaxValue
        ' Pressed after this tick returns, so that a dialog the press opens is answered in turn.
        ctlInvoke.BeginInvoke(New Action(Sub()
                                             Try
                                                 If btn Is Nothing Then frm.Close() Else btn.PerformClick()
                                             Catch ex As Exception
                                                 Messages.Add("[exception] " & ex.ToString)
                                             End Try
                                         End Sub))
    End Sub

    Private Function Controls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function

    ''' <summary>Raises a mouse event ("Down", "Move", "Up", "Wheel") on a control as the mouse does.</summary>
    Friend Sub Mouse(ctl As Control, sEvent As String, button As MouseButtons, pt As Point, Optional nDelta As Integer = 0)
        GetType(Control).GetMethod("OnMouse" & sEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, {New MouseEventArgs(button, 1, pt.X, pt.Y, nDelta)})
    End Sub

    ''' <summary>Clicks the map at a position: the button goes down and up there.</summary>
    Friend Sub Click(nLat As Double, nLon As Double, Optional button As MouseButtons = MouseButtons.Left)
        Mouse(Main.pbData, "Down", button, Pixel(nLat, nLon))
        Mouse(Main.pbData, "Up", button, Pixel(nLat, nLon))
    End Sub

    ''' <summary>Raises an event ("Click", "LostFocus") on a control or menu item as Windows Forms does.</summary>
    Friend Sub Raise(obj As Object, sEvent As String)
        obj.GetType.GetMethod("On" & sEvent, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(EventArgs)}, Nothing).Invoke(obj, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Types into a menu's text box and presses Enter as under Mono: the open menus take Enter's
    ''' KeyDown and close, then the box, still focused, gets the KeyUp.
    ''' </summary>
    Friend Sub Enter(tb As ToolStripTextBox, sText As String)
        Dim menus As New List(Of ToolStripDropDownItem)
        Dim item As ToolStripItem = tb.OwnerItem
        Do While item IsNot Nothing
            menus.Insert(0, CType(item, ToolStripDropDownItem))
            item = item.OwnerItem
        Loop
        menus.ForEach(Sub(m) m.ShowDropDown())
        tb.Focus()
        tb.Text = sText
        menus(0).HideDropDown()
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tb.Control, {New KeyEventArgs(Keys.Enter)})
    End Sub

    ''' <summary>
    ''' Picks a file from the recent-file list that hovering the menu item shows, as a user does.
    ''' </summary>
    Friend Sub PickRecent(item As ToolStripMenuItem, list As List(Of String), sPath As String)
        Main.ManageList(list, sPath)
        Raise(item, "MouseEnter")
        Main.lbFileSelect.SelectedIndex = 0
        Raise(Main.lbFileSelect, "Click")
    End Sub

    ''' <summary>The pixel of the map where a position is drawn.</summary>
    Friend Function Pixel(nLat As Double, nLon As Double) As Point
        Return New Point(CInt((nLon - nLon_Orig) * nInc_Lon), CInt((nLat_Orig - nLat) * nInc_Lat))
    End Function

End Module
