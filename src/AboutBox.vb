''' <summary>
''' Help/About: the program's name and version.
''' </summary>
Public Class AboutBox
    Inherits Form

    ''' <summary>
    ''' Shows a new dialog modally and disposes it once it closes, so each call builds its own form.
    ''' </summary>
    Friend Sub Open()
        Dim frmAbout As New AboutBox
        frmAbout.ShowDialog()
        frmAbout.Dispose()
    End Sub

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim lbl As New Label With {.Text = APP_NAME & vbCrLf & "Version " & APP_VERSION, .AutoSize = True, .Location = New Point(FontHeight * 2, FontHeight * 2)}
        ' Setting DialogResult lets a click close the modal dialog without a handler.
        Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Controls.AddRange(New Control() {lbl, btnOK})
        Text = "About " & APP_NAME
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        AcceptButton = btnOK
        ' Height leaves two font heights above the label, two between label and button, and one
        ' below. Width leaves two on each side.
        ClientSize = New Size(Math.Max(lbl.PreferredWidth, btnOK.Width) + FontHeight * 4, lbl.PreferredHeight + btnOK.Height + FontHeight * 5)
        btnOK.Location = New Point((ClientSize.Width - btnOK.Width) \ 2, lbl.Bottom + FontHeight * 2)
    End Sub

End Class
