''' <summary>
''' A message shown without blocking the caller. It closes by itself after its pause, or when
''' CloseMsgBox is called; a new message replaces one still open.
''' </summary>
Public Class MessageBox_NonModal
    Inherits Form

    Friend Enum PauseLengths
        [Short] = 0     'CONFIRM_MSG_DURATION
    End Enum

    Private Shared frmMsg As MessageBox_NonModal = Nothing
    Private WithEvents tmrClose As New Timer

    ''' <summary>
    ''' nPause is the time shown in ms; 0 (PauseLengths.Short) gives CONFIRM_MSG_DURATION. The
    ''' callers always pass -1 for nParam.
    ''' </summary>
    Friend Shared Sub MsgBox_NonModal(ByVal sMsg As String, ByVal nPause As Integer, ByVal nParam As Integer)
        CloseMsgBox()
        frmMsg = New MessageBox_NonModal
        With frmMsg
            Dim nPad As Integer = .FontHeight * 2
            Dim lbl As New Label With {.Text = sMsg, .AutoSize = True, .Location = New Point(nPad, nPad)}
            .Controls.Add(lbl)
            .Text = APP_NAME
            .FormBorderStyle = FormBorderStyle.FixedToolWindow
            .ShowInTaskbar = False
            .StartPosition = FormStartPosition.CenterScreen
            .ClientSize = New Size(lbl.PreferredWidth + nPad * 2, lbl.PreferredHeight + nPad * 2)
            .tmrClose.Interval = If(nPause > 0, nPause, CONFIRM_MSG_DURATION)
            .tmrClose.Start()
            .Show()
        End With
        Application.DoEvents()
    End Sub

    Friend Shared Sub CloseMsgBox()
        If frmMsg IsNot Nothing Then
            frmMsg.tmrClose.Stop()
            frmMsg.Close()
            frmMsg = Nothing
        End If
    End Sub

    Private Sub tmrClose_Tick(sender As Object, e As EventArgs) Handles tmrClose.Tick
        If frmMsg Is Me Then CloseMsgBox() Else tmrClose.Stop() : Close()
    End Sub

End Class
