<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Preferences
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
        Me.gbUnits_Elev = New System.Windows.Forms.GroupBox
        Me.rbUnits_Elev_M = New System.Windows.Forms.RadioButton
        Me.rbUnits_Elev_Ft = New System.Windows.Forms.RadioButton
        Me.gbFormat_Posn = New System.Windows.Forms.GroupBox
        Me.rbFormat_Posn_R = New System.Windows.Forms.RadioButton
        Me.rbFormat_Posn_DM = New System.Windows.Forms.RadioButton
        Me.rbFormat_Posn_DMS = New System.Windows.Forms.RadioButton
        Me.rbFormat_Posn_D = New System.Windows.Forms.RadioButton
        Me.lblFormat_Posn = New System.Windows.Forms.Label
        Me.lblUnits_Elev = New System.Windows.Forms.Label
        Me.lblDisplayFormats = New System.Windows.Forms.Label
        Me.lblUnits_Dist = New System.Windows.Forms.Label
        Me.gbUnits_Dist = New System.Windows.Forms.GroupBox
        Me.rbUnits_Dist_M = New System.Windows.Forms.RadioButton
        Me.rbUnits_Dist_Ft = New System.Windows.Forms.RadioButton
        Me.gbUnits_Elev.SuspendLayout()
        Me.gbFormat_Posn.SuspendLayout()
        Me.gbUnits_Dist.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbUnits_Elev
        '
        Me.gbUnits_Elev.Controls.Add(Me.rbUnits_Elev_M)
        Me.gbUnits_Elev.Controls.Add(Me.rbUnits_Elev_Ft)
        Me.gbUnits_Elev.Location = New System.Drawing.Point(117, 102)
        Me.gbUnits_Elev.Name = "gbUnits_Elev"
        Me.gbUnits_Elev.Size = New System.Drawing.Size(102, 35)
        Me.gbUnits_Elev.TabIndex = 251
        Me.gbUnits_Elev.TabStop = False
        '
        'rbUnits_Elev_M
        '
        Me.rbUnits_Elev_M.AutoSize = True
        Me.rbUnits_Elev_M.Location = New System.Drawing.Point(61, 12)
        Me.rbUnits_Elev_M.Name = "rbUnits_Elev_M"
        Me.rbUnits_Elev_M.Size = New System.Drawing.Size(34, 17)
        Me.rbUnits_Elev_M.TabIndex = 209
        Me.rbUnits_Elev_M.TabStop = True
        Me.rbUnits_Elev_M.Text = "M"
        Me.rbUnits_Elev_M.UseVisualStyleBackColor = True
        '
        'rbUnits_Elev_Ft
        '
        Me.rbUnits_Elev_Ft.AutoSize = True
        Me.rbUnits_Elev_Ft.Location = New System.Drawing.Point(12, 12)
        Me.rbUnits_Elev_Ft.Name = "rbUnits_Elev_Ft"
        Me.rbUnits_Elev_Ft.Size = New System.Drawing.Size(34, 17)
        Me.rbUnits_Elev_Ft.TabIndex = 107
        Me.rbUnits_Elev_Ft.TabStop = True
        Me.rbUnits_Elev_Ft.Text = "Ft"
        Me.rbUnits_Elev_Ft.UseVisualStyleBackColor = True
        '
        'gbFormat_Posn
        '
        Me.gbFormat_Posn.Controls.Add(Me.rbFormat_Posn_R)
        Me.gbFormat_Posn.Controls.Add(Me.rbFormat_Posn_DM)
        Me.gbFormat_Posn.Controls.Add(Me.rbFormat_Posn_DMS)
        Me.gbFormat_Posn.Controls.Add(Me.rbFormat_Posn_D)
        Me.gbFormat_Posn.Location = New System.Drawing.Point(117, 32)
        Me.gbFormat_Posn.Name = "gbFormat_Posn"
        Me.gbFormat_Posn.Size = New System.Drawing.Size(218, 54)
        Me.gbFormat_Posn.TabIndex = 250
        Me.gbFormat_Posn.TabStop = False
        '
        'rbFormat_Posn_R
        '
        Me.rbFormat_Posn_R.AutoSize = True
        Me.rbFormat_Posn_R.Location = New System.Drawing.Point(109, 35)
        Me.rbFormat_Posn_R.Name = "rbFormat_Posn_R"
        Me.rbFormat_Posn_R.Size = New System.Drawing.Size(64, 17)
        Me.rbFormat_Posn_R.TabIndex = 210
        Me.rbFormat_Posn_R.TabStop = True
        Me.rbFormat_Posn_R.Text = "Radians"
        Me.rbFormat_Posn_R.UseVisualStyleBackColor = True
        '
        'rbFormat_Posn_DM
        '
        Me.rbFormat_Posn_DM.AutoSize = True
        Me.rbFormat_Posn_DM.Location = New System.Drawing.Point(12, 35)
        Me.rbFormat_Posn_DM.Name = "rbFormat_Posn_DM"
        Me.rbFormat_Posn_DM.Size = New System.Drawing.Size(97, 17)
        Me.rbFormat_Posn_DM.TabIndex = 209
        Me.rbFormat_Posn_DM.TabStop = True
        Me.rbFormat_Posn_DM.Text = "DD MM.mmmm"
        Me.rbFormat_Posn_DM.UseVisualStyleBackColor = True
        '
        'rbFormat_Posn_DMS
        '
        Me.rbFormat_Posn_DMS.AutoSize = True
        Me.rbFormat_Posn_DMS.Location = New System.Drawing.Point(109, 12)
        Me.rbFormat_Posn_DMS.Name = "rbFormat_Posn_DMS"
        Me.rbFormat_Posn_DMS.Size = New System.Drawing.Size(92, 17)
        Me.rbFormat_Posn_DMS.TabIndex = 108
        Me.rbFormat_Posn_DMS.TabStop = True
        Me.rbFormat_Posn_DMS.Text = "DD MM SS.ss"
        Me.rbFormat_Posn_DMS.UseVisualStyleBackColor = True
        '
        'rbFormat_Posn_D
        '
        Me.rbFormat_Posn_D.AutoSize = True
        Me.rbFormat_Posn_D.Location = New System.Drawing.Point(12, 12)
        Me.rbFormat_Posn_D.Name = "rbFormat_Posn_D"
        Me.rbFormat_Posn_D.Size = New System.Drawing.Size(92, 17)
        Me.rbFormat_Posn_D.TabIndex = 107
        Me.rbFormat_Posn_D.TabStop = True
        Me.rbFormat_Posn_D.Text = "DD.dddddddd"
        Me.rbFormat_Posn_D.UseVisualStyleBackColor = True
        '
        'lblFormat_Posn
        '
        Me.lblFormat_Posn.AutoSize = True
        Me.lblFormat_Posn.Location = New System.Drawing.Point(20, 44)
        Me.lblFormat_Posn.Name = "lblFormat_Posn"
        Me.lblFormat_Posn.Size = New System.Drawing.Size(91, 13)
        Me.lblFormat_Posn.TabIndex = 252
        Me.lblFormat_Posn.Text = "Position (Lat/Lon)"
        '
        'lblUnits_Elev
        '
        Me.lblUnits_Elev.AutoSize = True
        Me.lblUnits_Elev.Location = New System.Drawing.Point(20, 116)
        Me.lblUnits_Elev.Name = "lblUnits_Elev"
        Me.lblUnits_Elev.Size = New System.Drawing.Size(91, 13)
        Me.lblUnits_Elev.TabIndex = 253
        Me.lblUnits_Elev.Text = "Altitude/Elevation"
        '
        'lblDisplayFormats
        '
        Me.lblDisplayFormats.AutoSize = True
        Me.lblDisplayFormats.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDisplayFormats.Location = New System.Drawing.Point(160, 16)
        Me.lblDisplayFormats.Name = "lblDisplayFormats"
        Me.lblDisplayFormats.Size = New System.Drawing.Size(90, 13)
        Me.lblDisplayFormats.TabIndex = 258
        Me.lblDisplayFormats.Text = "Display Format"
        '
        'lblUnits_Dist
        '
        Me.lblUnits_Dist.AutoSize = True
        Me.lblUnits_Dist.Location = New System.Drawing.Point(52, 155)
        Me.lblUnits_Dist.Name = "lblUnits_Dist"
        Me.lblUnits_Dist.Size = New System.Drawing.Size(49, 13)
        Me.lblUnits_Dist.TabIndex = 267
        Me.lblUnits_Dist.Text = "Distance"
        '
        'gbUnits_Dist
        '
        Me.gbUnits_Dist.Controls.Add(Me.rbUnits_Dist_M)
        Me.gbUnits_Dist.Controls.Add(Me.rbUnits_Dist_Ft)
        Me.gbUnits_Dist.Location = New System.Drawing.Point(117, 143)
        Me.gbUnits_Dist.Name = "gbUnits_Dist"
        Me.gbUnits_Dist.Size = New System.Drawing.Size(102, 35)
        Me.gbUnits_Dist.TabIndex = 266
        Me.gbUnits_Dist.TabStop = False
        '
        'rbUnits_Dist_M
        '
        Me.rbUnits_Dist_M.AutoSize = True
        Me.rbUnits_Dist_M.Location = New System.Drawing.Point(61, 12)
        Me.rbUnits_Dist_M.Name = "rbUnits_Dist_M"
        Me.rbUnits_Dist_M.Size = New System.Drawing.Size(34, 17)
        Me.rbUnits_Dist_M.TabIndex = 209
        Me.rbUnits_Dist_M.TabStop = True
        Me.rbUnits_Dist_M.Text = "M"
        Me.rbUnits_Dist_M.UseVisualStyleBackColor = True
        '
        'rbUnits_Dist_Ft
        '
        Me.rbUnits_Dist_Ft.AutoSize = True
        Me.rbUnits_Dist_Ft.Location = New System.Drawing.Point(12, 12)
        Me.rbUnits_Dist_Ft.Name = "rbUnits_Dist_Ft"
        Me.rbUnits_Dist_Ft.Size = New System.Drawing.Size(34, 17)
        Me.rbUnits_Dist_Ft.TabIndex = 107
        Me.rbUnits_Dist_Ft.TabStop = True
        Me.rbUnits_Dist_Ft.Text = "Ft"
        Me.rbUnits_Dist_Ft.UseVisualStyleBackColor = True
        '
        'Preferences
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(372, 196)
        Me.Controls.Add(Me.lblUnits_Dist)
        Me.Controls.Add(Me.gbUnits_Dist)
        Me.Controls.Add(Me.lblDisplayFormats)
        Me.Controls.Add(Me.lblUnits_Elev)
        Me.Controls.Add(Me.lblFormat_Posn)
        Me.Controls.Add(Me.gbUnits_Elev)
        Me.Controls.Add(Me.gbFormat_Posn)
        Me.Name = "Preferences"
        Me.Text = "Preferences"
        Me.gbUnits_Elev.ResumeLayout(False)
        Me.gbUnits_Elev.PerformLayout()
        Me.gbFormat_Posn.ResumeLayout(False)
        Me.gbFormat_Posn.PerformLayout()
        Me.gbUnits_Dist.ResumeLayout(False)
        Me.gbUnits_Dist.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents gbUnits_Elev As System.Windows.Forms.GroupBox
    Friend WithEvents rbUnits_Elev_M As System.Windows.Forms.RadioButton
    Friend WithEvents rbUnits_Elev_Ft As System.Windows.Forms.RadioButton
    Friend WithEvents gbFormat_Posn As System.Windows.Forms.GroupBox
    Friend WithEvents rbFormat_Posn_R As System.Windows.Forms.RadioButton
    Friend WithEvents rbFormat_Posn_DM As System.Windows.Forms.RadioButton
    Friend WithEvents rbFormat_Posn_DMS As System.Windows.Forms.RadioButton
    Friend WithEvents rbFormat_Posn_D As System.Windows.Forms.RadioButton
    Friend WithEvents lblFormat_Posn As System.Windows.Forms.Label
    Friend WithEvents lblUnits_Elev As System.Windows.Forms.Label
    Friend WithEvents lblDisplayFormats As System.Windows.Forms.Label
    Friend WithEvents lblUnits_Dist As System.Windows.Forms.Label
    Friend WithEvents gbUnits_Dist As System.Windows.Forms.GroupBox
    Friend WithEvents rbUnits_Dist_M As System.Windows.Forms.RadioButton
    Friend WithEvents rbUnits_Dist_Ft As System.Windows.Forms.RadioButton
End Class
