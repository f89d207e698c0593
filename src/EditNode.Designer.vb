<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EditNode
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
        Me.tbListName = New System.Windows.Forms.TextBox()
        Me.lblListName = New System.Windows.Forms.Label()
        Me.lblLat = New System.Windows.Forms.Label()
        Me.tbLat = New System.Windows.Forms.TextBox()
        Me.lblLon = New System.Windows.Forms.Label()
        Me.tbLon = New System.Windows.Forms.TextBox()
        Me.lblElev = New System.Windows.Forms.Label()
        Me.tbElev = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.lblNodeType = New System.Windows.Forms.Label()
        Me.gbNodeType = New System.Windows.Forms.GroupBox()
        Me.rbNodeType_Contour = New System.Windows.Forms.RadioButton()
        Me.rbNodeType_Profile = New System.Windows.Forms.RadioButton()
        Me.rbNodeType_Blend = New System.Windows.Forms.RadioButton()
        Me.rbNodeType_Sculpt = New System.Windows.Forms.RadioButton()
        Me.lblTerrain = New System.Windows.Forms.Label()
        Me.cbTerrain = New System.Windows.Forms.ComboBox()
        Me.gbNodeType.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbListName
        '
        Me.tbListName.Location = New System.Drawing.Point(81, 21)
        Me.tbListName.Name = "tbListName"
        Me.tbListName.Size = New System.Drawing.Size(214, 20)
        Me.tbListName.TabIndex = 0
        '
        'lblListName
        '
        Me.lblListName.AutoSize = True
        Me.lblListName.Location = New System.Drawing.Point(21, 24)
        Me.lblListName.Name = "lblListName"
        Me.lblListName.Size = New System.Drawing.Size(54, 13)
        Me.lblListName.TabIndex = 1
        Me.lblListName.Text = "List Name"
        '
        'lblLat
        '
        Me.lblLat.AutoSize = True
        Me.lblLat.Location = New System.Drawing.Point(33, 111)
        Me.lblLat.Name = "lblLat"
        Me.lblLat.Size = New System.Drawing.Size(45, 13)
        Me.lblLat.TabIndex = 3
        Me.lblLat.Text = "Latitude"
        '
        'tbLat
        '
        Me.tbLat.Location = New System.Drawing.Point(84, 108)
        Me.tbLat.Name = "tbLat"
        Me.tbLat.Size = New System.Drawing.Size(137, 20)
        Me.tbLat.TabIndex = 2
        '
        'lblLon
        '
        Me.lblLon.AutoSize = True
        Me.lblLon.Location = New System.Drawing.Point(24, 147)
        Me.lblLon.Name = "lblLon"
        Me.lblLon.Size = New System.Drawing.Size(54, 13)
        Me.lblLon.TabIndex = 5
        Me.lblLon.Text = "Longitude"
        '
        'tbLon
        '
        Me.tbLon.Location = New System.Drawing.Point(84, 144)
        Me.tbLon.Name = "tbLon"
        Me.tbLon.Size = New System.Drawing.Size(137, 20)
        Me.tbLon.TabIndex = 4
        '
        'lblElev
        '
        Me.lblElev.AutoSize = True
        Me.lblElev.Location = New System.Drawing.Point(27, 180)
        Me.lblElev.Name = "lblElev"
        Me.lblElev.Size = New System.Drawing.Size(51, 13)
        Me.lblElev.TabIndex = 7
        Me.lblElev.Text = "Elevation"
        '
        'tbElev
        '
        Me.tbElev.Location = New System.Drawing.Point(118, 177)
        Me.tbElev.Name = "tbElev"
        Me.tbElev.Size = New System.Drawing.Size(78, 20)
        Me.tbElev.TabIndex = 6
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(118, 244)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(127, 31)
        Me.btnSave.TabIndex = 8
        Me.btnSave.Text = "Save Changes"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'lblNodeType
        '
        Me.lblNodeType.AutoSize = True
        Me.lblNodeType.Location = New System.Drawing.Point(27, 64)
        Me.lblNodeType.Name = "lblNodeType"
        Me.lblNodeType.Size = New System.Drawing.Size(60, 13)
        Me.lblNodeType.TabIndex = 255
        Me.lblNodeType.Text = "Node Type"
        '
        'gbNodeType
        '
        Me.gbNodeType.Controls.Add(Me.rbNodeType_Contour)
        Me.gbNodeType.Controls.Add(Me.rbNodeType_Profile)
        Me.gbNodeType.Controls.Add(Me.rbNodeType_Blend)
        Me.gbNodeType.Controls.Add(Me.rbNodeType_Sculpt)
        Me.gbNodeType.Location = New System.Drawing.Point(124, 50)
        Me.gbNodeType.Name = "gbNodeType"
        Me.gbNodeType.Size = New System.Drawing.Size(297, 35)
        Me.gbNodeType.TabIndex = 254
        Me.gbNodeType.TabStop = False
        '
        'rbNodeType_Contour
        '
        Me.rbNodeType_Contour.AutoCheck = False
        Me.rbNodeType_Contour.AutoSize = True
        Me.rbNodeType_Contour.Location = New System.Drawing.Point(85, 12)
        Me.rbNodeType_Contour.Name = "rbNodeType_Contour"
        Me.rbNodeType_Contour.Size = New System.Drawing.Size(62, 17)
        Me.rbNodeType_Contour.TabIndex = 214
        Me.rbNodeType_Contour.TabStop = True
        Me.rbNodeType_Contour.Text = "Contour"
        Me.rbNodeType_Contour.UseVisualStyleBackColor = True
        '
        'rbNodeType_Profile
        '
        Me.rbNodeType_Profile.AutoCheck = False
        Me.rbNodeType_Profile.AutoSize = True
        Me.rbNodeType_Profile.Location = New System.Drawing.Point(234, 12)
        Me.rbNodeType_Profile.Name = "rbNodeType_Profile"
        Me.rbNodeType_Profile.Size = New System.Drawing.Size(54, 17)
        Me.rbNodeType_Profile.TabIndex = 211
        Me.rbNodeType_Profile.TabStop = True
        Me.rbNodeType_Profile.Text = "Profile"
        Me.rbNodeType_Profile.UseVisualStyleBackColor = True
        '
        'rbNodeType_Blend
        '
        Me.rbNodeType_Blend.AutoCheck = False
        Me.rbNodeType_Blend.AutoSize = True
        Me.rbNodeType_Blend.Location = New System.Drawing.Point(164, 12)
        Me.rbNodeType_Blend.Name = "rbNodeType_Blend"
        Me.rbNodeType_Blend.Size = New System.Drawing.Size(52, 17)
        Me.rbNodeType_Blend.TabIndex = 210
        Me.rbNodeType_Blend.TabStop = True
        Me.rbNodeType_Blend.Text = "Blend"
        Me.rbNodeType_Blend.UseVisualStyleBackColor = True
        '
        'rbNodeType_Sculpt
        '
        Me.rbNodeType_Sculpt.AutoCheck = False
        Me.rbNodeType_Sculpt.AutoSize = True
        Me.rbNodeType_Sculpt.Location = New System.Drawing.Point(12, 12)
        Me.rbNodeType_Sculpt.Name = "rbNodeType_Sculpt"
        Me.rbNodeType_Sculpt.Size = New System.Drawing.Size(55, 17)
        Me.rbNodeType_Sculpt.TabIndex = 107
        Me.rbNodeType_Sculpt.TabStop = True
        Me.rbNodeType_Sculpt.Text = "Sculpt"
        Me.rbNodeType_Sculpt.UseVisualStyleBackColor = True
        '
        'lblTerrain
        '
        Me.lblTerrain.AutoSize = True
        Me.lblTerrain.Location = New System.Drawing.Point(33, 214)
        Me.lblTerrain.Name = "lblTerrain"
        Me.lblTerrain.Size = New System.Drawing.Size(67, 13)
        Me.lblTerrain.TabIndex = 257
        Me.lblTerrain.Text = "Terrain Type"
        '
        'cbTerrain
        '
        Me.cbTerrain.FormattingEnabled = True
        Me.cbTerrain.Location = New System.Drawing.Point(129, 213)
        Me.cbTerrain.Name = "cbTerrain"
        Me.cbTerrain.Size = New System.Drawing.Size(156, 21)
        Me.cbTerrain.TabIndex = 258
        '
        'EditNode
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(546, 306)
        Me.Controls.Add(Me.cbTerrain)
        Me.Controls.Add(Me.lblTerrain)
        Me.Controls.Add(Me.lblNodeType)
        Me.Controls.Add(Me.gbNodeType)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.lblElev)
        Me.Controls.Add(Me.tbElev)
        Me.Controls.Add(Me.lblLon)
        Me.Controls.Add(Me.tbLon)
        Me.Controls.Add(Me.lblLat)
        Me.Controls.Add(Me.tbLat)
        Me.Controls.Add(Me.lblListName)
        Me.Controls.Add(Me.tbListName)
        Me.Name = "EditNode"
        Me.Text = "EditNode"
        Me.gbNodeType.ResumeLayout(False)
        Me.gbNodeType.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tbListName As System.Windows.Forms.TextBox
    Friend WithEvents lblListName As System.Windows.Forms.Label
    Friend WithEvents lblLat As System.Windows.Forms.Label
    Friend WithEvents tbLat As System.Windows.Forms.TextBox
    Friend WithEvents lblLon As System.Windows.Forms.Label
    Friend WithEvents tbLon As System.Windows.Forms.TextBox
    Friend WithEvents lblElev As System.Windows.Forms.Label
    Friend WithEvents tbElev As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents lblNodeType As System.Windows.Forms.Label
    Friend WithEvents gbNodeType As System.Windows.Forms.GroupBox
    Friend WithEvents rbNodeType_Blend As System.Windows.Forms.RadioButton
    Friend WithEvents rbNodeType_Sculpt As System.Windows.Forms.RadioButton
    Friend WithEvents rbNodeType_Profile As System.Windows.Forms.RadioButton
    Friend WithEvents lblTerrain As System.Windows.Forms.Label
    Friend WithEvents cbTerrain As System.Windows.Forms.ComboBox
    Friend WithEvents rbNodeType_Contour As System.Windows.Forms.RadioButton
End Class
