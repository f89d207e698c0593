<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ElevDiff
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbElevDiff = New System.Windows.Forms.ListBox()
        Me.lblElevDiff = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lbElevDiff
        '
        Me.lbElevDiff.FormattingEnabled = True
        Me.lbElevDiff.Location = New System.Drawing.Point(25, 49)
        Me.lbElevDiff.Name = "lbElevDiff"
        Me.lbElevDiff.Size = New System.Drawing.Size(240, 199)
        Me.lbElevDiff.TabIndex = 0
        '
        'lblElevDiff
        '
        Me.lblElevDiff.AutoSize = True
        Me.lblElevDiff.Location = New System.Drawing.Point(35, 20)
        Me.lblElevDiff.Name = "lblElevDiff"
        Me.lblElevDiff.Size = New System.Drawing.Size(220, 13)
        Me.lblElevDiff.TabIndex = 1
        Me.lblElevDiff.Text = "Select an item to move cursor to that location"
        '
        'ElevDiff
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 262)
        Me.Controls.Add(Me.lblElevDiff)
        Me.Controls.Add(Me.lbElevDiff)
        Me.Name = "ElevDiff"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbElevDiff As System.Windows.Forms.ListBox
    Friend WithEvents lblElevDiff As System.Windows.Forms.Label

End Class
