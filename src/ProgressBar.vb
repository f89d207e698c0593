''' <summary>
''' Manages two independent bars, _1 and _2. The settings and timers are instance fields, so callers
''' use the single My.Forms.ProgressBar instance. Abort sets the shared bAbort flag.
''' </summary>
Public Class ProgressBar
    Private Shared frmProgressBar_1 As ProgressBar = Nothing
    Private Shared frmProgressBar_2 As ProgressBar = Nothing
    Private Shared listPB As New List(Of ProgressBar)
    Public Function IsProgressBarOpen_1() As Boolean
        ' The bar counts as open while its delay timer is still pending, so a second New call
        ' during the delay is ignored.
        Return ((frmProgressBar_1 IsNot Nothing) OrElse (tmrPB_1.Enabled))
    End Function
    Public Function IsProgressBarOpen_2() As Boolean
        Return ((frmProgressBar_2 IsNot Nothing) OrElse (tmrPB_2.Enabled))
    End Function
    Public Sub NewProgressBar_1(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String)
        NewProgressBar_1(nMax, sInform, sOwner, Windows.Forms.ProgressBarStyle.Continuous, True)
    End Sub
    Public Sub NewProgressBar_1(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String, ByVal pbStyle As ProgressBarStyle, ByVal bDelay As Boolean)
        'loads progressbar ready for use
        If Not IsProgressBarOpen_1() Then
            nPBMax_1 = nMax
            nPBValue_1 = 0
            sPBInform_1 = sInform
            sPBOwner_1 = sOwner
            pbStyle_1 = pbStyle
            ' The window is not created here but on the timer tick. Until it exists, values and
            ' increments are held in the nPB fields.
            AddHandler tmrPB_1.Tick, AddressOf CreateProgressBar
            If bDelay Then
                tmrPB_1.Interval = 500 '.5 second delay
            Else
                tmrPB_1.Interval = 1
            End If
            tmrPB_1.Start()
            Application.DoEvents()
            ' bAbort is reset only when a new bar is actually started.
            bAbort = False                              'init to no abort
        End If
    End Sub
    Public Sub NewProgressBar_2(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String)
        NewProgressBar_2(nMax, sInform, sOwner, Windows.Forms.ProgressBarStyle.Continuous, True)
    End Sub
    Public Sub NewProgressBar_2(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String, ByVal pbStyle As ProgressBarStyle, ByVal bDelay As Boolean)
        'loads progressbar ready for use
        If Not IsProgressBarOpen_2() Then
            nPBMax_2 = nMax
            nPBValue_2 = 0
            sPBInform_2 = sInform
            sPBOwner_2 = sOwner
            pbStyle_2 = pbStyle
            AddHandler tmrPB_2.Tick, AddressOf CreateProgressBar
            If bDelay Then
                tmrPB_2.Interval = 500 '.5 second delay
            Else
                tmrPB_2.Interval = 1
            End If
            tmrPB_2.Start()
            Application.DoEvents()
            bAbort = False                              'init to no abort
        End If
    End Sub

    ''' <summary>
    ''' Passing -1 for a number or "" for the text leaves that setting unchanged.
    ''' </summary>
    Public Sub UpdateProgressBar_1(ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)
        'For a previously open window, resets everything
        'Max and value to -1 and inform to "" to be ignored for modifications
        If frmProgressBar_1 IsNot Nothing Then
            frmProgressBar_1.btnAbort.Focus()
            ModifyPB(frmProgressBar_1, nMax, nValue, sInform)
        Else
            If nMax <> -1 Then nPBMax_1 = nMax
            If nValue <> -1 Then nPBValue_1 = nValue
            If sInform <> "" Then sPBInform_1 = sInform
        End If
        Application.DoEvents()
    End Sub

    Public Sub UpdateProgressBar_2(ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)
        'For a previously open window, resets everything
        'Max and value to -1 and inform to "" to be ignored for modifications
        If frmProgressBar_2 IsNot Nothing Then
            frmProgressBar_2.btnAbort.Focus()
            ModifyPB(frmProgressBar_2, nMax, nValue, sInform)
        Else
            If nMax <> -1 Then nPBMax_2 = nMax
            If nValue <> -1 Then nPBValue_2 = nValue
            If sInform <> "" Then sPBInform_2 = sInform
        End If
        Application.DoEvents()
    End Sub


    Public Sub IncProgressBar_1(Optional ByVal nInc As Integer = 1)
        'if pb is open, then increment. If pb is not yet open (within delay timer), then increment any privious settings
        If nInc > 0 Then
            If frmProgressBar_1 IsNot Nothing Then
                frmProgressBar_1.btnAbort.Focus()
                IncrementPB(frmProgressBar_1, nInc)
            Else
                ' A bar still in its delay collects increments in nPBValue_1.
                nPBValue_1 += nInc
            End If
        End If
        Application.DoEvents()
    End Sub
    Public Sub IncProgressBar_2(Optional ByVal nInc As Integer = 1)
        'if pb is open, then increment. If pb is not yet open (within delay timer), then increment any privious settings
        If nInc > 0 Then
            If frmProgressBar_2 IsNot Nothing Then
                frmProgressBar_2.btnAbort.Focus()
                IncrementPB(frmProgressBar_2, nInc)
            Else
                nPBValue_2 += nInc
            End If
        End If
        Application.DoEvents()
    End Sub
    Public Sub CloseProgressBar_1()
        If frmProgressBar_1 IsNot Nothing Then
            frmProgressBar_1.Close()
            frmProgressBar_1 = Nothing
        End If
        ' Disabling the timer cancels a window still in its delay, since no Tick will fire. Its
        ' handler is taken off too, so that the next bar opens one window, not two.
        If tmrPB_1 IsNot Nothing Then tmrPB_1.Enabled = False
        RemoveHandler tmrPB_1.Tick, AddressOf CreateProgressBar
    End Sub
    Public Sub CloseProgressBar_2()
        If frmProgressBar_2 IsNot Nothing Then
            frmProgressBar_2.Close()
            frmProgressBar_2 = Nothing
        End If
        If tmrPB_2 IsNot Nothing Then tmrPB_2.Enabled = False
        RemoveHandler tmrPB_2.Tick, AddressOf CreateProgressBar
    End Sub

    Public Sub CloseProgressBars()
        CloseProgressBar_1()
        CloseProgressBar_2()
    End Sub

    Private Sub ProgressBar_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CenterInform(Me)
    End Sub
    Private Sub Form_Closing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A close from the window itself passes the form as sender, which is then no longer the
        ' open bar; a direct call with Nothing closes both bars.
        If sender Is Nothing Then
            CloseProgressBars()
        ElseIf sender Is frmProgressBar_1 Then
            frmProgressBar_1 = Nothing
        ElseIf sender Is frmProgressBar_2 Then
            frmProgressBar_2 = Nothing
        End If
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   HELPER ROUTINES                                                                   '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub OpenPB(ByRef pb As ProgressBar, ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String, ByVal sOwner As String, ByVal pbStyle As Windows.Forms.ProgressBarStyle)
        'load progressbar ready for use
        pb.Text = "Terrain Sculptor"
        ' Each bar is offset from the main panel by one fifth of its size per entry in listPB.
        pb.Top = My.Forms.MainPanel.Top + (My.Forms.MainPanel.Size.Height \ 5) * (listPB.Count)
        pb.Left = My.Forms.MainPanel.Left + (My.Forms.MainPanel.Size.Width \ 5) * (listPB.Count)
        pb.lblInform.Text = sInform

        ' A negative maximum becomes 50. A maximum above Int32.MaxValue is clamped, because
        ' ProgressBar.Maximum is an Integer.
        If nMax < 0 Then nMax = 50
        If nMax > Integer.MaxValue Then nMax = Integer.MaxValue
        pb.pbPB.Style = pbStyle
        pb.pbPB.Maximum = CInt(nMax)

        pb.pbPB.Minimum = 0
        ' The value is clamped to the maximum, and a negative value leaves it where it is.
        If nValue > pb.pbPB.Maximum Then
            pb.pbPB.Value = pb.pbPB.Maximum
        ElseIf nValue >= 0 Then
            pb.pbPB.Value = CInt(nValue)
        Else
            'leave it where it is
        End If
        pb.Show()
        pb.BringToFront()
        Application.DoEvents()
    End Sub

    Private Shared Sub ModifyPB(ByVal pb As ProgressBar, ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)
        'any of the variables can be not changed by val = -1 or ""
        'change pb parmaters as indicated by entries other than -1 or ""
        If nMax >= 0 Then
            If nMax > Integer.MaxValue Then nMax = Integer.MaxValue
            pb.pbPB.Maximum = CInt(nMax)
        End If
        If nValue > pb.pbPB.Maximum Then
            pb.pbPB.Value = pb.pbPB.Maximum
        ElseIf nValue >= 0 Then
            pb.pbPB.Value = CInt(nValue)
        End If
        If sInform <> "" Then
            pb.lblInform.Text = sInform
            CenterInform(pb)
        End If
    End Sub


    Private Shared Sub IncrementPB(ByVal pb As ProgressBar, ByVal nInc As Integer)
        ' Capped at Maximum, because setting ProgressBar.Value outside its range throws.
        If (pb.pbPB.Value + nInc) <= pb.pbPB.Maximum Then
            pb.pbPB.Value += nInc
        Else
            pb.pbPB.Value = pb.pbPB.Maximum
        End If
        Application.DoEvents()
    End Sub

    Private nPBMax_1 As Long = 0
    Private nPBValue_1 As Long = 0
    Private sPBInform_1 As String = ""
    Private sPBOwner_1 As String = ""
    Private pbStyle_1 As ProgressBarStyle
    Private nPBMax_2 As Long = 0
    Private nPBValue_2 As Long = 0
    Private sPBInform_2 As String = ""
    Private sPBOwner_2 As String = ""
    Private pbStyle_2 As ProgressBarStyle
    Private tmrPB_1 As New Timer               'controls starting of progressbar
    Private tmrPB_2 As New Timer

    ''' <summary>
    ''' Delay timer tick: opens the window of the bar whose timer fired, with the values held for it
    ''' during the delay.
    ''' </summary>
    Private Sub CreateProgressBar(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim tmr As Timer = DirectCast(sender, Timer)
        tmr.Stop()
        RemoveHandler tmr.Tick, AddressOf CreateProgressBar
        listPB.RemoveAll(Function(pb) pb.IsDisposed)
        If tmr Is tmrPB_1 Then
            frmProgressBar_1 = New ProgressBar
            listPB.Add(frmProgressBar_1)
            OpenPB(frmProgressBar_1, nPBMax_1, nPBValue_1, sPBInform_1, sPBOwner_1, pbStyle_1)
        Else
            frmProgressBar_2 = New ProgressBar
            listPB.Add(frmProgressBar_2)
            OpenPB(frmProgressBar_2, nPBMax_2, nPBValue_2, sPBInform_2, sPBOwner_2, pbStyle_2)
        End If
    End Sub

    ''' <summary>
    ''' Each tick advances the value by two: one step here and one in IncrementPB. At maximum it
    ''' wraps. With Max 50, a value of 48 ends at 50, and a value of 50 ends at 1.
    ''' </summary>
    Private Sub AutoIncrementPB(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim pb As ProgressBar

        If sender Is tmrPB_1 Then
            pb = frmProgressBar_1
        Else
            pb = frmProgressBar_2
        End If

        If pb IsNot Nothing Then
            If pb.pbPB.Value < pb.pbPB.Maximum Then
                pb.pbPB.Value += 1
            Else
                pb.pbPB.Value = 0
            End If
            IncrementPB(pb, 1)
        End If
        Application.DoEvents()
    End Sub
    Private Shared Sub CenterInform(ByVal pb As ProgressBar)
        Dim tmpPnt As Point

        tmpPnt = pb.lblInform.Location
        ' Centres the label using the form's outer width, which includes the border.
        tmpPnt.X = (pb.Size.Width - pb.lblInform.Size.Width) \ 2
        pb.lblInform.Location = tmpPnt
    End Sub

    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbort.Click
        ' Closes the bar whose form holds the button, then sets bAbort, which the profile loop
        ' checks on its next update.
        If CType(sender, Button).Parent Is frmProgressBar_1 Then
            CloseProgressBar_1()
        Else
            CloseProgressBar_2()
        End If
        bAbort = True
    End Sub
End Class
