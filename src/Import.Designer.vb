<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Import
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
        Me.btnSelect = New System.Windows.Forms.Button()
        Me.tbPath = New System.Windows.Forms.TextBox()
        Me.tbSamePlace = New System.Windows.Forms.TextBox()
        Me.lblSamePlace = New System.Windows.Forms.Label()
        Me.chkConsolidate = New System.Windows.Forms.CheckBox()
        Me.lblSameElev = New System.Windows.Forms.Label()
        Me.tbSameElev = New System.Windows.Forms.TextBox()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.lblPath = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnSelect
        '
        Me.btnSelect.Location = New System.Drawing.Point(470, 17)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(84, 32)
        Me.btnSelect.TabIndex = 0
        Me.btnSelect.Text = "Select"
        Me.btnSelect.UseVisualStyleBackColor = True
        '
        'tbPath
        '
        Me.tbPath.Location = New System.Drawing.Point(25, 24)
        Me.tbPath.Name = "tbPath"
        Me.tbPath.Size = New System.Drawing.Size(428, 20)
        Me.tbPath.TabIndex = 1
        '
        'tbSamePlace
        '
        Me.tbSamePlace.Location = New System.Drawing.Point(183, 56)
        Me.tbSamePlace.Name = "tbSamePlace"
        Me.tbSamePlace.Size = New System.Drawing.Size(63, 20)
        Me.tbSamePlace.TabIndex = 2
        '
        'lblSamePlace
        '
        Me.lblSamePlace.AutoSize = True
        Me.lblSamePlace.Location = New System.Drawing.Point(265, 63)
        Me.lblSamePlace.Name = "lblSamePlace"
        Me.lblSamePlace.Size = New System.Drawing.Size(126, 13)
        Me.lblSamePlace.TabIndex = 3
        Me.lblSamePlace.Text = "Lateral distance to ignore"
        '
        'chkConsolidate
        '
        Me.chkConsolidate.AutoSize = True
        Me.chkConsolidate.Location = New System.Drawing.Point(182, 129)
        Me.chkConsolidate.Name = "chkConsolidate"
        Me.chkConsolidate.Size = New System.Drawing.Size(167, 17)
        Me.chkConsolidate.TabIndex = 4
        Me.chkConsolidate.Text = "Consolidate Adjoining Flattens"
        Me.chkConsolidate.UseVisualStyleBackColor = True
        '
        'lblSameElev
        '
        Me.lblSameElev.AutoSize = True
        Me.lblSameElev.Location = New System.Drawing.Point(265, 89)
        Me.lblSameElev.Name = "lblSameElev"
        Me.lblSameElev.Size = New System.Drawing.Size(145, 13)
        Me.lblSameElev.TabIndex = 6
        Me.lblSameElev.Text = "Elevation difference to ignore"
        '
        'tbSameElev
        '
        Me.tbSameElev.Location = New System.Drawing.Point(183, 82)
        Me.tbSameElev.Name = "tbSameElev"
        Me.tbSameElev.Size = New System.Drawing.Size(63, 20)
        Me.tbSameElev.TabIndex = 5
        '
        'btnImport
        '
        Me.btnImport.Location = New System.Drawing.Point(209, 169)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(137, 30)
        Me.btnImport.TabIndex = 7
        Me.btnImport.Text = "Import File"
        Me.btnImport.UseVisualStyleBackColor = True
        '
        'lblPath
        '
        Me.lblPath.AutoSize = True
        Me.lblPath.Location = New System.Drawing.Point(180, 8)
        Me.lblPath.Name = "lblPath"
        Me.lblPath.Size = New System.Drawing.Size(100, 13)
        Me.lblPath.TabIndex = 8
        Me.lblPath.Text = "Path of file to import"
        '
        'Import
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(557, 225)
        Me.Controls.Add(Me.lblPath)
        Me.Controls.Add(Me.btnImport)
        Me.Controls.Add(Me.lblSameElev)
        Me.Controls.Add(Me.tbSameElev)
        Me.Controls.Add(Me.chkConsolidate)
        Me.Controls.Add(Me.lblSamePlace)
        Me.Controls.Add(Me.tbSamePlace)
        Me.Controls.Add(Me.tbPath)
        Me.Controls.Add(Me.btnSelect)
        Me.Name = "Import"
        Me.Text = "Import"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnSelect As System.Windows.Forms.Button
    Friend WithEvents tbPath As System.Windows.Forms.TextBox
    Friend WithEvents tbSamePlace As System.Windows.Forms.TextBox
    Friend WithEvents lblSamePlace As System.Windows.Forms.Label
    Friend WithEvents chkConsolidate As System.Windows.Forms.CheckBox
    Friend WithEvents lblSameElev As System.Windows.Forms.Label
    Friend WithEvents tbSameElev As System.Windows.Forms.TextBox
    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents lblPath As System.Windows.Forms.Label
End Class
